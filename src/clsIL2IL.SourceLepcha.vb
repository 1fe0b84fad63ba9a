' Converts a string of Lepcha characters to Kannada, then romanises the result if asked. It does
' this with a fixed sequence of StringBuilder.Replace calls, each rewriting every match in one
' shared builder. The sequence runs from longer keys to shorter ones: three-character clusters,
' consonant pairs with vowel signs or subjoined marks, independent vowels, lone consonants,
' subjoined letters, digits and finally leftover vowel signs. Each pass sees only what earlier
' passes left, so moving a shorter key above a longer key that contains it changes the output.
' When the target is "Roman", the Kannada text is passed to clsIL2R.Kannada2Roman.
Imports System.text
Namespace Lorbetra
Partial Public Class clsIL2IL


    ''' <summary>
    ''' Returns the converted text, still starting with the space added at the start.
    ''' strTargetScript only decides whether the Kannada output is romanised. A Nothing source
    ''' concatenates as empty, so the conversion then yields a single space, which is romanised if
    ''' that target was asked for.
    ''' </summary>
    Public Function SourceLepchaHandler(ByVal strSource As String, ByVal strTargetScript As String) As String

        Dim bder As New StringBuilder
        ' The prepended space is never removed, so it is part of the value returned and of
        ' whatever Kannada2Roman receives.
        bder.Append(" " & strSource)

        'gutters combos
        bder = bder.Replace("ᰧᰀᰶ", "ಕೀ")
        ' Some source consonants map to a two-consonant Kannada cluster joined by ್, such as ಕ್ಲ.
        ' The same cluster is used for that letter in every vowel and subjoined group below.
        bder = bder.Replace("ᰧᰁᰶ", "ಕ್ಲೀ")
        bder = bder.Replace("ᰧᰂᰶ", "ಖೀ")
        bder = bder.Replace("ᰧᰃᰶ", "ಗೀ")
        bder = bder.Replace("ᰧᰄᰶ", "ಗ್ಲೀ")
        bder = bder.Replace("ᰧᰅᰶ", "ಙೀ")
        bder = bder.Replace("ᰧᰆᰶ", "ಚೀ")
        bder = bder.Replace("ᰧᰇᰶ", "ಛೀ")
        bder = bder.Replace("ᰧᰈᰶ", "ಜೀ")
        bder = bder.Replace("ᰧᰉᰶ", "ಞೀ")
        bder = bder.Replace("ᰧᰊᰶ", "ತೀ")
        bder = bder.Replace("ᰧᰋᰶ", "ಥೀ")
        bder = bder.Replace("ᰧᰌᰶ", "ದೀ")
        bder = bder.Replace("ᰧᰍᰶ", "ನೀ")
        bder = bder.Replace("ᰧᰎᰶ", "ಪೀ")
        bder = bder.Replace("ᰧᰏᰶ", "ಪ್ಲೀ")
        bder = bder.Replace("ᰧᰐᰶ", "ಫೀ")
        bder = bder.Replace("ᰧᰑᰶ", "ಫ಼ೀ")
        bder = bder.Replace("ᰧᰒᰶ", "ಫ಼್ಲೀ")
        bder = bder.Replace("ᰧᰓᰶ", "ಬೀ")
        bder = bder.Replace("ᰧᰔᰶ", "ಬ್ಲೀ")
        bder = bder.Replace("ᰧᰕᰶ", "ಮೀ")
        bder = bder.Replace("ᰧᰖᰶ", "ಮ್ಲೀ")
        bder = bder.Replace("ᰧᰗᰶ", "ಚ಼ೀ")
        bder = bder.Replace("ᰧᰘᰶ", "ಛ಼ೀ")
        bder = bder.Replace("ᰧᰙᰶ", "ಜ಼ೀ")
        bder = bder.Replace("ᰧᰚᰶ", "ಯೀ")
        bder = bder.Replace("ᰧᰛᰶ", "ರೀ")
        bder = bder.Replace("ᰧᰜᰶ", "ಲೀ")
        bder = bder.Replace("ᰧᰝᰶ", "ಹೀ")
        bder = bder.Replace("ᰧᰞᰶ", "ಹ್ಲೀ")
        bder = bder.Replace("ᰧᰟᰶ", "ವೀ")
        bder = bder.Replace("ᰧᰠᰶ", "ಸೀ")
        bder = bder.Replace("ᰧᰡᰶ", "ಶೀ")
        bder = bder.Replace("ᰧᰢᰶ", "ವ಼ೀ")
        ' With ᰣ as the base, the output is the independent Kannada vowel rather than a consonant
        ' carrying a sign.
        bder = bder.Replace("ᰧᰣᰶ", "ಈ")
        bder = bder.Replace("ᰧᱍᰶ", "ಟೀ")
        bder = bder.Replace("ᰧᱎᰶ", "ಠೀ")
        bder = bder.Replace("ᰧᱏᰶ", "ಡೀ")

        'subjoined R combos
        bder = bder.Replace("ᰀᰥᰤ", "ಕ್ರ್ಯ")
        ' Each consonant followed by ᰥ and ᰤ becomes the consonant, ್ರ and ್ಯ in that order. This
        ' must precede the separate ᰤ and ᰥ passes. Otherwise, for "ᰀᰥᰤ", the ᰥ pass would produce
        ' "ಕ್ರ" and leave ᰤ after a Kannada letter, where no later key matches it.
        bder = bder.Replace("ᰁᰥᰤ", "ಕ್ಲ್ರ್ಯ")
        bder = bder.Replace("ᰂᰥᰤ", "ಖ್ರ್ಯ")
        bder = bder.Replace("ᰃᰥᰤ", "ಗ್ರ್ಯ")
        bder = bder.Replace("ᰄᰥᰤ", "ಗ್ಲ್ರ್ಯ")
        bder = bder.Replace("ᰅᰥᰤ", "ಙ್ರ್ಯ")
        bder = bder.Replace("ᰆᰥᰤ", "ಚ್ರ್ಯ")
        bder = bder.Replace("ᰇᰥᰤ", "ಛ್ರ್ಯ")
        bder = bder.Replace("ᰈᰥᰤ", "ಜ್ರ್ಯ")
        bder = bder.Replace("ᰉᰥᰤ", "ಞ್ರ್ಯ")
        bder = bder.Replace("ᰊᰥᰤ", "ತ್ರ್ಯ")
        bder = bder.Replace("ᰋᰥᰤ", "ಥ್ರ್ಯ")
        bder = bder.Replace("ᰌᰥᰤ", "ದ್ರ್ಯ")
        bder = bder.Replace("ᰍᰥᰤ", "ನ್ರ್ಯ")
        bder = bder.Replace("ᰎᰥᰤ", "ಪ್ರ್ಯ")
        bder = bder.Replace("ᰏᰥᰤ", "ಪ್ಲ್ರ್ಯ")
        bder = bder.Replace("ᰐᰥᰤ", "ಫ್ರ್ಯ")
        bder = bder.Replace("ᰑᰥᰤ", "ಫ಼್ರ್ಯ")
        bder = bder.Replace("ᰒᰥᰤ", "ಫ಼್ಲ್ರ್ಯ")
        bder = bder.Replace("ᰓᰥᰤ", "ಬ್ರ್ಯ")
        bder = bder.Replace("ᰔᰥᰤ", "ಬ್ಲ್ರ್ಯ")
        bder = bder.Replace("ᰕᰥᰤ", "ಮ್ರ್ಯ")
        bder = bder.Replace("ᰖᰥᰤ", "ಮ್ಲ್ರ್ಯ")
        bder = bder.Replace("ᰗᰥᰤ", "ಚ಼್ರ್ಯ")
        bder = bder.Replace("ᰘᰥᰤ", "ಛ಼್ರ್ಯ")
        bder = bder.Replace("ᰙᰥᰤ", "ಜ಼್ರ್ಯ")
        bder = bder.Replace("ᰚᰥᰤ", "ಯ್ರ್ಯ")
        bder = bder.Replace("ᰛᰥᰤ", "ರ್ರ್ಯ")
        bder = bder.Replace("ᰜᰥᰤ", "ಲ್ರ್ಯ")
        bder = bder.Replace("ᰝᰥᰤ", "ಹ್ರ್ಯ")
        bder = bder.Replace("ᰞᰥᰤ", "ಹ್ಲ್ರ್ಯ")
        bder = bder.Replace("ᰟᰥᰤ", "ವ್ರ್ಯ")
        bder = bder.Replace("ᰠᰥᰤ", "ಸ್ರ್ಯ")
        bder = bder.Replace("ᰡᰥᰤ", "ಶ್ರ್ಯ")
        bder = bder.Replace("ᰢᰥᰤ", "ವ಼್ರ್ಯ")
        bder = bder.Replace("ᰣᰥᰤ", "ಅ್ರ್ಯ")
        bder = bder.Replace("ᱍᰥᰤ", "ಟ್ರ್ಯ")
        bder = bder.Replace("ᱎᰥᰤ", "ಠ್ರ್ಯ")
        bder = bder.Replace("ᱏᰥᰤ", "ಡ್ರ್ಯ")

        ' A consonant plus ᰤ becomes the consonant, ್ and ಯ; for example, "ᰊᰤ" gives "ತ್ಯ".
        bder = bder.Replace("ᰀᰤ", "ಕ್ಯ")
        bder = bder.Replace("ᰁᰤ", "ಕ್ಲ್ಯ")
        bder = bder.Replace("ᰂᰤ", "ಖ್ಯ")
        bder = bder.Replace("ᰃᰤ", "ಗ್ಯ")
        bder = bder.Replace("ᰄᰤ", "ಗ್ಲ್ಯ")
        bder = bder.Replace("ᰅᰤ", "ಙ್ಯ")
        bder = bder.Replace("ᰆᰤ", "ಚ್ಯ")
        bder = bder.Replace("ᰇᰤ", "ಛ್ಯ")
        bder = bder.Replace("ᰈᰤ", "ಜ್ಯ")
        bder = bder.Replace("ᰉᰤ", "ಞ್ಯ")
        bder = bder.Replace("ᰊᰤ", "ತ್ಯ")
        bder = bder.Replace("ᰋᰤ", "ಥ್ಯ")
        bder = bder.Replace("ᰌᰤ", "ದ್ಯ")
        bder = bder.Replace("ᰍᰤ", "ನ್ಯ")
        bder = bder.Replace("ᰎᰤ", "ಪ್ಯ")
        bder = bder.Replace("ᰏᰤ", "ಪ್ಲ್ಯ")
        bder = bder.Replace("ᰐᰤ", "ಫ್ಯ")
        bder = bder.Replace("ᰑᰤ", "ಫ಼್ಯ")
        bder = bder.Replace("ᰒᰤ", "ಫ಼್ಲ್ಯ")
        bder = bder.Replace("ᰓᰤ", "ಬ್ಯ")
        bder = bder.Replace("ᰔᰤ", "ಬ್ಲ್ಯ")
        bder = bder.Replace("ᰕᰤ", "ಮ್ಯ")
        bder = bder.Replace("ᰖᰤ", "ಮ್ಲ್ಯ")
        bder = bder.Replace("ᰗᰤ", "ಚ಼್ಯ")
        bder = bder.Replace("ᰘᰤ", "ಛ಼್ಯ")
        bder = bder.Replace("ᰙᰤ", "ಜ಼್ಯ")
        bder = bder.Replace("ᰚᰤ", "ಯ್ಯ")
        bder = bder.Replace("ᰛᰤ", "ರ್ಯ")
        bder = bder.Replace("ᰜᰤ", "ಲ್ಯ")
        bder = bder.Replace("ᰝᰤ", "ಹ್ಯ")
        bder = bder.Replace("ᰞᰤ", "ಹ್ಲ್ಯ")
        bder = bder.Replace("ᰟᰤ", "ವ್ಯ")
        bder = bder.Replace("ᰠᰤ", "ಸ್ಯ")
        bder = bder.Replace("ᰡᰤ", "ಶ್ಯ")
        bder = bder.Replace("ᰢᰤ", "ವ಼್ಯ")
        bder = bder.Replace("ᰣᰤ", "ಅ್ಯ")
        bder = bder.Replace("ᱍᰤ", "ಟ್ಯ")
        bder = bder.Replace("ᱎᰤ", "ಠ್ಯ")
        bder = bder.Replace("ᱏᰤ", "ಡ್ಯ")

        ' A consonant plus ᰥ becomes the consonant, ್ and ರ; for example, "ᰎᰥ" gives "ಪ್ರ". Any ᰥᰤ
        ' triple was already taken by the first subjoined pass.
        bder = bder.Replace("ᰀᰥ", "ಕ್ರ")
        bder = bder.Replace("ᰁᰥ", "ಕ್ಲ್ರ")
        bder = bder.Replace("ᰂᰥ", "ಖ್ರ")
        bder = bder.Replace("ᰃᰥ", "ಗ್ರ")
        bder = bder.Replace("ᰄᰥ", "ಗ್ಲ್ರ")
        bder = bder.Replace("ᰅᰥ", "ಙ್ರ")
        bder = bder.Replace("ᰆᰥ", "ಚ್ರ")
        bder = bder.Replace("ᰇᰥ", "ಛ್ರ")
        bder = bder.Replace("ᰈᰥ", "ಜ್ರ")
        bder = bder.Replace("ᰉᰥ", "ಞ್ರ")
        bder = bder.Replace("ᰊᰥ", "ತ್ರ")
        bder = bder.Replace("ᰋᰥ", "ಥ್ರ")
        bder = bder.Replace("ᰌᰥ", "ದ್ರ")
        bder = bder.Replace("ᰍᰥ", "ನ್ರ")
        bder = bder.Replace("ᰎᰥ", "ಪ್ರ")
        bder = bder.Replace("ᰏᰥ", "ಪ್ಲ್ರ")
        bder = bder.Replace("ᰐᰥ", "ಫ್ರ")
        bder = bder.Replace("ᰑᰥ", "ಫ಼್ರ")
        bder = bder.Replace("ᰒᰥ", "ಫ಼್ಲ್ರ")
        bder = bder.Replace("ᰓᰥ", "ಬ್ರ")
        bder = bder.Replace("ᰔᰥ", "ಬ್ಲ್ರ")
        bder = bder.Replace("ᰕᰥ", "ಮ್ರ")
        bder = bder.Replace("ᰖᰥ", "ಮ್ಲ್ರ")
        bder = bder.Replace("ᰗᰥ", "ಚ಼್ರ")
        bder = bder.Replace("ᰘᰥ", "ಛ಼್ರ")
        bder = bder.Replace("ᰙᰥ", "ಜ಼್ರ")
        bder = bder.Replace("ᰚᰥ", "ಯ್ರ")
        bder = bder.Replace("ᰛᰥ", "ರ್ರ")
        bder = bder.Replace("ᰜᰥ", "ಲ್ರ")
        bder = bder.Replace("ᰝᰥ", "ಹ್ರ")
        bder = bder.Replace("ᰞᰥ", "ಹ್ಲ್ರ")
        bder = bder.Replace("ᰟᰥ", "ವ್ರ")
        bder = bder.Replace("ᰠᰥ", "ಸ್ರ")
        bder = bder.Replace("ᰡᰥ", "ಶ್ರ")
        bder = bder.Replace("ᰢᰥ", "ವ಼್ರ")
        bder = bder.Replace("ᰣᰥ", "ಅ್ರ")
        bder = bder.Replace("ᱍᰥ", "ಟ್ರ")
        bder = bder.Replace("ᱎᰥ", "ಠ್ರ")
        bder = bder.Replace("ᱏᰥ", "ಡ್ರ")

        'combos

        bder = bder.Replace("ᰩᰀᰶ", "ಕೌ")
        ' A ᰩ before a consonant and ᰶ becomes the consonant followed by the Kannada AU sign, so
        ' the sign written before its consonant in the source ends up after it. This runs before
        ' the ᰩ-plus-consonant pairs, which would otherwise take the first two characters and
        ' strand the ᰶ.
        bder = bder.Replace("ᰩᰁᰶ", "ಕ್ಲೌ")
        bder = bder.Replace("ᰩᰂᰶ", "ಖೌ")
        bder = bder.Replace("ᰩᰃᰶ", "ಗೌ")
        bder = bder.Replace("ᰩᰄᰶ", "ಗ್ಲೌ")
        bder = bder.Replace("ᰩᰅᰶ", "ಙೌ")
        bder = bder.Replace("ᰩᰆᰶ", "ಚೌ")
        bder = bder.Replace("ᰩᰇᰶ", "ಛೌ")
        bder = bder.Replace("ᰩᰈᰶ", "ಜೌ")
        bder = bder.Replace("ᰩᰉᰶ", "ಞೌ") 'shaneto
        bder = bder.Replace("ᰩᰊᰶ", "ತೌ")
        bder = bder.Replace("ᰩᰋᰶ", "ಥೌ")
        bder = bder.Replace("ᰩᰌᰶ", "ದೌ")
        bder = bder.Replace("ᰩᰍᰶ", "ನೌ")
        bder = bder.Replace("ᰩᰎᰶ", "ಪೌ")
        bder = bder.Replace("ᰩᰏᰶ", "ಪ್ಲೌ")
        bder = bder.Replace("ᰩᰐᰶ", "ಫೌ")
        bder = bder.Replace("ᰩᰑᰶ", "ಫ಼ೌ")
        bder = bder.Replace("ᰩᰒᰶ", "ಫ಼್ಲೌ")
        bder = bder.Replace("ᰩᰓᰶ", "ಬೌ")
        bder = bder.Replace("ᰩᰔᰶ", "ಬ್ಲೌ")
        bder = bder.Replace("ᰩᰕᰶ", "ಮೌ")
        bder = bder.Replace("ᰩᰖᰶ", "ಮ್ಲೌ")
        bder = bder.Replace("ᰩᰗᰶ", "ಚ಼ೌ") 'jha
        bder = bder.Replace("ᰩᰘᰶ", "ಛ಼ೌ") 'ffa
        bder = bder.Replace("ᰩᰙᰶ", "ಜ಼ೌ") 'zha
        bder = bder.Replace("ᰩᰚᰶ", "ಯೌ")
        bder = bder.Replace("ᰩᰛᰶ", "ರೌ")
        bder = bder.Replace("ᰩᰜᰶ", "ಲೌ")
        bder = bder.Replace("ᰩᰝᰶ", "ಹೌ")
        bder = bder.Replace("ᰩᰞᰶ", "ಹ್ಲೌ") 'yrha i.e. 'hla'
        bder = bder.Replace("ᰩᰟᰶ", "ವೌ")
        bder = bder.Replace("ᰩᰠᰶ", "ಸೌ")
        bder = bder.Replace("ᰩᰡᰶ", "ಶೌ")
        bder = bder.Replace("ᰩᰢᰶ", "ವ಼ೌ") 'va+
        bder = bder.Replace("ᰩᰣᰶ", "ಔ")
        bder = bder.Replace("ᰩᱍᰶ", "ಟೌ")
        bder = bder.Replace("ᰩᱎᰶ", "ಠೌ")
        bder = bder.Replace("ᰩᱏᰶ", "ಡೌ")

        ' ᰩ-plus-consonant pairs not followed by ᰶ become the consonant with the short O sign; for
        ' example, "ᰩᰓ" gives "ಬೊ".
        bder = bder.Replace("ᰩᰀ", "ಕೊ")
        bder = bder.Replace("ᰩᰁ", "ಕ್ಲೊ")
        bder = bder.Replace("ᰩᰂ", "ಖೊ")
        bder = bder.Replace("ᰩᰃ", "ಗೊ")
        bder = bder.Replace("ᰩᰄ", "ಗ್ಲೊ")
        bder = bder.Replace("ᰩᰅ", "ಙೊ")
        bder = bder.Replace("ᰩᰆ", "ಚೊ")
        bder = bder.Replace("ᰩᰇ", "ಛೊ")
        bder = bder.Replace("ᰩᰈ", "ಜೊ")
        bder = bder.Replace("ᰩᰉ", "ಞೊ") 'shaneto
        bder = bder.Replace("ᰩᰊ", "ತೊ")
        bder = bder.Replace("ᰩᰋ", "ಥೊ")
        bder = bder.Replace("ᰩᰌ", "ದೊ")
        bder = bder.Replace("ᰩᰍ", "ನೊ")
        bder = bder.Replace("ᰩᰎ", "ಪೊ")
        bder = bder.Replace("ᰩᰏ", "ಪ್ಲೊ")
        bder = bder.Replace("ᰩᰐ", "ಫೊ")
        bder = bder.Replace("ᰩᰑ", "ಫ಼ೊ")
        bder = bder.Replace("ᰩᰒ", "ಫ಼್ಲೊ")
        bder = bder.Replace("ᰩᰓ", "ಬೊ")
        bder = bder.Replace("ᰩᰔ", "ಬ್ಲೊ")
        bder = bder.Replace("ᰩᰕ", "ಮೊ")
        bder = bder.Replace("ᰩᰖ", "ಮ್ಲೊ")
        bder = bder.Replace("ᰩᰗ", "ಚ಼ೊ") 'jha
        bder = bder.Replace("ᰩᰘ", "ಛ಼ೊ") 'ffa
        bder = bder.Replace("ᰩᰙ", "ಜ಼ೊ") 'zha
        bder = bder.Replace("ᰩᰚ", "ಯೊ")
        bder = bder.Replace("ᰩᰛ", "ರೊ")
        bder = bder.Replace("ᰩᰜ", "ಲೊ")
        bder = bder.Replace("ᰩᰝ", "ಹೊ")
        bder = bder.Replace("ᰩᰞ", "ಹ್ಲೊ")
        bder = bder.Replace("ᰩᰟ", "ವೊ")
        bder = bder.Replace("ᰩᰠ", "ಸೊ")
        bder = bder.Replace("ᰩᰡ", "ಶೊ")
        bder = bder.Replace("ᰩᰢ", "ವ಼ೊ") 'va+
        bder = bder.Replace("ᰩᰣ", "ಔ")
        bder = bder.Replace("ᰩᱍ", "ಟೊ")
        bder = bder.Replace("ᰩᱎ", "ಠೊ")
        bder = bder.Replace("ᰩᱏ", "ಡೊ")

        bder = bder.Replace("ᰩᰀ", "ಕೋ")
        bder = bder.Replace("ᰩᰁ", "ಕ್ಲೋ")
        bder = bder.Replace("ᰩᰂ", "ಖೋ")
        bder = bder.Replace("ᰩᰃ", "ಗೋ")
        bder = bder.Replace("ᰩᰄ", "ಗ್ಲೋ")
        bder = bder.Replace("ᰩᰅ", "ಙೋ")
        bder = bder.Replace("ᰩᰆ", "ಚೋ")
        bder = bder.Replace("ᰩᰇ", "ಛೋ")
        bder = bder.Replace("ᰩᰈ", "ಜೋ")
        bder = bder.Replace("ᰩᰉ", "ಞೋ") 'shaneto 
        bder = bder.Replace("ᰩᰊ", "ತೋ")
        bder = bder.Replace("ᰩᰋ", "ಥೋ")
        bder = bder.Replace("ᰩᰌ", "ದೋ")
        bder = bder.Replace("ᰩᰍ", "ನೋ")
        bder = bder.Replace("ᰩᰎ", "ಪೋ")
        bder = bder.Replace("ᰩᰏ", "ಪ್ಲೋ")
        bder = bder.Replace("ᰩᰐ", "ಫೋ")
        bder = bder.Replace("ᰩᰑ", "ಫ಼ೋ")
        bder = bder.Replace("ᰩᰒ", "ಫ಼್ಲೋ")
        bder = bder.Replace("ᰩᰓ", "ಬೋ")
        bder = bder.Replace("ᰩᰔ", "ಬ್ಲೋ")
        bder = bder.Replace("ᰩᰕ", "ಮೋ")
        bder = bder.Replace("ᰩᰖ", "ಮ್ಲೋ")
        bder = bder.Replace("ᰩᰗ", "ಚ಼ೋ") 'jha
        bder = bder.Replace("ᰩᰘ", "ಛ಼ೋ") 'ffa
        bder = bder.Replace("ᰩᰙ", "ಜ಼ೋ") 'zha
        bder = bder.Replace("ᰩᰚ", "ಯೋ")
        bder = bder.Replace("ᰩᰛ", "ರೋ")
        bder = bder.Replace("ᰩᰜ", "ಲೋ")
        bder = bder.Replace("ᰩᰝ", "ಹೋ")
        bder = bder.Replace("ᰩᰞ", "ಹ್ಲೋ")
        bder = bder.Replace("ᰩᰟ", "ವೋ")
        bder = bder.Replace("ᰩᰠ", "ಸೋ")
        bder = bder.Replace("ᰩᰡ", "ಶೋ")
        bder = bder.Replace("ᰩᰢ", "ವ಼ೋ") 'va+
        bder = bder.Replace("ᰩᰣ", "ಅೋ")
        bder = bder.Replace("ᰩᱍ", "ಟೋ")
        bder = bder.Replace("ᰩᱎ", "ಠೋ")
        bder = bder.Replace("ᰩᱏ", "ಡೋ")

        ' A ᰴ before a consonant becomes that consonant with the AI sign. This must stay ahead of
        ' the subjoined-letter pass, where any ᰴ still present is turned into ಞ್ instead.
        bder = bder.Replace("ᰴᰀ", "ಕೈ")
        bder = bder.Replace("ᰴᰁ", "ಕ್ಲೈ")
        bder = bder.Replace("ᰴᰂ", "ಖೈ")
        bder = bder.Replace("ᰴᰃ", "ಗೈ")
        bder = bder.Replace("ᰴᰄ", "ಗ್ಲೈ")
        bder = bder.Replace("ᰴᰅ", "ಙೈ")
        bder = bder.Replace("ᰴᰆ", "ಚೈ")
        bder = bder.Replace("ᰴᰇ", "ಛೈ")
        bder = bder.Replace("ᰴᰈ", "ಜೈ")
        bder = bder.Replace("ᰴᰉ", "ಞೈ") 'shaneto
        bder = bder.Replace("ᰴᰊ", "ತೈ")
        bder = bder.Replace("ᰴᰋ", "ಥೈ")
        bder = bder.Replace("ᰴᰌ", "ದೈ")
        bder = bder.Replace("ᰴᰍ", "ನೈ")
        bder = bder.Replace("ᰴᰎ", "ಪೈ")
        bder = bder.Replace("ᰴᰏ", "ಪ್ಲೈ")
        bder = bder.Replace("ᰴᰐ", "ಫೈ")
        bder = bder.Replace("ᰴᰑ", "ಫ಼ೈ")
        bder = bder.Replace("ᰴᰒ", "ಫ಼್ಲೈ")
        bder = bder.Replace("ᰴᰓ", "ಬೈ")
        bder = bder.Replace("ᰴᰔ", "ಬ್ಲೈ")
        bder = bder.Replace("ᰴᰕ", "ಮೈ")
        bder = bder.Replace("ᰴᰖ", "ಮ್ಲೈ")
        bder = bder.Replace("ᰴᰗ", "ಚ಼ೈ") 'jha
        bder = bder.Replace("ᰴᰘ", "ಛ಼ೈ") 'ffa
        bder = bder.Replace("ᰴᰙ", "ಜ಼ೈ") 'zha
        bder = bder.Replace("ᰴᰚ", "ಯೈ")
        bder = bder.Replace("ᰴᰛ", "ರೈ")
        bder = bder.Replace("ᰴᰜ", "ಲೈ")
        bder = bder.Replace("ᰴᰝ", "ಹೈ")
        bder = bder.Replace("ᰴᰞ", "ಹ್ಲೈ")
        bder = bder.Replace("ᰴᰟ", "ವೈ")
        bder = bder.Replace("ᰴᰠ", "ಸೈ")
        bder = bder.Replace("ᰴᰡ", "ಶೈ")
        bder = bder.Replace("ᰴᰢ", "ವ಼ೈ") 'va+
        bder = bder.Replace("ᰴᰣ", "ಐ")
        bder = bder.Replace("ᰴᱍ", "ಟೈ")
        bder = bder.Replace("ᰴᱎ", "ಠೈ")
        bder = bder.Replace("ᰴᱏ", "ಡೈ")

        bder = bder.Replace("ᰧᰀ", "ಕಿ")
        bder = bder.Replace("ᰧᰁ", "ಕ್ಲಿ")
        bder = bder.Replace("ᰧᰂ", "ಖಿ")
        bder = bder.Replace("ᰧᰃ", "ಗಿ")
        bder = bder.Replace("ᰧᰄ", "ಗ್ಲಿ")
        bder = bder.Replace("ᰧᰅ", "ಙಿ")
        bder = bder.Replace("ᰧᰆ", "ಚಿ")
        bder = bder.Replace("ᰧᰇ", "ಛಿ")
        bder = bder.Replace("ᰧᰈ", "ಜಿ")
        bder = bder.Replace("ᰧᰉ", "ಞಿ") 'shaneto
        bder = bder.Replace("ᰧᰊ", "ತಿ")
        bder = bder.Replace("ᰧᰋ", "ಥಿ")
        bder = bder.Replace("ᰧᰌ", "ದಿ")
        bder = bder.Replace("ᰧᰍ", "ನಿ")
        bder = bder.Replace("ᰧᰎ", "ಪಿ")
        bder = bder.Replace("ᰧᰏ", "ಪ್ಲಿ")
        bder = bder.Replace("ᰧᰐ", "ಫಿ")
        bder = bder.Replace("ᰧᰑ", "ಫ಼ಿ")
        bder = bder.Replace("ᰧᰒ", "ಫ಼್ಲಿ")
        bder = bder.Replace("ᰧᰓ", "ಬಿ")
        bder = bder.Replace("ᰧᰔ", "ಬ್ಲಿ")
        bder = bder.Replace("ᰧᰕ", "ಮಿ")
        bder = bder.Replace("ᰧᰖ", "ಮ್ಲಿ")
        bder = bder.Replace("ᰧᰗ", "ಚ಼ಿ") 'jha
        bder = bder.Replace("ᰧᰘ", "ಛ಼ಿ") 'ffa
        bder = bder.Replace("ᰧᰙ", "ಜ಼ಿ") 'zha
        bder = bder.Replace("ᰧᰚ", "ಯಿ")
        bder = bder.Replace("ᰧᰛ", "ರಿ")
        bder = bder.Replace("ᰧᰜ", "ಲಿ")
        bder = bder.Replace("ᰧᰝ", "ಹಿ")
        bder = bder.Replace("ᰧᰞ", "ಹ್ಲಿ")
        bder = bder.Replace("ᰧᰟ", "ವಿ")
        bder = bder.Replace("ᰧᰠ", "ಸಿ")
        bder = bder.Replace("ᰧᰡ", "ಶಿ")
        bder = bder.Replace("ᰧᰢ", "ವ಼ಿ") 'va+
        bder = bder.Replace("ᰧᰣ", "ಇ")
        bder = bder.Replace("ᰧᱍ", "ಟಿ")
        bder = bder.Replace("ᰧᱎ", "ಠಿ")
        bder = bder.Replace("ᰧᱏ", "ಡಿ")

        'independent vowels
        bder = bder.Replace("ᰣᰶ", "ಅ")
        ' These keys work on ᰣ and on vowel signs next to it. They see only text that none of the
        ' consonant pairs above already claimed.
        bder = bder.Replace("ᰣᰦ", "ಆ")
        bder = bder.Replace("ᰧᰣ", "ಇ")
        bder = bder.Replace("ᰧᰣᰶ", "ಈ")
        bder = bder.Replace("ᰣᰪ", "ಉ")
        bder = bder.Replace("ᰣᰫ", "ಊ")
        ' The three-character ᰜᰛ forms are listed before the two-character ᰛ forms. This way "ᰜᰛᰪ"
        ' becomes "ಌ" as a whole, rather than ᰜ followed by "ಋ".
        bder = bder.Replace("ᰜᰛᰪ", "ಌ")
        bder = bder.Replace("ᰜᰛᰫ", "ೡ")
        bder = bder.Replace("ᰛᰪ", "ಋ")
        bder = bder.Replace("ᰛᰫ", "ೠ")
        bder = bder.Replace("ᰣᰬ", "ಎ")
        bder = bder.Replace("ᰣᰬ", "ಏ")
        bder = bder.Replace("ᰴᰣ", "ಐ")
        bder = bder.Replace("ᰨᰣ", "ಒ")
        bder = bder.Replace("ᰨᰣ", "ಓ")
        bder = bder.Replace("ᰩᰣ", "ಔ")

        'consonants
        bder = bder.Replace("ᰀᰶ", "ಕ")
        ' A consonant with ᰶ becomes the bare Kannada letter with no ್; for example, "ᰍᰶ" gives
        ' "ನ". This must precede the single-character pass, which would otherwise add ್ to the
        ' consonant and leave the ᰶ behind.
        bder = bder.Replace("ᰂᰶ", "ಖ")
        bder = bder.Replace("ᰃᰶ", "ಗ")
        bder = bder.Replace("ᰃᰶ", "ಘ")
        bder = bder.Replace("ᰅᰶ", "ಙ")
        bder = bder.Replace("ᰆᰶ", "ಚ")
        bder = bder.Replace("ᰇᰶ", "ಛ")
        bder = bder.Replace("ᰈᰶ", "ಜ")
        bder = bder.Replace("ᰈᰶ", "ಝ")
        bder = bder.Replace("ᰉᰶ", "ಞ")
        bder = bder.Replace("ᰊᰶ", "ತ")
        bder = bder.Replace("ᰋᰶ", "ಥ")
        bder = bder.Replace("ᰌᰶ", "ದ")
        bder = bder.Replace("ᰌᰶ", "ಧ")
        bder = bder.Replace("ᰍᰶ", "ನ")
        bder = bder.Replace("ᰎᰶ", "ಪ")
        bder = bder.Replace("ᰐᰶ", "ಫ")
        bder = bder.Replace("ᰓᰶ", "ಬ")
        bder = bder.Replace("ᰓᰶ", "ಭ")
        bder = bder.Replace("ᰕᰶ", "ಮ")
        bder = bder.Replace("ᰚᰶ", "ಯ")
        bder = bder.Replace("ᰛᰶ", "ರ")
        bder = bder.Replace("ᰛᰶ", "ಱ")
        bder = bder.Replace("ᰜᰶ", "ಲ")
        bder = bder.Replace("ᰟᰶ", "ವ")
        bder = bder.Replace("ᰡᰶ", "ಶ")
        bder = bder.Replace("ᰡᰶ", "ಷ")
        bder = bder.Replace("ᰠᰶ", "ಸ")
        bder = bder.Replace("ᰝᰶ", "ಹ")
        bder = bder.Replace("ᰜᰶ", "ಳ")
        bder = bder.Replace("ᰜᰶ", "ೞ")

        ' Any consonant still standing alone at this point is followed by ್ in the output; for
        ' example, a bare "ᰀ" gives "ಕ್". Because these keys are single characters, they must come
        ' after every cluster and pair that starts with or contains them.
        bder = bder.Replace("ᰀ", "ಕ್")
        bder = bder.Replace("ᰂ", "ಖ್")
        bder = bder.Replace("ᰃ", "ಗ್")
        bder = bder.Replace("ᰃ", "ಘ")
        bder = bder.Replace("ᰅ", "ಙ್")
        bder = bder.Replace("ᰆ", "ಚ್")
        bder = bder.Replace("ᰇ", "ಛ್")
        bder = bder.Replace("ᰈ", "ಜ್")
        bder = bder.Replace("ᰈ", "ಝ್")
        bder = bder.Replace("ᰉ", "ಞ್")
        ' ᱍ, ᱎ and ᱏ appear in the vowel and subjoined tables above, but when standing alone they
        ' are converted only here.
        bder = bder.Replace("ᱍ", "ಟ್")
        bder = bder.Replace("ᱎ", "ಠ್")
        bder = bder.Replace("ᱏ", "ಡ್")
        bder = bder.Replace("ᱍ", "ಢ್")
        bder = bder.Replace("ᰊ", "ತ್")
        bder = bder.Replace("ᰋ", "ಥ್")
        bder = bder.Replace("ᰌ", "ದ್")
        bder = bder.Replace("ᰌ", "ಧ್")
        bder = bder.Replace("ᰍ", "ನ್")
        bder = bder.Replace("ᰍ", "ಣ್")
        bder = bder.Replace("ᰎ", "ಪ್")
        bder = bder.Replace("ᰐ", "ಫ್")
        bder = bder.Replace("ᰓ", "ಬ್")
        bder = bder.Replace("ᰕ", "ಮ್")
        bder = bder.Replace("ᰚ", "ಯ್")
        bder = bder.Replace("ᰛ", "ರ್")
        bder = bder.Replace("ᰛ", "ಱ್")
        bder = bder.Replace("ᰜ", "ಲ್")
        bder = bder.Replace("ᰟ", "ವ್")
        bder = bder.Replace("ᰡ", "ಶ್")
        bder = bder.Replace("ᰡ", "ಷ್")
        bder = bder.Replace("ᰠ", "ಸ್")
        bder = bder.Replace("ᰝ", "ಹ್")
        bder = bder.Replace("ᰜ", "ಳ್")
        bder = bder.Replace("ᰜ", "ೞ್")
        ' A ᰣ not taken by any vowel or cluster key above becomes ಅ.
        bder = bder.Replace("ᰣ", "ಅ")

        'subjoined letters
        bder = bder.Replace("ᰭ", "ಕ್")
        ' Each of these single source letters becomes a Kannada consonant with ್. Since they run
        ' after the clusters, only occurrences not already taken by an earlier key reach this
        ' point.
        bder = bder.Replace("ᰮ", "ಮ್")
        bder = bder.Replace("ᰯ", "ಲ್")
        bder = bder.Replace("ᰰ", "ನ್")
        bder = bder.Replace("ᰱ", "ಪ್")
        bder = bder.Replace("ᰲ", "ರ್")
        bder = bder.Replace("ᰳ", "ತ್")
        ' ᰴ also serves as the AI prefix above, so only a ᰴ that was not followed by one of the
        ' listed consonants becomes ಞ್ here.
        bder = bder.Replace("ᰴ", "ಞ್")
        bder = bder.Replace("ᰵ", "ಙ್")

        'digits
        bder = bder.Replace("᱀", "೦")
        ' The ten source digits map one to one onto the Kannada digits ೦ to ೯. They share no
        ' characters with any other key, so their place in the sequence does not affect the
        ' result.
        bder = bder.Replace("᱁", "೧")
        bder = bder.Replace("᱂", "೨")
        bder = bder.Replace("᱃", "೩")
        bder = bder.Replace("᱄", "೪")
        bder = bder.Replace("᱅", "೫")
        bder = bder.Replace("᱆", "೬")
        bder = bder.Replace("᱇", "೭")
        bder = bder.Replace("᱈", "೮")
        bder = bder.Replace("᱉", "೯")

        'modifiers
        bder = bder.Replace("ᰦ", "ಾ")
        ' Signs left after every earlier pass are converted where they stand, without the swap the
        ' prefix pairs above perform. For example, a leftover ᰧ becomes ಿ in the position it
        ' already had.
        bder = bder.Replace("ᰧ", "ಿ")
        bder = bder.Replace("ᰪ", "ು")
        bder = bder.Replace("ᰫ", "ೂ")
        bder = bder.Replace("ᰬ", "ೇ")

        ' The builder is read only once, after all passes have run, and the result reuses the
        ' strSource variable.
        strSource = bder.ToString()
        ' Only a strTargetScript equal to "Roman" sends the text on for romanisation. For any
        ' other value, including Nothing, the Kannada text is returned unchanged.
        If strTargetScript = "Roman" Then
            ' A new clsIL2R is created on every call. Its Kannada2Roman receives the complete
            ' Kannada string, leading space included, and its result becomes the return value.
            Dim RomanConverter As New clsIL2R
            strSource = RomanConverter.Kannada2Roman(strSource)
        End If
        Return strSource
    End Function

End Class
End Namespace
