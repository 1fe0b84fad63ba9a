' Normalises source text in Gurmukhi, Malayalam, Tamil and Limbu. Each handler puts a space in
' front of the input and then runs a fixed, ordered chain of StringBuilder.Replace rewrites. Each
' Replace works on the output of the ones before it, so a longer or more specific sequence has to
' be listed ahead of any shorter one it contains. The added space lets rules spot the start of the
' first word, and it stays on the returned string. The Limbu handler maps letters onto Kannada
' and, for a Roman target, passes that result to clsIL2R.Kannada2Roman.
Option Strict Off


Imports Lorbetra.clsSymbol
Imports System.Text

Namespace Lorbetra
Partial Public Class clsIL2IL


    ''' <summary>
    ''' Turns the addak into an explicit doubled conjunct. The input " ਪੱਕਾ" comes back as " ਪਕ੍ਕਾ",
    ''' leading space included.
    ''' </summary>
    Private Function SourceGurmukhiHandler(ByVal strSource As String) As Object
        Dim strOut As New System.Text.StringBuilder
        strOut.Append(" " & strSource)
        ' The tippi is rewritten to the adak bindi, so later steps only ever meet one of the two
        ' nasal signs.
        strOut = strOut.Replace("ੰ", "ਁ")
        ' Each rule replaces the addak and the consonant after it, for example ੱਕ becomes ਕ੍ਕ.
        ' Consonants written with the nukta come first, so their base letter does not match alone.
        strOut = strOut.Replace("ੱਖ਼", "ਖ਼੍ਖ਼")
        strOut = strOut.Replace("ੱਗ਼", "ਗ਼੍ਗ਼")
        strOut = strOut.Replace("ੱਜ਼", "ਜ਼੍ਜ਼")
        strOut = strOut.Replace("ੱੜ", "ੜ੍ੜ")
        strOut = strOut.Replace("ੱਫ਼", "ਫ਼੍ਫ਼")
        strOut = strOut.Replace("ੱਕ", "ਕ੍ਕ")
        strOut = strOut.Replace("ੱਖ", "ਖ੍ਖ")
        strOut = strOut.Replace("ੱਗ", "ਗ੍ਗ")
        strOut = strOut.Replace("ੱਘ", "ਘ੍ਘ")
        strOut = strOut.Replace("ੱਙ", "ਙ੍ਙ")
        strOut = strOut.Replace("ੱਚ", "ਚ੍ਚ")
        strOut = strOut.Replace("ੱਛ", "ਛ੍ਛ")
        strOut = strOut.Replace("ੱਜ", "ਜ੍ਜ")
        strOut = strOut.Replace("ੱਝ", "ਝ੍ਝ")
        strOut = strOut.Replace("ੱਞ", "ਞ੍ਞ")
        strOut = strOut.Replace("ੱਟ", "ਟ੍ਟ")
        strOut = strOut.Replace("ੱਠ", "ਠ੍ਠ")
        strOut = strOut.Replace("ੱਡ", "ਡ੍ਡ")
        strOut = strOut.Replace("ੱਢ", "ਢ੍ਢ")
        strOut = strOut.Replace("ੱਣ", "ਣ੍ਣ")
        strOut = strOut.Replace("ੱਤ", "ਤ੍ਤ")
        strOut = strOut.Replace("ੱਥ", "ਥ੍ਥ")
        strOut = strOut.Replace("ੱਦ", "ਦ੍ਦ")
        strOut = strOut.Replace("ੱਧ", "ਧ੍ਧ")
        strOut = strOut.Replace("ੱਨ", "ਨ੍ਨ")
        strOut = strOut.Replace("ੱਪ", "ਪ੍ਪ")
        strOut = strOut.Replace("ੱਫ", "ਫ੍ਫ")
        strOut = strOut.Replace("ੱਬ", "ਬ੍ਬ")
        strOut = strOut.Replace("ੱਭ", "ਭ੍ਭ")
        strOut = strOut.Replace("ੱਮ", "ਮ੍ਮ")
        strOut = strOut.Replace("ੱਯ", "ਯ੍ਯ")
        strOut = strOut.Replace("ੱਰ", "ਰ੍ਰ")
        ' ਲ਼ and ਸ਼ each sit just above the rule for their base letter, which keeps the
        ' nukta-first order that the earlier rules follow.
        strOut = strOut.Replace("ੱਲ਼", "ਲ਼੍ਲ਼")
        strOut = strOut.Replace("ੱਲ", "ਲ੍ਲ")
        strOut = strOut.Replace("ੱਵ", "ਵ੍ਵ")
        strOut = strOut.Replace("ੱਸ਼", "ਸ਼੍ਸ਼")
        strOut = strOut.Replace("ੱਸ", "ਸ੍ਸ")
        strOut = strOut.Replace("ੱਹ", "ਹ੍ਹ")



        ' An addak that is not followed by one of the listed consonants, for example at the end of
        ' a word, is left as it is.
        Return strOut.ToString
    End Function

    ''' <summary>
    ''' Folds variant Malayalam spellings into one set of forms: vowel signs, archaic letters and
    ''' nasal signs, and chillu letters.
    ''' </summary>
    Private Function SourceMalayalamHandler(ByVal strSource As String) As Object
        Dim strOut As New System.Text.StringBuilder
        strOut.Append(" " & strSource)
        strOut = strOut.Replace("ൌ", "ൗ")
        strOut = strOut.Replace("ൊ", "ൊ")
        strOut = strOut.Replace("ോ", "ോ")
        strOut = strOut.Replace("ൌ", "ൗ")
        ' After the rules at 65 and 68, any ൌ has become ൗ. This line then turns every ൗ into ൌ,
        ' so both spellings of that vowel sign end up as ൌ.
        strOut = strOut.Replace("ൗ", "ൌ")
        strOut = strOut.Replace("ൟ", "ഈ")

        strOut = strOut.Replace("ൎ", "ര്")
        strOut = strOut.Replace("഻", "്")
        ' This must run before the next line. Once the rule below turns every ഼ into ്, the ഼ഺ
        ' pair could no longer match.
        strOut = strOut.Replace("഼ഺ", "ട")
        strOut = strOut.Replace("഼", "്")
        strOut = strOut.Replace("ഩ", "ന")
        strOut = strOut.Replace("ഀ", "ം")
        strOut = strOut.Replace("ഄ", "ം")

        ' Each chillu letter is spelled out as its base consonant, the virama and the character
        ' given by code point &H200D. For example, " ൻ" becomes " ന്" followed by that character.
        strOut = strOut.Replace("ൺ", "ണ്" & ChrW(&H200D))
        strOut = strOut.Replace("ൻ", "ന്" & ChrW(&H200D))
        strOut = strOut.Replace("ർ", "ര്" & ChrW(&H200D))
        strOut = strOut.Replace("ൽ", "ല്" & ChrW(&H200D))
        strOut = strOut.Replace("ൾ", "ള്" & ChrW(&H200D))
        strOut = strOut.Replace("ൿ", "ക്" & ChrW(&H200D))
        strOut = strOut.Replace("ൔ", "മ്" & ChrW(&H200D))
        strOut = strOut.Replace("ൕ", "യ്" & ChrW(&H200D))
        strOut = strOut.Replace("ൖ", "ഴ്" & ChrW(&H200D))


        Return strOut.ToString
    End Function


    ''' <summary>
    ''' Rewrites Tamil letters into other code points depending on what sits around them: after a
    ''' nasal with virama, between two listed letters, or at the start of a word.
    ''' </summary>
    Private Function SourceTamilHandler(ByVal strSource As String) As Object
        Dim strOut As New System.Text.StringBuilder

        strOut.Append(" " & strSource)
        ' These rules only match a க that directly follows a nasal and its virama. Other க are
        ' left alone.
        strOut = strOut.Replace("ங்க", "ங்" & ChrW(&HB97))
        strOut = strOut.Replace("ஞ்க", "ஞ்" & ChrW(&HB97))
        strOut = strOut.Replace("ண்க", "ண்" & ChrW(&HB97))
        strOut = strOut.Replace("ந்க", "ந்" & ChrW(&HB97))
        strOut = strOut.Replace("ன்க", "ன்" & ChrW(&HB97))

        strOut = strOut.Replace("ங்ச", "ங்ஜ")
        strOut = strOut.Replace("ஞ்ச", "ஞ்ஜ")
        strOut = strOut.Replace("ண்ச", "ண்ஜ")
        strOut = strOut.Replace("ந்ச", "ந்ஜ")
        strOut = strOut.Replace("ன்ச", "ன்ஜ")

        strOut = strOut.Replace("ம்க", "ம்" & ChrW(&HB97))

        ' Every ட is rewritten here, and the next two lines put back the original letter in two
        ' places. One is right after a space, which includes the first word thanks to the space
        ' added at 98. The other is the doubled cluster ட்ட.
        strOut = strOut.Replace("ட", ChrW(&HBA1))
        strOut = strOut.Replace(" " & ChrW(&HBA1), " ட")
        strOut = strOut.Replace(ChrW(&HBA1) & "்" & ChrW(&HBA1), "ட்ட")

        Dim pChar1 As Char
        Dim pChar2 As Char
        ' The 45 characters are the independent vowels, consonants and dependent vowel signs that
        ' count as neighbours in the loops below. The virama and the space are not among them.
        Dim strChars() As Char = {"அ", "ஆ", "இ", "ஈ", "உ", "ஊ", "எ", "ஏ", "ஐ", "ஒ", "ஓ", _
           "ஔ", "க", "ங", "ச", "ஜ", "ஞ", _
           "ட", "ண", "த", "ந", "ன", "ப", "ம", "ய", _
           "ர", "ற", "ல", "ள", "ழ", "வ", "ஷ", "ஸ", "ஹ", "ா", "ி", "ீ", "ு", "ூ", "ெ", "ே", "ை", "ொ", "ோ", "ௌ"}

        ' Tries all 45 × 45 = 2025 pairs. A த is rewritten only when both its left and right
        ' neighbours are in strChars. So "அதை" changes, while "த்த" (after a virama) and a
        ' word-final த do not.
        For i1 As Integer = 0 To (strChars.Count - 1)
            For i2 As Integer = 0 To (strChars.Count - 1)
                pChar1 = strChars(i1)
                pChar2 = strChars(i2)
                strOut = strOut.Replace(pChar1.ToString & "த" & pChar2.ToString, pChar1.ToString & ChrW(&HBA5) & pChar2.ToString)
            Next
        Next
        ' Handles the case the loop skipped: a த after a nasal with virama gets its own code
        ' point.
        strOut = strOut.Replace("ங்த", "ங்" & ChrW(&HBA6))
        strOut = strOut.Replace("ஞ்த", "ஞ்" & ChrW(&HBA6))
        strOut = strOut.Replace("ண்த", "ண்" & ChrW(&HBA6))
        strOut = strOut.Replace("ந்த", "ந்" & ChrW(&HBA6))
        strOut = strOut.Replace("ன்த", "ன்" & ChrW(&HBA6))
        strOut = strOut.Replace("ம்த", "ம்" & ChrW(&HBA6))

        ' Does the same pass for ப, and the lines after it give the nasal-plus-virama case a
        ' separate code point.
        For i1 As Integer = 0 To (strChars.Count - 1)
            For i2 As Integer = 0 To (strChars.Count - 1)
                pChar1 = strChars(i1)
                pChar2 = strChars(i2)
                strOut = strOut.Replace(pChar1.ToString & "ப" & pChar2.ToString, pChar1.ToString & ChrW(&HBAD) & pChar2.ToString)
            Next
        Next
        strOut = strOut.Replace("ங்ப", "ங்" & ChrW(&HBAC))
        strOut = strOut.Replace("ஞ்ப", "ஞ்" & ChrW(&HBAC))
        strOut = strOut.Replace("ண்ப", "ண்" & ChrW(&HBAC))
        strOut = strOut.Replace("ந்ப", "ந்" & ChrW(&HBAC))
        strOut = strOut.Replace("ன்ப", "ன்" & ChrW(&HBAC))
        strOut = strOut.Replace("ம்ப", "ம்" & ChrW(&HBAC))
        Return strOut.ToString
    End Function

