' Converts text from one Indic script to another by using the parallel layout of the nine Unicode
' blocks from Devanagari to Malayalam, each 128 code points wide. A character's block is found
' from its code point range, and the character is moved to the same offset in the target block.
' WelcomeIL2IL runs three stages in order: SourcePreProcessing rewrites characters that have no
' counterpart in the chosen target, ProcessTransIL2IL shifts each character and calls
' TargetPostProcessing, and then a per-script Target handler finishes the text. Targets such as
' Saurashtra, Sharada, Kaithi, Takri and Limbu are shifted into the Kannada block, so the
' pre-processing rewrites Kannada letters for them and their handler receives Kannada-block text.
' Characters from LoadNonTransliterableChars, and anything outside the nine ranges, are copied
' unchanged.
Namespace Lorbetra
Partial Public Class clsIL2IL

    ''' <summary>
    ''' Entry point, and the only public member shown. The same target name drives pre-processing,
    ''' the block offset and the final handler, so the name must match the exact strings compared
    ''' below, including case and spacing.
    ''' </summary>
    Public Function WelcomeIL2IL(ByVal strSource As String, ByVal strTargetScript As String, ByVal pb As ProgressBar)

        ' Pre-processing must run before the shift, because the shift only moves code points and
        ' cannot drop or expand characters that the target block lacks.
        strSource = SourcePreProcessing(strSource, strTargetScript)      'Source Pre-processing
        ' ProcessTransIL2IL is declared without a return type, so its StringBuilder result comes
        ' back as Object and ToString is resolved at run time.
        Dim strTargetIndicScript As String = ProcessTransIL2IL(strSource, strTargetScript, pb).ToString  'Calling Principal Function for IL-IL Transliteration

        ' Meetei Mayek text is shifted into the Bengali block (offset 2). It is passed through the
        ' Manipuri handling first, and then through the Meetei-specific handler, in that order.
        If strTargetScript = "Meetei Mayek" Then
            Dim sbTarget As New System.Text.StringBuilder
            sbTarget = sbTarget.Append(strTargetIndicScript)
            strTargetIndicScript = TargetAsBeManHandler(sbTarget, "Manipuri").ToString
            strTargetIndicScript = TargetMeeteiHandler(strTargetIndicScript)              'Target Post-processing
        End If

        ' Saurashtra text is shifted into the Kannada block. The Kannada handler runs on the
        ' builder before TargetSaurashtraHandler receives it.
        If strTargetScript = "Saurashtra" Then
            Dim sbTarget As New System.Text.StringBuilder
            sbTarget = sbTarget.Append(strTargetIndicScript)
            sbTarget = TargetKannadaHandler(sbTarget)
            strTargetIndicScript = TargetSaurashtraHandler(sbTarget)
        End If

        ' The target names compared in these If blocks are all different, so at most one branch
        ' runs. A target with no branch, such as Devanagari or Tamil, returns the shifted and
        ' post-processed text as it is.
        If strTargetScript = "Sharada" Then
            Dim sbTarget As New System.Text.StringBuilder
            sbTarget = sbTarget.Append(strTargetIndicScript)
            strTargetIndicScript = TargetSharadaHandler(sbTarget)
        End If

        If strTargetScript = "Kaithi" Then
            Dim sbTarget As New System.Text.StringBuilder
            sbTarget = sbTarget.Append(strTargetIndicScript)
            strTargetIndicScript = TargetKaithiHandler(sbTarget)
        End If

        If strTargetScript = "Takri" Then
            Dim sbTarget As New System.Text.StringBuilder
            sbTarget = sbTarget.Append(strTargetIndicScript)
            strTargetIndicScript = TargetTakriHandler(sbTarget)
        End If

        If strTargetScript = "Chakma" Then
            Dim sbTarget As New System.Text.StringBuilder
            sbTarget = sbTarget.Append(strTargetIndicScript)
            strTargetIndicScript = TargetChakmaHandler(sbTarget)
        End If

        If strTargetScript = "Brahmi" Then
            Dim sbTarget As New System.Text.StringBuilder
            sbTarget = sbTarget.Append(strTargetIndicScript)
            strTargetIndicScript = TargetBrahmiHandler(sbTarget)
        End If

        If strTargetScript = "Tulu" Then
            Dim sbTarget As New System.Text.StringBuilder
            sbTarget = sbTarget.Append(strTargetIndicScript)
            strTargetIndicScript = TargetTuluHandler(sbTarget)
        End If

        If strTargetScript = "Tirhuta" Then
            Dim sbTarget As New System.Text.StringBuilder
            sbTarget = sbTarget.Append(strTargetIndicScript)
            strTargetIndicScript = TargetTirhutaHandler(sbTarget)
        End If

        If strTargetScript = "Syloti Nagri" Then
            Dim sbTarget As New System.Text.StringBuilder
            sbTarget = sbTarget.Append(strTargetIndicScript)
            strTargetIndicScript = TargetSylotiNagri(sbTarget)
        End If

        If strTargetScript = "Kharoshthi" Then
            Dim sbTarget As New System.Text.StringBuilder
            sbTarget = sbTarget.Append(strTargetIndicScript)
            strTargetIndicScript = TargetKharoshthiHandler(sbTarget)
        End If

        If strTargetScript = "Lepcha" Then
            Dim sbTarget As New System.Text.StringBuilder
            sbTarget = sbTarget.Append(strTargetIndicScript)
            strTargetIndicScript = TargetLepchaHandler(sbTarget)
        End If

        If strTargetScript = "Limbu" Then
            Dim sbTarget As New System.Text.StringBuilder
            sbTarget = sbTarget.Append(strTargetIndicScript)
            strTargetIndicScript = TargetLimbuHandler(sbTarget)
        End If

        ' Trim removes leading and trailing whitespace that the stages may leave around the final
        ' text.
        Return strTargetIndicScript.Trim
    End Function

    ''' <summary>
    ''' A templatic function that will load non-transliteratable characters for each new Indic script, disregarded for transliteration. 
    ''' </summary>
    Private Function LoadNonTransliterableChars()
        ' Collects symbols from each script that the shift must not move. ProcessTransIL2IL tests
        ' each source character against this string with Contains. A character listed twice, or a
        ' space included in the list, has no extra effect, since a space lies outside every
        ' shifted range anyway.
        Dim sb As New Text.StringBuilder

        'Sanskrit- Devanagari
        sb.Append("।॥ॐ॰॒")

        'Odia
        sb.Append("୰୲୳୴୵୶୷")

        'Bengali : ৲ ৳ ৴ ৵ ৶ ৷ ৸ ৹ ৺
        sb.Append("৲৳৴৵৶৷৸৹৺")

        'Gujarati
        sb.Append("ૐ૱")

        'Gurmukhi
        sb.Append("ੲ ੳ  ੴ ੵ ")

        'Tamil
        sb.Append("௰ ௱ ௲ ௳ ௴ ௵ ௶ ௷ ௸ ௹ ௺")

        'Telugu
        sb.Append("౸౹౺౻౼౽౾౿")

        'Kannada
        sb.Append("ೱೲಀ಄")

        'Malayalam
        sb.Append("൘൰൱൲൳൴൵൶൷൸൹൙ ൚൛൜൝൞൏")

        'Saurashtra
        sb.Append("꣎ ꣏")

        sb.Append("")

        'Kaithi
        sb.Append("𑂻𑂼" & ChrW(&HD804) & ChrW(&HDCBD) & "𑂾𑂿𑃀𑃁")

        'Saurashtra
        sb.Append("꣎꣏")

        'Chakma
        sb.Append("𑅀𑅁𑅂𑅃")

        'Kannada
        sb.Append(ChrW(3200))

        'Brahmi
        sb.Append("𑁇𑁈𑁉𑁊𑁋𑁌𑁍𑁒𑁓𑁔𑁕𑁖𑁗𑁘𑁙𑁚𑁛𑁜𑁝𑁞𑁟𑁠𑁡𑁢𑁣𑁤𑁥")

        sb.Append("")

        'Syloti Nagri
        sb.Append("꠨꠩꠪꠫")

        'Kharoshthi
        sb.Append("𐨹𐨍𐨺𐨸𐩀𐩁𐩂𐩃𐩄𐩅𐩆𐩇𐩐𐩑𐩒𐩓𐩔𐩕𐩖𐩗𐩘")

        'Lepcha
        sb.Append("᰻᰼᰽᰾᰿")

        'Limbu
        sb.Append("᥀᥄᥅")

        ' Rebuilt on each call to ProcessTransIL2IL, so edits to the list take effect on the next
        ' conversion without further setup.
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Principal IL-IL Transliteration Block.
    ''' </summary>
    ''' <param name="strSource">source/input string.</param>
    ''' <param name="strTargetScript">target Script.</param>
    ''' <param name="pb">progress bar variable.</param>
    ''' <returns>a StringBuilder[Transliterated/target string]</returns>
    ''' <remarks>Parent Routine.</remarks>
    Private Function ProcessTransIL2IL(ByVal strSource As String, ByVal strTargetScript As String, ByVal pb As ProgressBar)

        ' The bar is reset for every call, so several conversions in a row each start from zero.
        pb.Visible = True                       'Making Visible the Progress Bar on the UI
        pb.Value = 0
        pb.Minimum = 0

        ' For an empty source this check keeps Maximum from being set to -1. The loop below then
        ' runs zero times and only post-processing is applied.
        If strSource.Length() > 0 Then
            pb.Maximum = strSource.Length() - 1 'Setting Up Maximum Range for the Progress Bar
        End If
        ' Each character advances the bar by one. With Maximum at Length - 1, the final
        ' PerformStep is held at Maximum and leaves the bar full.
        pb.Step = 1

        ' Loaded once per call rather than once per character, since the list does not depend on
        ' the input.
        Dim nonTransliterableChars As String = LoadNonTransliterableChars()
        Dim strTargetIndicScript As New Text.StringBuilder
        Dim currentChar As Char
        Dim charCode As Integer
        Dim codeDiff, codeDiffTarget As Short
        Dim inscriptCode As Char

        ' Indexing works per UTF-16 code unit. A supplementary-plane character arrives as two
        ' surrogate halves, and both lie outside every range below, so both are appended
        ' unchanged.
        For charIndex = 0 To strSource.Length - 1

            currentChar = strSource(charIndex)
            ' AscW gives the UTF-16 code unit value. The ranges below are decimal forms of the
            ' block bounds: 2304–2431 is U+0900–U+097F, and each later block starts 128 higher.
            charCode = AscW(currentChar)

            ' codeDiff is reset for every character, so a value from the previous character cannot
            ' leak into the shift of one that matches no range.
            codeDiff = 0
            ' Checked first, so a listed symbol stays in place even though it lies inside a
            ' shiftable range.
            If nonTransliterableChars.Contains(CStr(currentChar)) Then
                codeDiff = 0
            ElseIf 2304 <= charCode And charCode <= 2431 Then
                'Source: Devanagari 
                codeDiff = 1

            ElseIf 2432 <= charCode And charCode <= 2559 Then
                'Source: Bengali
                codeDiff = 2

            ElseIf 2560 <= charCode And charCode <= 2687 Then
                'Source: Gurmukhi 
                codeDiff = 3

            ElseIf 2688 <= charCode And charCode <= 2815 Then
                'Source: Gujarati
                codeDiff = 4
            ElseIf 2816 <= charCode And charCode <= 2943 Then
                'Source: Oriya
                codeDiff = 5
            ElseIf 2944 <= charCode And charCode <= 3071 Then
                'Source: Tamil
                codeDiff = 6
            ElseIf 3072 <= charCode And charCode <= 3199 Then
                'Source: Telugu
                codeDiff = 7
            ElseIf 3200 <= charCode And charCode <= 3327 Then
                'Source: Kannada
                codeDiff = 8
            ElseIf 3328 <= charCode And charCode <= 3455 Then
                'Source: Malayalam
                codeDiff = 9
            End If

            ' The target offset depends only on strTargetScript, so it has the same value on every
            ' iteration. It is numbered like codeDiff: 1 is Devanagari, 2 is Bengali and so on, up
            ' to 9 for Malayalam.
            codeDiffTarget = 0

            Select Case strTargetScript

                Case "Devanagari"
                    codeDiffTarget = 1

                ' Assamese and Manipuri share the Bengali block with Bengali. Their differences
                ' are handled by the pre-processing and by the post-processing handlers.
                Case "Assamese", "Bengali", "Manipuri"
                    codeDiffTarget = 2

                Case "Gujarati"
                    codeDiffTarget = 4

                Case "Gurmukhi"
                    codeDiffTarget = 3

                Case "Kannada"
                    codeDiffTarget = 8

                Case "Malayalam"
                    codeDiffTarget = 9

                Case "Odia"
                    codeDiffTarget = 5

                Case "Tamil"
                    codeDiffTarget = 6

                Case "Telugu"
                    codeDiffTarget = 7

                ' Meetei Mayek has no block in this layout, so it is shifted into the Bengali
                ' block and converted later by the Meetei handlers in WelcomeIL2IL.
                Case "Meetei Mayek"
                    codeDiffTarget = 2

                ' From here on, every target outside the nine blocks is shifted into the Kannada
                ' block (offset 8). SourcePreProcessing has already rewritten the Kannada letters
                ' each one lacks.
                Case "Saurashtra"
                    codeDiffTarget = 8

                Case "Sharada"
                    codeDiffTarget = 8

                Case "Kaithi"
                    codeDiffTarget = 8

                Case "Takri"
                    codeDiffTarget = 8

                Case "Chakma"
                    codeDiffTarget = 8

                Case "Brahmi"
                    codeDiffTarget = 8

                Case "Tulu"
                    codeDiffTarget = 8

                Case "Tirhuta"
                    codeDiffTarget = 8

                Case "Syloti Nagri"
                    codeDiffTarget = 8

                Case "Kharoshthi"
                    codeDiffTarget = 8

                Case "Lepcha"
                    codeDiffTarget = 8

                Case "Limbu"
                    codeDiffTarget = 8

            End Select

            ' Characters in the non-transliterable list, and any character outside the nine ranges
            ' (Latin letters, ASCII digits, spaces, punctuation), are copied as they are.
            If codeDiff = 0 Then
                strTargetIndicScript = strTargetIndicScript.Append(currentChar)
            Else
                ' The shift is the offset difference times the block width. For example,
                ' Devanagari 2325 (codeDiff 1) going to Kannada (codeDiffTarget 8) gives 2325 + 7
                ' * 128 = 3221, the same offset in the Kannada block. When source and target are
                ' the same block, the difference is 0 and the character is unchanged.
                inscriptCode = ChrW(charCode + (codeDiffTarget - codeDiff) * 128)
                strTargetIndicScript = strTargetIndicScript.Append(inscriptCode) 'append character by character
            End If

            ' The bar advances once per UTF-16 unit, whichever branch was taken.
            pb.PerformStep()                'Performing Step by Step progress bar
        Next


        ' Post-processing sees the whole shifted string at once. This lets it fix sequences across
        ' character boundaries before WelcomeIL2IL applies its script-specific handler.
        strTargetIndicScript = TargetPostProcessing(strTargetIndicScript, strTargetScript)
        ' The StringBuilder itself is returned. The caller converts it with ToString.
        Return strTargetIndicScript
    End Function

    ''' <summary>
    ''' To handle Irregularities, similarities and to maintain the internal target consistency.
    ''' </summary>
    ''' <param name="strSource"></param>
    ''' <param name="strTargetScript"></param>
    ''' <returns>String[Source String].</returns>
    ''' <remarks>Pre-processing code.</remarks>
    Private Function SourcePreProcessing(ByVal strSource As String, ByVal strTargetScript As String)

        ' Every Source handler is run unless the target is that same script. This rewrites
        ' characters of that script that the other blocks lack, before the shift carries them
        ' across.
        If strTargetScript <> "Gurmukhi" Then
            strSource = SourceGurmukhiHandler(strSource)
        End If

        ' These Odia and Bengali-block letters are rewritten to other letters of their own block,
        ' except when the target is Odia or one that uses the Bengali block for Assamese or
        ' Manipuri.
        If strTargetScript <> "Odia" And strTargetScript <> "Assamese" And strTargetScript <> "Manipuri" And strTargetScript <> "Meetei Mayek" Then
            strSource = strSource.Replace("ୱ", "ଵ")
            strSource = strSource.Replace("ৱ", "ব")
        End If


        'Kannada
        If strTargetScript <> "Kannada" Then
            ' U+0CB4 sits at the same offset as the corresponding letter in the other blocks. For
            ' example, shifting 3252 (0xCB4) from Kannada (8) to Tamil (6) gives 3252 - 256 = 2996
            ' (0xBB4).
            strSource = strSource.Replace("ೞ", ChrW(&HCB4))                'U+0CDE loosely adapted to U+0CB4
            strSource = strSource.Replace("ೕ", "")
            strSource = strSource.Replace("ೖ", "")
            strSource = strSource.Replace("ೳ", "ಂ")
            strSource = strSource.Replace("ೝ", ChrW(&HCB4))
            strSource = strSource.Replace("ೞ", ChrW(&HCB4))
        Else
            ' When the target is Kannada, this letter is mapped to a character that appears in the
            ' non-transliterable list, so the shift leaves it in place.
            strSource = strSource.Replace("ೞ", "ಀ")
        End If

        'Assamese
        If strTargetScript <> "Assamese" Then
            ' Replaced with U+09B1 (2481), a code point inside the Bengali range, so it is shifted
            ' like any other Bengali-block letter.
            strSource = strSource.Replace("ৰ", ChrW(&H9B1))
        End If

        'Malayalam
        If strTargetScript <> "Malayalam" Then
            ' Malayalam-only characters are rewritten unless the output stays in Malayalam.
            strSource = SourceMalayalamHandler(strSource)
        End If

        'Tamil
        If strTargetScript <> "Tamil" Then
            strSource = SourceTamilHandler(strSource)
        End If


        '------------------------------------------------------------------------------------------|
        '                              SCRIPT-SPECIFIC HANDLERS                                    | 


        'Meetei Mayek Handler
        If strTargetScript <> "Meetei Mayek" Then
            ' The target name is passed on, so the handler can vary its rewrites by target.
            strSource = SourceMeeteiHandler(strSource, strTargetScript)
        End If

        ' The inner test is always true whenever the outer one is, so these two Kannada letters
        ' are rewritten for a Saurashtra target.
        If strTargetScript = "Saurashtra" Then
            If strTargetScript <> "Kannada" Then
                strSource = strSource.Replace("ಱ", "ರ")
                strSource = strSource.Replace("ೞ", "ಳ")

            End If

        End If


        'Saurashtra Script Handling
        If strTargetScript <> "Saurashtra" Then
            ' Each script-specific pair below follows the same pattern. When the script is the
            ' target, Kannada letters it lacks are replaced. Otherwise, its own Source handler is
            ' called with the target name.
            strSource = SourceSaurashtraHandler(strSource, strTargetScript)
        End If


        'Sharada Script Handling
        If strTargetScript = "Sharada" Then
            ' Short e and o, and their vowel signs, become the long forms, so the Kannada-block
            ' text holds only the vowel forms Sharada is mapped from. Two further letters are
            ' reduced to la and ra.
            strSource = strSource.Replace("ಎ", "ಏ")
            strSource = strSource.Replace("ಒ", "ಓ")
            strSource = strSource.Replace("ೆ", "ೇ")
            strSource = strSource.Replace("ೊ", "ೋ")
            strSource = strSource.Replace("ೞ", "ಲ")
            strSource = strSource.Replace("ಱ", "ರ")
        End If
        ' These handlers run one after another on the same string, so each sees the output of
        ' every earlier Replace and handler. Moving a block changes which rewrites apply to which
        ' characters.
        If strTargetScript <> "Sharada" Then
            strSource = SourceSharadaHandler(strSource, strTargetScript)
        End If

        'Kaithi Script Handling
        If strTargetScript = "Kaithi" Then
            strSource = strSource.Replace("ಎ", "ಏ")
            strSource = strSource.Replace("ಒ", "ಓ")
            strSource = strSource.Replace("ೆ", "ೇ")
            strSource = strSource.Replace("ೊ", "ೋ")
            strSource = strSource.Replace("ಳ", "ಲ")
            strSource = strSource.Replace("ೞ", "ಲ")
            strSource = strSource.Replace("ಱ", "ರ")
        End If
        If strTargetScript <> "Kaithi" Then
            strSource = SourceKaithiHandler(strSource, strTargetScript)
        End If

        'Takri Script Handling
        If strTargetScript = "Takri" Then
            ' The vocalic vowels and their signs are expanded into consonant plus virama and u or
            ' uu sign sequences. The independent forms are replaced before the signs, although
            ' neither set produces characters the other matches.
            strSource = strSource.Replace("ಋ", "ರು")
            strSource = strSource.Replace("ೠ", "ರೂ")
            strSource = strSource.Replace("ಌ", "ಲ್ರು")
            strSource = strSource.Replace("ೡ", "ಲ್ರೂ")

            strSource = strSource.Replace("ೃ", "್ರು")
            strSource = strSource.Replace("ೄ", "್ರೂ")
            strSource = strSource.Replace("ೢ", "್ಲ್ರು")
            strSource = strSource.Replace("ೣ", "್ಲ್ರೂ")
            strSource = strSource.Replace("ಎ", "ಏ")
            strSource = strSource.Replace("ಒ", "ಓ")
            strSource = strSource.Replace("ೆ", "ೇ")
            strSource = strSource.Replace("ೊ", "ೋ")

            strSource = strSource.Replace("ಳ", "ಲ")
            strSource = strSource.Replace("ೞ", "ಲ")
        End If
        If strTargetScript <> "Takri" Then
            strSource = SourceTakriHandler(strSource, strTargetScript)
        End If

        'Chakma Script Handling
        If strTargetScript = "Chakma" Then
            ' Chakma has fewer independent vowels and sibilants, so several Kannada letters are
            ' folded into one neighbour, or expanded into vowel and semivowel sequences. The
            ' existing comments mark the direction of each fold.
            strSource = strSource.Replace("ಅ", "ಆ")
            strSource = strSource.Replace("ಈ", "ಇ")
            strSource = strSource.Replace("ಊ", "ಉ")            'Shift up 1
            strSource = strSource.Replace("ಋ", "ರು")
            strSource = strSource.Replace("ೠ", "ರೂ")
            strSource = strSource.Replace("ಌ", "ಲ್ರು")
            strSource = strSource.Replace("ೡ", "ಲ್ರೂ")
            strSource = strSource.Replace("ಎ", "ಏ")            'Shift up 1
            ' The expansions are plain strings in Kannada, so the later shift moves each of their
            ' characters into the target block separately.
            strSource = strSource.Replace("ಐ", "ಆಯ್")        'We have only one shifted-upwards form for this. Not two such forms. A little complex to handle. 
            strSource = strSource.Replace("ಒ", "ವೊ")           'Shift up 1
            strSource = strSource.Replace("ಓ", "ವೋ")          'We have only one shifted-upwards form for this. Not two such forms. A little complex to handle.                     
            strSource = strSource.Replace("ಔ", "ಅವೌ")          'We have only one shifted-upwards form for this. Not two such forms. A little complex to handle.
            strSource = strSource.Replace("ಱ", "ರ")
            strSource = strSource.Replace("ಶ", "ಸ")            'Sa-Shift up 1
            strSource = strSource.Replace("ಷ", "ಸ")             'Sa-Shift up 1

            strSource = strSource.Replace("ಳ", "ಲ")            'Shift out
            strSource = strSource.Replace("ೞ", "ಲ")           'Shift out


            '-----Possibly Extraneous------
            strSource = strSource.Replace("ೃ", "್ರು")
            strSource = strSource.Replace("ೄ", "್ರು")
            strSource = strSource.Replace("ೢ", "್ಲ್ರು")
            strSource = strSource.Replace("ೣ", "್ಲ್ರೂ")
            '-----Possibly Extraneous------

            strSource = strSource.Replace("ೆ", "ೇ")            'Shift Up 1

        End If
        ' Runs after the Chakma rewrites above. For a Chakma target it is skipped, and for every
        ' other target it runs after the Takri and earlier handlers.
        If strTargetScript <> "Chakma" Then
            strSource = SourceChakmaHandler(strSource, strTargetScript)
        End If

        'Brahmi Script Handling
        If strTargetScript = "Brahmi" Then
            ' Only vowel length is merged for Brahmi; all consonants pass to the shift unchanged.
            strSource = strSource.Replace("ಎ", "ಏ")
            strSource = strSource.Replace("ಒ", "ಓ")
            strSource = strSource.Replace("ೆ", "ೇ")
            strSource = strSource.Replace("ೊ", "ೋ")

        End If
        If strTargetScript <> "Brahmi" Then
            strSource = SourceBrahmiHandler(strSource, strTargetScript)
        End If


        'Tulu
        If strTargetScript = "Tulu" Then
            ' The two diphthongs are spelled out as a plus ya or va with a virama, and ra with the
            ' dot-like mark is reduced to plain ra.
            strSource = strSource.Replace("ಐ", "ಅಯ್")
            strSource = strSource.Replace("ಔ", "ಅವ್")
            strSource = strSource.Replace("ಱ", "ರ")
        End If

        If strTargetScript <> "Tulu" Then
            strSource = SourceTuluHandler(strSource, strTargetScript)
        End If

        'Tirhuta
        If strTargetScript = "Tirhuta" Then
            ' Same rewrites as for Tulu.
            strSource = strSource.Replace("ಐ", "ಅಯ್")
            strSource = strSource.Replace("ಔ", "ಅವ್")
            strSource = strSource.Replace("ಱ", "ರ")
        End If

        If strTargetScript <> "Tirhuta" Then
            strSource = SourceTirhutaHandler(strSource, strTargetScript)
        End If

        'Syloti Nagri Script Handling
        If strTargetScript = "Syloti Nagri" Then
            ' Syloti Nagri is given the largest reduction. Long vowels merge with short ones,
            ' nasals merge into na, sibilants into sa, and va into ba. Nukta and avagraha are
            ' deleted, and vocalic vowels are spelled out.
            strSource = strSource.Replace("ಆ", "ಅ")            'dropdown by 1
            strSource = strSource.Replace("ಈ", "ಇ")            'dropdown by 1
            strSource = strSource.Replace("ಊ", "ಉ")            'dropdown by 1
            strSource = strSource.Replace("ಋ", "ರು")
            strSource = strSource.Replace("ಌ", "ಲ್ರು")
            strSource = strSource.Replace("ಎ", "ಏ")
            strSource = strSource.Replace("ಐ", "ಅಇ")
            strSource = strSource.Replace("ಒ", "ಓ")
            strSource = strSource.Replace("ಔ", "ಅಬ್")
            strSource = strSource.Replace("ಙ", "ನ")
            strSource = strSource.Replace("ಞ", "ನ")            'dropdown by 1
            strSource = strSource.Replace("ಣ", "ನ")            'dropdown by 1
            strSource = strSource.Replace("ಯ", "ಅ")            'shift right 1
            strSource = strSource.Replace("ಳ", "ಲ")
            strSource = strSource.Replace("ವ", "ಬ")
            strSource = strSource.Replace("ಶ", "ಸ")            'shift right 1
            strSource = strSource.Replace("ಷ", "ಸ")             'shift right 1
            strSource = strSource.Replace("಼", "")
            strSource = strSource.Replace("ಽ", "")
            strSource = strSource.Replace("ೀ", "ಿ")
            strSource = strSource.Replace("ೂ", "ು")
            strSource = strSource.Replace("ೃ", "್ರು")
            strSource = strSource.Replace("ೄ", "್ರು")
            strSource = strSource.Replace("ೢ", "್ಲ್ರು")
            strSource = strSource.Replace("ೣ", "್ಲ್ರು")
            strSource = strSource.Replace("ೆ", "ೇ")           'shifted upwards (1 point /char)
            strSource = strSource.Replace("ೊ", "ೋ")
            strSource = strSource.Replace("ೞ", "ಲ")           'Shift out by 1
            strSource = strSource.Replace("ೠ", "ರು")
            strSource = strSource.Replace("ೡ", "ಲ್ರು")
            ' Kannada digits become ASCII digits of the same value. ASCII lies outside all nine
            ' ranges, so the shift copies them through unchanged.
            strSource = strSource.Replace("೦", "0")
            strSource = strSource.Replace("೧", "1")
            strSource = strSource.Replace("೨", "2")
            strSource = strSource.Replace("೩", "3")
            strSource = strSource.Replace("೪", "4")
            strSource = strSource.Replace("೫", "5")
            strSource = strSource.Replace("೬", "6")
            strSource = strSource.Replace("೭", "7")
            strSource = strSource.Replace("೮", "8")
            strSource = strSource.Replace("೯", "9")


        End If
        If strTargetScript <> "Syloti Nagri" Then
            strSource = SourceSylotiNagriHandler(strSource, strTargetScript)
        End If


        'Kharoshthi
        If strTargetScript = "Kharoshthi" Then
            ' Kharoshthi vowels are mostly written with a carrier: i and e forms become ya plus a
            ' sign, u and o forms become va plus a sign, and long a merges with a.
            strSource = strSource.Replace("ಆ", "ಅ")
            strSource = strSource.Replace("ಇ", "ಯಿ")            'Shift up 2
            strSource = strSource.Replace("ಈ", "ಯೀ")           'Shift up 2
            strSource = strSource.Replace("ಉ", "ವು")         'Shift up 2
            strSource = strSource.Replace("ಊ", "ವೂ")          'Shift up 2
            strSource = strSource.Replace("ಋ", "ರು")
            strSource = strSource.Replace("ಌ", "ಲೃ")
            strSource = strSource.Replace("ಎ", "ಯೆ")
            strSource = strSource.Replace("ಏ", "ಯೇ")            'Shift up 2
            strSource = strSource.Replace("ಐ", "ಅಯ್")           'We have only one shifted-upwards form for this. Not two such forms. A little complex to handle. 
            strSource = strSource.Replace("ಒ", "ವೊ")            'Shift up 2
            strSource = strSource.Replace("ಓ", "ವೋ")             'We have only one shifted-upwards form for this. Not two such forms. A little complex to handle.                     
            strSource = strSource.Replace("ಔ", "ಅವ್")            'We have only one shifted-upwards form for this. Not two such forms. A little complex to handle.
            strSource = strSource.Replace("ಙ", "ನ್ಯ")            'Shift Up 2
            strSource = strSource.Replace("ಝ", "ಜ")          'Shift Up 2
            strSource = strSource.Replace("ಱ", "ರ")          'No target in source (Discard)
            strSource = strSource.Replace("ಳ", "ಲ")            'Shift Up 4
            ' Diphthong vowel signs are split into a short sign followed by ya or va with a
            ' virama. The output contains a vowel sign that no later Kharoshthi rule rewrites.
            strSource = strSource.Replace("ೈ", "ೆಯ್")            'shift upwards. 
            strSource = strSource.Replace("ೌ", "ೊವ್")             'shift upwards.
            strSource = strSource.Replace("ೠ", "ರೂ")
            strSource = strSource.Replace("ೡ", "ಲೄ")
            ' Each Kannada digit becomes the ASCII digit one higher, with nine wrapping to 0. For
            ' example, Kannada zero becomes "1" and Kannada nine becomes "0". ASCII then passes
            ' the shift unchanged.
            strSource = strSource.Replace("೦", "1")
            strSource = strSource.Replace("೧", "2")
            strSource = strSource.Replace("೨", "3")
            strSource = strSource.Replace("೩", "4")
            strSource = strSource.Replace("೪", "5")
            strSource = strSource.Replace("೫", "6")
            strSource = strSource.Replace("೬", "7")
            strSource = strSource.Replace("೭", "8")
            strSource = strSource.Replace("೮", "9")
            strSource = strSource.Replace("೯", "0")

        End If
        If strTargetScript <> "Kharoshthi" Then
            strSource = SourceKharoshthiHandler(strSource, strTargetScript)
        End If

        'Limbu
        If strTargetScript = "Limbu" Then

            ' Short u merges into long u, vocalic vowels become ra or la with long u, retroflex
            ' stops become dentals, and candrabindu becomes anusvara.
            strSource = strSource.Replace("ಉ", "ಊ")           'Shift Up 1
            strSource = strSource.Replace("ಋ", "ರೂ")           'Shift Up 1
            strSource = strSource.Replace("ೠ", "ರೂ")
            strSource = strSource.Replace("ಌ", "ಲ್ರೂ")           'Shift Up 1
            strSource = strSource.Replace("ೡ", "ಲ್ರೂ")
            strSource = strSource.Replace("ಟ", "ತ")
            strSource = strSource.Replace("ಠ", "ಥ")
            strSource = strSource.Replace("ಡ", "ದ")
            strSource = strSource.Replace("ಢ", "ಧ")
            strSource = strSource.Replace("ಣ", "ನ")
            strSource = strSource.Replace("ಳ", "ಲ")
            strSource = strSource.Replace("ಱ", "ರ")
            strSource = strSource.Replace("ೞ", "ಲ")
            strSource = strSource.Replace("಼", "")
            strSource = strSource.Replace("ಁ", "ಂ")

            ' The short i sign becomes the long one, and the vocalic signs reduce to ra or la-ra
            ' clusters.
            strSource = strSource.Replace("ಿ", "ೀ")
            strSource = strSource.Replace("ೃ", "ರ")
            strSource = strSource.Replace("ೄ", "ರ")
            strSource = strSource.Replace("ೢ", "ಲ್ರ")
            strSource = strSource.Replace("ೣ", "ಲ್ರ")

        End If
        If strTargetScript <> "Limbu" Then
            strSource = SourceLimbuHandler(strSource, strTargetScript)
        End If

        'Lepcha
        If strTargetScript = "Lepcha" Then
            ' Lepcha keeps most Kannada letters. Only ra, two la variants and the virama are
            ' changed.
            strSource = strSource.Replace("ಱ", "ರ")
            strSource = strSource.Replace("ಳ", "ಲ")
            strSource = strSource.Replace("ೞ", "ಲ")
            ' Every virama in the source is deleted for a Lepcha target, so consonant clusters
            ' reach the shift as plain consonant sequences.
            strSource = strSource.Replace("್", "")
        End If

        If strTargetScript <> "Lepcha" Then
            strSource = SourceLepchaHandler(strSource, strTargetScript)
        End If

        ' The same rewrite is repeated after all the script handlers, so it also covers any such
        ' letters in their output.
        If strTargetScript <> "Odia" And strTargetScript <> "Assamese" And strTargetScript <> "Manipuri" And strTargetScript <> "Meetei Mayek" Then
            strSource = strSource.Replace("ୱ", "ଵ")
            strSource = strSource.Replace("ৱ", "ব")
        End If

        '------------------------------------------------------------------------------------------|
        Return strSource
    End Function

End Class
End Namespace