#Region "Limbu Source Handler"

    ''' <summary>
    ''' Unlike the other handlers, this one is Public, returns String and may change the output
    ''' script.
    ''' </summary>
    Public Function SourceLimbuHandler(ByVal strSource As String, ByVal strTargetScript As String) As String
        Dim strOut As New System.Text.StringBuilder
        strOut.Append(" " & strSource)
        ' Subjoined letters and final consonants become a Kannada virama plus a consonant. They
        ' are replaced first, so they never reach the plain consonant rules below.
        strOut = strOut.Replace("ᤩ", "್ಯ")
        strOut = strOut.Replace("ᤪ", "್ರ")
        strOut = strOut.Replace("ᤫ", "್ವ")
        strOut = strOut.Replace("ᤰ", "್ಕ")
        strOut = strOut.Replace("ᤱ", "್ಙ")
        strOut = strOut.Replace("ᤲ", "ಂ")
        strOut = strOut.Replace("ᤳ", "್ತ")
        strOut = strOut.Replace("ᤴ", "್ನ")
        strOut = strOut.Replace("ᤵ", "್ಪ")
        strOut = strOut.Replace("ᤶ", "್ಮ")
        strOut = strOut.Replace("ᤷ", "್ರ")
        strOut = strOut.Replace("ᤸ", "್ಲ")
        ' Vowel-carrier pairs must come before the bare carrier at 180 and the lone vowel signs at
        ' 209. If they didn't, " ᤀᤠ" would become " ಅಾ" instead of " ಆ".
        strOut = strOut.Replace("ᤀᤠ", "ಆ")
        strOut = strOut.Replace("ᤀᤡ", "ಈ")
        strOut = strOut.Replace("ᤀᤢ", "ಊ")
        strOut = strOut.Replace("ᤀᤧ", "ಎ")
        strOut = strOut.Replace("ᤀᤣ", "ಏ")
        strOut = strOut.Replace("ᤀᤤ", "ಐ")
        strOut = strOut.Replace("ᤀᤨ", "ಒ")
        strOut = strOut.Replace("ᤀᤥ", "ಓ")
        strOut = strOut.Replace("ᤀᤦ", "ಔ")
        strOut = strOut.Replace("ᤀ", "ಅ")
        strOut = strOut.Replace("ᤁ", "ಕ")
        strOut = strOut.Replace("ᤂ", "ಖ")
        strOut = strOut.Replace("ᤃ", "ಗ")
        strOut = strOut.Replace("ᤄ", "ಘ")
        strOut = strOut.Replace("ᤅ", "ಙ")
        strOut = strOut.Replace("ᤆ", "ಚ")
        strOut = strOut.Replace("ᤇ", "ಛ")
        strOut = strOut.Replace("ᤈ", "ಜ")
        strOut = strOut.Replace("ᤉ", "ಝ")
        strOut = strOut.Replace("ᤊ", "ಞ")
        strOut = strOut.Replace("ᤋ", "ತ")
        strOut = strOut.Replace("ᤌ", "ಥ")
        strOut = strOut.Replace("ᤍ", "ದ")
        strOut = strOut.Replace("ᤎ", "ಧ")
        strOut = strOut.Replace("ᤏ", "ನ")
        strOut = strOut.Replace("ᤐ", "ಪ")
        strOut = strOut.Replace("ᤑ", "ಫ")
        strOut = strOut.Replace("ᤒ", "ಬ")
        strOut = strOut.Replace("ᤓ", "ಭ")
        strOut = strOut.Replace("ᤔ", "ಮ")
        strOut = strOut.Replace("ᤕ", "ಯ")
        strOut = strOut.Replace("ᤖ", "ರ")
        strOut = strOut.Replace("ᤗ", "ಲ")
        strOut = strOut.Replace("ᤘ", "ವ")
        strOut = strOut.Replace("ᤙ", "ಶ")
        strOut = strOut.Replace("ᤚ", "ಷ")
        strOut = strOut.Replace("ᤛ", "ಸ")
        strOut = strOut.Replace("ᤜ", "ಹ")
        strOut = strOut.Replace("ᤠ", "ಾ")
        strOut = strOut.Replace("ᤡ", "ೀ")
        strOut = strOut.Replace("ᤢ", "ೂ")
        strOut = strOut.Replace("ᤣ", "ೇ")
        strOut = strOut.Replace("ᤤ", "ೈ")
        strOut = strOut.Replace("ᤥ", "ೋ")
        strOut = strOut.Replace("ᤦ", "ೌ")
        strOut = strOut.Replace("ᤧ", "ೆ")
        strOut = strOut.Replace("ᤨ", "ೊ")
        strOut = strOut.Replace("᤹", ",")
        strOut = strOut.Replace("᤺", "ಃ")
        strOut = strOut.Replace("᤻", "॒")
        ' Limbu digits map one-to-one onto Kannada digits, for example ᥇ becomes ೧.
        strOut = strOut.Replace("᥆", "೦")
        strOut = strOut.Replace("᥇", "೧")
        strOut = strOut.Replace("᥈", "೨")
        strOut = strOut.Replace("᥉", "೩")
        strOut = strOut.Replace("᥊", "೪")
        strOut = strOut.Replace("᥋", "೫")
        strOut = strOut.Replace("᥌", "೬")
        strOut = strOut.Replace("᥍", "೭")
        strOut = strOut.Replace("᥎", "೮")
        strOut = strOut.Replace("᥏", "೯")
        strSource = strOut.ToString
        ' Romanisation happens only when strTargetScript is "Roman". Any other value returns the
        ' Kannada text with its leading space.
        If strTargetScript = "Roman" Then
            Dim RomanConverter As New clsIL2R
            strSource = RomanConverter.Kannada2Roman(strSource)
        End If
        Return strSource
    End Function


#End Region


End Class
End Namespace
