' Converts Indic text by character substitution. Three public source handlers each put a leading
' space before the text. SourceSharadaHandler and SourceSaurashtraHandler then turn each letter
' into a Kannada letter with one StringBuilder.Replace per letter. SourceMeeteiHandler walks the
' input unit by unit and writes Bengali letters. Each source handler passes its result to clsIL2R
' for romanization only when the target name is exactly "Roman". The private TargetPostProcessing
' sends a StringBuilder to a cleanup routine for the chosen target script, then deletes a fixed
' set of Devanagari characters. Every routine depends on order: each replacement sees the output
' of the ones before it.
Namespace Lorbetra
Partial Public Class clsIL2IL
    ''' <summary>
    ''' Result is the Kannada rewrite of strSource with one extra space in front, or its
    ''' romanization when strTargetScript is "Roman". Characters with no rule here, such as spaces,
    ''' Latin letters or Sharada punctuation, pass through unchanged.
    ''' </summary>
    Public Function SourceSharadaHandler(ByVal strSource As String, ByVal strTargetScript As String) As String
        Dim sbSource As New System.Text.StringBuilder()
        ' The added space stays in the returned string, so output is always one character longer
        ' than the rewrite of the input alone. An empty source returns " ".
        sbSource.Append(" " + strSource)

        ' The Sharada letters lie outside the Basic Multilingual Plane, so each one is a two-unit
        ' surrogate pair in a .NET string. Replace matches the whole pair, and its one-unit
        ' Kannada replacement makes the builder shorter. Replace edits the builder in place and
        ' returns the same instance, so the reassignment keeps the same object.
        sbSource = sbSource.Replace("𑆀", "ಁ") ' SIGN CANDRABINDU
        sbSource = sbSource.Replace("𑆁", "ಂ") 'SIGN ANUSVARA
        sbSource = sbSource.Replace("𑆂", "ಃ") '    SIGN VISARGA
        sbSource = sbSource.Replace("𑆃", "ಅ") '  LETTER A
        sbSource = sbSource.Replace("𑆄", "ಆ") '  LETTER AA
        sbSource = sbSource.Replace("𑆅", "ಇ") '  LETTER I
        sbSource = sbSource.Replace("𑆆", "ಈ") '  LETTER II
        sbSource = sbSource.Replace("𑆇", "ಉ") '  LETTER U
        sbSource = sbSource.Replace("𑆈", "ಊ") '  LETTER UU
        sbSource = sbSource.Replace("𑆉", "ಋ") '  LETTER VOCALIC R
        sbSource = sbSource.Replace("𑆊", "ೠ") '  LETTER VOCALIC RR
        sbSource = sbSource.Replace("𑆋", "ಌ") '  LETTER VOCALIC L
        sbSource = sbSource.Replace("𑆌", "ೡ") '  LETTER VOCALIC LL
        sbSource = sbSource.Replace("𑆍", "ಏ") '  LETTER E
        sbSource = sbSource.Replace("𑆎", "ಐ") '  LETTER AI
        sbSource = sbSource.Replace("𑆏", "ಓ") '  LETTER O
        sbSource = sbSource.Replace("𑆐", "ಔ") '  LETTER AU
        sbSource = sbSource.Replace("𑆑", "ಕ") '	 LETTER KA
        sbSource = sbSource.Replace("𑆒", "ಖ") '	  LETTER KHA
        sbSource = sbSource.Replace("𑆓", "ಗ") '  LETTER GA
        sbSource = sbSource.Replace("𑆔", "ಘ") '  LETTER GHA
        sbSource = sbSource.Replace("𑆕", "ಙ") '  LETTER NGA
        sbSource = sbSource.Replace("𑆖", "ಚ") '  LETTER CA
        sbSource = sbSource.Replace("𑆗", "ಛ") '  LETTER CHA
        sbSource = sbSource.Replace("𑆘", "ಜ") '  LETTER JA
        sbSource = sbSource.Replace("𑆙", "ಝ") '  LETTER JHA
        sbSource = sbSource.Replace("𑆚", "ಞ") '  LETTER NYA
        sbSource = sbSource.Replace("𑆛", "ಟ") '  LETTER TTA
        sbSource = sbSource.Replace("𑆜", "ಠ") '  LETTER TTHA
        sbSource = sbSource.Replace("𑆝", "ಡ") '  LETTER DDA
        sbSource = sbSource.Replace("𑆞", "ಢ") '  LETTER DDHA
        sbSource = sbSource.Replace("𑆟", "ಣ") '  LETTER NNA
        sbSource = sbSource.Replace("𑆠", "ತ") '  LETTER TA
        sbSource = sbSource.Replace("𑆡", "ಥ") '  LETTER THA
        sbSource = sbSource.Replace("𑆢", "ದ") '  LETTER DA
        sbSource = sbSource.Replace("𑆣", "ಧ") '  LETTER DHA
        sbSource = sbSource.Replace("𑆤", "ನ") '  LETTER NA
        sbSource = sbSource.Replace("𑆥", "ಪ") '  LETTER PA
        sbSource = sbSource.Replace("𑆦", "ಫ") '  LETTER PHA
        sbSource = sbSource.Replace("𑆧", "ಬ") '  LETTER BA
        sbSource = sbSource.Replace("𑆨", "ಭ") '  LETTER BHA
        sbSource = sbSource.Replace("𑆩", "ಮ") '  LETTER MA
        sbSource = sbSource.Replace("𑆪", "ಯ") '  LETTER YA
        sbSource = sbSource.Replace("𑆫", "ರ") '  LETTER RA
        sbSource = sbSource.Replace("𑆬", "ಲ") '  LETTER LA
        sbSource = sbSource.Replace("𑆭", "ಳ") '  LETTER LLA
        sbSource = sbSource.Replace("𑆮", "ವ") '   LETTER VA
        sbSource = sbSource.Replace("𑆯", "ಶ") '    LETTER SHA
        sbSource = sbSource.Replace("𑆰", "ಷ") '    LETTER SSA
        sbSource = sbSource.Replace("𑆱", "ಸ") '   LETTER SA
        sbSource = sbSource.Replace("𑆲", "ಹ") '   LETTER HA
        sbSource = sbSource.Replace("𑆳", "ಾ") '   VOWEL SIGN AA
        sbSource = sbSource.Replace("𑆴", "ಿ") '   VOWEL SIGN I
        sbSource = sbSource.Replace("𑆵", "ೀ") '    VOWEL SIGN II
        sbSource = sbSource.Replace("𑆶", "ು") '   VOWEL SIGN U
        sbSource = sbSource.Replace("𑆷", "ೂ") '   VOWEL SIGN UU
        sbSource = sbSource.Replace("𑆸", "ೃ") '    VOWEL SIGN VOCALIC R
        sbSource = sbSource.Replace("𑆹", "ೄ") '    VOWEL SIGN VOCALIC RR
        sbSource = sbSource.Replace("𑆺", "ೢ") '    VOWEL SIGN VOCALIC L
        sbSource = sbSource.Replace("𑆻", "ೣ") '    VOWEL SIGN VOCALIC LL
        sbSource = sbSource.Replace("𑆼", "ೇ") '   VOWEL SIGN E
        sbSource = sbSource.Replace("𑆽", "ೈ") '   VOWEL SIGN AI
        sbSource = sbSource.Replace("𑆾", "ೋ") '   VOWEL SIGN O
        sbSource = sbSource.Replace("𑆿", "ೌ") '  VOWEL SIGN AU
        ' The virama is mapped like any other sign. A consonant, virama and consonant sequence
        ' therefore becomes the same sequence in Kannada, and Kannada rendering forms the
        ' conjunct.
        sbSource = sbSource.Replace("𑇀", "್") '     SIGN VIRAMA
        sbSource = sbSource.Replace("𑇁", "ಽ") '  SIGN AVAGRAHA
        sbSource = sbSource.Replace("𑇐", "೦") '   DIGIT ZERO
        sbSource = sbSource.Replace("𑇑", "೧") '   DIGIT ONE
        sbSource = sbSource.Replace("𑇒", "೨") '   DIGIT TWO
        sbSource = sbSource.Replace("𑇓", "೩") '     DIGIT THREE
        sbSource = sbSource.Replace("𑇔", "೪") '   DIGIT FOUR
        sbSource = sbSource.Replace("𑇕", "೫") '    DIGIT FIVE
        sbSource = sbSource.Replace("𑇖", "೬") '   DIGIT SIX
        sbSource = sbSource.Replace("𑇗", "೭") '     DIGIT SEVEN
        sbSource = sbSource.Replace("𑇘", "೮") '     DIGIT EIGHT
        sbSource = sbSource.Replace("𑇙", "೯") '     DIGIT NINE


        strSource = sbSource.ToString
        ' The comparison is exact and case-sensitive. "roman" or any other value returns the
        ' Kannada text unchanged.
        If (strTargetScript = "Roman") Then
            Dim RomanConverter As New clsIL2R
            ' Romanization runs on the text with its leading space. A fresh clsIL2R is built on
            ' each call.
            strSource = RomanConverter.Kannada2Roman(strSource)
        End If
        Return strSource
    End Function
    ''' <summary>
    ''' Same contract as SourceSharadaHandler: leading space added, Kannada output, romanized only
    ''' for the exact target "Roman".
    ''' </summary>
    Public Function SourceSaurashtraHandler(ByVal strSource As String, ByVal strTargetScript As String) As String
        Dim sbSource As New System.Text.StringBuilder()
        sbSource.Append(" " + strSource)


        ' The Saurashtra letters are single UTF-16 units, so each replacement here swaps one unit
        ' for one, except the haaru sign below.
        sbSource = sbSource.Replace("ꢀ", "ಂ") 'SIGN ANUSVARA
        sbSource = sbSource.Replace("ꢁ", "ಃ") '    SIGN VISARGA
        sbSource = sbSource.Replace("ꢂ", "ಅ") '  LETTER A
        sbSource = sbSource.Replace("ꢃ", "ಆ") '  LETTER AA
        sbSource = sbSource.Replace("ꢄ", "ಇ") '  LETTER I
        sbSource = sbSource.Replace("ꢅ", "ಈ") '  LETTER II
        sbSource = sbSource.Replace("ꢆ", "ಉ") '  LETTER U
        sbSource = sbSource.Replace("ꢇ", "ಊ") '  LETTER UU
        sbSource = sbSource.Replace("ꢈ", "ಋ") '  LETTER VOCALIC R
        sbSource = sbSource.Replace("ꢉ", "ೠ") '  LETTER VOCALIC RR
        sbSource = sbSource.Replace("ꢊ", "ಌ") '  LETTER VOCALIC L
        sbSource = sbSource.Replace("ꢋ", "ೡ") '  LETTER VOCALIC LL
        ' The source has separate short and long E and O, and they map to Kannada's short ಎ/ಒ and
        ' long ಏ/ಓ. The Sharada table only produces the long forms.
        sbSource = sbSource.Replace("ꢌ", "ಎ") '  LETTER E
        sbSource = sbSource.Replace("ꢍ", "ಏ") '  LETTER EE
        sbSource = sbSource.Replace("ꢎ", "ಐ") '  LETTER AI
        sbSource = sbSource.Replace("ꢏ", "ಒ") '  LETTER O
        sbSource = sbSource.Replace("ꢐ", "ಓ") '  LETTER OO
        sbSource = sbSource.Replace("ꢑ", "ಔ") '  LETTER AU
        sbSource = sbSource.Replace("ꢒ", "ಕ") '	 LETTER KA
        sbSource = sbSource.Replace("ꢓ", "ಖ") '	  LETTER KHA
        sbSource = sbSource.Replace("ꢔ", "ಗ") '  LETTER GA
        sbSource = sbSource.Replace("ꢕ", "ಘ") '  LETTER GHA
        sbSource = sbSource.Replace("ꢖ", "ಙ") '  LETTER NGA
        sbSource = sbSource.Replace("ꢗ", "ಚ") '  LETTER CA
        sbSource = sbSource.Replace("ꢘ", "ಛ") '  LETTER CHA
        sbSource = sbSource.Replace("ꢙ", "ಜ") '  LETTER JA
        sbSource = sbSource.Replace("ꢚ", "ಝ") '  LETTER JHA
        sbSource = sbSource.Replace("ꢛ", "ಞ") '  LETTER NYA
        sbSource = sbSource.Replace("ꢜ", "ಟ") '  LETTER TTA
        sbSource = sbSource.Replace("ꢝ", "ಠ") '  LETTER TTHA
        sbSource = sbSource.Replace("ꢞ", "ಡ") '  LETTER DDA
        sbSource = sbSource.Replace("ꢟ", "ಢ") '  LETTER DDHA
        sbSource = sbSource.Replace("ꢠ", "ಣ") '  LETTER NNA
        sbSource = sbSource.Replace("ꢡ", "ತ") '  LETTER TA
        sbSource = sbSource.Replace("ꢢ", "ಥ") '  LETTER THA
        sbSource = sbSource.Replace("ꢣ", "ದ") '  LETTER DA
        sbSource = sbSource.Replace("ꢤ", "ಧ") '  LETTER DHA
        sbSource = sbSource.Replace("ꢥ", "ನ") '  LETTER NA
        sbSource = sbSource.Replace("ꢦ", "ಪ") '  LETTER PA
        sbSource = sbSource.Replace("ꢧ", "ಫ") '  LETTER PHA
        sbSource = sbSource.Replace("ꢨ", "ಬ") '  LETTER BA
        sbSource = sbSource.Replace("ꢩ", "ಭ") '  LETTER BHA
        sbSource = sbSource.Replace("ꢪ", "ಮ") '  LETTER MA
        sbSource = sbSource.Replace("ꢫ", "ಯ") '  LETTER YA
        sbSource = sbSource.Replace("ꢬ", "ರ") '  LETTER RA
        sbSource = sbSource.Replace("ꢭ", "ಲ") '  LETTER LA
        sbSource = sbSource.Replace("ꢮ", "ವ") '   LETTER VA
        sbSource = sbSource.Replace("ꢯ", "ಶ") '    LETTER SHA
        sbSource = sbSource.Replace("ꢰ", "ಷ") '    LETTER SSA
        sbSource = sbSource.Replace("ꢱ", "ಸ") '   LETTER SA
        sbSource = sbSource.Replace("ꢲ", "ಹ") '   LETTER HA
        sbSource = sbSource.Replace("ꢳ", "ಳ") '   LETTER LLA
        ' The haaru sign becomes two characters, ha followed by virama, so the output grows by one
        ' unit for each occurrence.
        sbSource = sbSource.Replace("ꢴ", "ಹ್") '   CONSONANT SIGN HAARU
        sbSource = sbSource.Replace("ꢵ", "ಾ") '   VOWEL SIGN AA
        sbSource = sbSource.Replace("ꢶ", "ಿ") '   VOWEL SIGN I
        sbSource = sbSource.Replace("ꢷ", "ೀ") '    VOWEL SIGN II
        sbSource = sbSource.Replace("ꢸ", "ು") '   VOWEL SIGN U
        sbSource = sbSource.Replace("ꢹ", "ೂ") '   VOWEL SIGN UU
        sbSource = sbSource.Replace("ꢺ", "ೃ") '    VOWEL SIGN VOCALIC R
        sbSource = sbSource.Replace("ꢻ", "ೄ") '    VOWEL SIGN VOCALIC RR
        sbSource = sbSource.Replace("ꢼ", "ೢ") '    VOWEL SIGN VOCALIC L
        sbSource = sbSource.Replace("ꢽ", "ೣ") '    VOWEL SIGN VOCALIC LL
        sbSource = sbSource.Replace("ꢾ", "ೆ") '   VOWEL SIGN E
        sbSource = sbSource.Replace("ꢿ", "ೇ") '   VOWEL SIGN EE
        sbSource = sbSource.Replace("ꣀ", "ೈ") '   VOWEL SIGN AI
        sbSource = sbSource.Replace("ꣁ", "ೊ") '   VOWEL SIGN O
        sbSource = sbSource.Replace("ꣂ", "ೋ") '   VOWEL SIGN OO
        sbSource = sbSource.Replace("ꣃ", "ೌ") '  VOWEL SIGN AU
        sbSource = sbSource.Replace("꣄", "್") '     SIGN VIRAMA
        sbSource = sbSource.Replace("꣐", "೦") '   DIGIT ZERO
        sbSource = sbSource.Replace("꣑", "೧") '   DIGIT ONE
        sbSource = sbSource.Replace("꣒", "೨") '   DIGIT TWO
        sbSource = sbSource.Replace("꣓", "೩") '     DIGIT THREE
        sbSource = sbSource.Replace("꣔", "೪") '   DIGIT FOUR
        sbSource = sbSource.Replace("꣕", "೫") '    DIGIT FIVE
        sbSource = sbSource.Replace("꣖", "೬") '   DIGIT SIX
        sbSource = sbSource.Replace("꣗", "೭") '     DIGIT SEVEN
        sbSource = sbSource.Replace("꣘", "೮") '     DIGIT EIGHT
        sbSource = sbSource.Replace("꣙", "೯") '     DIGIT NINE


        strSource = sbSource.ToString
        If (strTargetScript = "Roman") Then
            Dim RomanConverter As New clsIL2R
            strSource = RomanConverter.Kannada2Roman(strSource)
        End If
        Return strSource
    End Function

    ''' <summary>
    ''' No return type is declared, so the function returns Object holding the final string. Callers
    ''' rely on implicit conversion. The output is Bengali-script text with a leading space, or its
    ''' romanization through Manipuri2Roman.
    ''' </summary>
    Public Function SourceMeeteiHandler(ByVal strSource As String, ByVal strTargetScript As String)
        Dim strChar As String
        Dim intChar As Integer
        Dim prevChar As Integer
        Dim sbSource As New System.Text.StringBuilder()
        ' The builder starts with a space, so the output always has the leading space the other
        ' handlers add.
        sbSource.Append(" ")
        Try
            ' The loop runs over UTF-16 units, not characters. Case 17 raises intCount inside the
            ' For body, and that skips the unit it has already used.
            For intCount As Integer = 0 To strSource.Length - 1
                strChar = strSource.Chars(intCount).ToString
                intChar = AscW(strChar)
                ' Each unit is classified by its offset from code 43968. For example, unit 43968
                ' gives offset 0, which appends ক, and unit 43985 gives offset 17.
                Select Case (intChar - 43968)
                    Case 0
                        sbSource.Append("ক") 'KA
                    Case 1
                        sbSource.Append("স") 'SA
                    Case 2
                        sbSource.Append("ল") 'LA
                    Case 3
                        sbSource.Append("ম") 'MA
                    Case 4
                        sbSource.Append("প") 'PA
                    Case 5
                        sbSource.Append("ন") 'NA
                    Case 6
                        sbSource.Append("চ") 'CHA
                    Case 7
                        sbSource.Append("ত") 'TA
                    Case 8
                        sbSource.Append("খ") 'KHA
                    Case 9
                        sbSource.Append("ঙ") 'NGA
                    Case 10
                        sbSource.Append("থ") 'THA
                    Case 11
                        sbSource.Append("ৱ") 'VA
                    Case 12
                        sbSource.Append("য়") 'YEM
                    Case 13
                        sbSource.Append("হ") 'HA
                    Case 14
                        sbSource.Append("উ") 'U
                    Case 15
                        sbSource.Append("ই") 'I
                    Case 16
                        sbSource.Append("ফ") 'PHA
                    Case 17
                        ' Looks ahead one unit. The length test stops strSource(intCount + 1) from
                        ' reading past the end when offset 17 is the last unit.
                        If (intCount + 1 > strSource.Length - 1) Then
                            sbSource.Append("অ") 'A
                        ElseIf (AscW(strSource(intCount + 1)) = 44005) Then
                            sbSource.Append("আ") 'AA
                            ' Every combined branch advances by one. Any following unit not in
                            ' this list leaves অ on its own, and the next unit is handled normally
                            ' on the next pass.
                            intCount = intCount + 1
                        ElseIf (AscW(strSource(intCount + 1)) = 44006) Then
                            sbSource.Append("এ") 'E
                            intCount = intCount + 1
                        ElseIf (AscW(strSource(intCount + 1)) = 44009) Then
                            sbSource.Append("ঐ") 'AI
                            intCount = intCount + 1
                        ElseIf (AscW(strSource(intCount + 1)) = 44003) Then
                            sbSource.Append("ও") 'O
                            intCount = intCount + 1
                        ElseIf (AscW(strSource(intCount + 1)) = 44007) Then
                            sbSource.Append("ঔ") 'AU
                            intCount = intCount + 1
                        Else
                            sbSource.Append("অ") 'A
                        End If
                    Case 18
                        sbSource.Append("গ") 'GA
                    Case 19
                        sbSource.Append("ঝ") 'JHA
                    Case 20
                        sbSource.Append("র") 'RA
                    Case 21
                        sbSource.Append("ব") 'BA
                    Case 22
                        sbSource.Append("জ") 'JA
                    Case 23
                        sbSource.Append("দ") 'DA
                    Case 24
                        sbSource.Append("ঘ") 'GHA
                    Case 25
                        sbSource.Append("ধ") 'DHA
                    Case 26
                        sbSource.Append("ভ") 'BHA
                    Case 27
                        ' Offsets 27 to 34 write a consonant plus the Bengali virama, so each of
                        ' these becomes two output units.
                        sbSource.Append("ক্") 'Final KA
                    Case 28
                        sbSource.Append("ল্") 'Final LA
                    Case 29
                        sbSource.Append("ম্") 'Final MA
                    Case 30
                        sbSource.Append("প্") 'Final PA
                    Case 31
                        sbSource.Append("ন্") 'Final NA
                    Case 32
                        sbSource.Append("ত্") 'Final TA
                    Case 33
                        sbSource.Append("ঙ্") 'Final NGA
                    Case 34
                        sbSource.Append("য়্") 'YEM
                    Case 35
                        ' When this sign is the very first unit, intCount - 1 is -1 and the index
                        ' throws. The empty Catch below then ends the loop, and only the leading
                        ' space is returned.
                        prevChar = AscW(strSource(intCount - 1))
                        If (prevChar = 43985) Then
                            ' Shortening the builder by one removes the last character written,
                            ' which is taken to be the অ from offset 17. The independent vowel
                            ' then replaces it instead of a dependent sign following it.
                            sbSource.Length -= 1
                            sbSource.Append("ও")
                        Else
                            sbSource.Append("ো") 'SIGN O
                        End If
                    Case 36
                        sbSource.Append("ি") 'SIGN I
                    Case 37
                        sbSource.Append("া") 'SIGN A
                    Case 38
                        prevChar = AscW(strSource(intCount - 1))
                        If (prevChar = 43985) Then
                            sbSource.Length -= 1
                            sbSource.Append("এ")
                        Else
                            sbSource.Append("ে") 'SIGN E
                        End If
                    Case 39
                        prevChar = AscW(strSource(intCount - 1)) 'SIGN AU
                        If (prevChar = 43985) Then
                            sbSource.Length -= 1
                            sbSource.Append("ঔ")
                        Else
                            sbSource.Append("ৌ")
                        End If

                    Case 40
                        sbSource.Append("ু") 'SIGN U
                    Case 41
                        prevChar = AscW(strSource(intCount - 1)) 'SIGN AI
                        If (prevChar = 43985) Then
                            sbSource.Length -= 1
                            sbSource.Append("ঐ")
                        Else
                            sbSource.Append("ৈ")
                        End If
                    Case 42
                        sbSource.Append("ং") 'SIGN BINDU
                    Case 43
                        sbSource.Append("।") 'DANDA
                    ' Offsets 44 and 45 have empty branches, so those units are dropped from the
                    ' output. Offsets 46 and 47 have no Case and fall through to Case Else.
                    Case 44
                    Case 45
                    Case 48
                        sbSource.Append("০")
                    Case 49
                        sbSource.Append("১")
                    Case 50
                        sbSource.Append("২")
                    Case 51
                        sbSource.Append("৩")
                    Case 52
                        sbSource.Append("৪")
                    Case 53
                        sbSource.Append("৫")
                    Case 54
                        sbSource.Append("৬")
                    Case 55
                        sbSource.Append("৭")
                    Case 56
                        sbSource.Append("৮")
                    Case 57
                        sbSource.Append("৯")
                    ' Anything not matched is copied unchanged: units below 43968, offsets 46 and
                    ' 47, and units after the digits. Surrogate halves are copied one at a time,
                    ' so pairs stay intact.
                    Case Else
                        sbSource.Append(ChrW(intChar))
                End Select
            Next
        Catch ex As Exception
        End Try
        strSource = sbSource.ToString
        ' Romanization uses Manipuri2Roman, not the Kannada converter, because this output is
        ' Bengali-script text.
        If (strTargetScript = "Roman") Then
            Dim RomanConverter As New clsIL2R
            strSource = RomanConverter.Manipuri2Roman(strSource)
        End If
        Return strSource
    End Function

    ''' <summary>
    ''' StringBuilder is a reference type and Replace works in place, so the caller's builder is
    ''' changed even though it is passed ByVal. The builder is also returned as Object.
    ''' strTargetScript names the script; an unlisted name skips the script-specific step.
    ''' </summary>
    Private Function TargetPostProcessing(ByVal strTarget As System.Text.StringBuilder, ByVal strTargetScript As String)
        ' Names match exactly and are case-sensitive. Assamese, Bengali and Manipuri share one
        ' handler that branches on the name again.
        Select Case (strTargetScript)
            Case "Kannada"
                strTarget = TargetKannadaHandler(strTarget)
            Case "Assamese"
                strTarget = TargetAsBeManHandler(strTarget, strTargetScript)
            Case "Bengali"
                strTarget = TargetAsBeManHandler(strTarget, strTargetScript)
            Case "Manipuri"
                strTarget = TargetAsBeManHandler(strTarget, strTargetScript)
            Case "Tamil"
                strTarget = TargetTamilHandler(strTarget)
            Case "Gurmukhi"
                strTarget = TargetGurmukhiHandler(strTarget)
            Case "Gujarati"
                strTarget = TargetGujaratiHandler(strTarget)
            Case "Odia"
                strTarget = TargetOdiaHandler(strTarget)
            Case "Telugu"
                strTarget = TargetTeluguHandler(strTarget)
            Case "Malayalam"
                strTarget = TargetMalayalamHandler(strTarget)
        End Select
        ' The deletion runs for every target, including names with no handler above. Each listed
        ' Devanagari character is deleted wherever it appears.
        strTarget = strTarget.Replace("ॱ", "")
        strTarget = strTarget.Replace("ॲ", "")
        strTarget = strTarget.Replace("ॳ", "")
        strTarget = strTarget.Replace("ॴ", "")
        strTarget = strTarget.Replace("ॵ", "")
        strTarget = strTarget.Replace("ॶ", "")
        strTarget = strTarget.Replace("ॷ", "")
        strTarget = strTarget.Replace("ॹ", "")
        strTarget = strTarget.Replace("ॺ", "")
        strTarget = strTarget.Replace("ॻ", "")
        strTarget = strTarget.Replace("ॼ", "")
        strTarget = strTarget.Replace("ॽ", "")
        strTarget = strTarget.Replace("ॾ", "")
        strTarget = strTarget.Replace("ॿ", "")

        Return strTarget
    End Function

    ''' <summary>
    ''' Rewrites characters in the Kannada block that ordinary Kannada text does not use into usable
    ''' letters. Several become a base letter followed by the nukta ಼.
    ''' </summary>
    Private Function TargetKannadaHandler(ByVal strTarget As System.Text.StringBuilder)
        strTarget = strTarget.Replace(ChrW(&HCA9), "ನ") '0CA9
        ' Order matters here. Existing ೞ is first turned into ಫ಼, and only then do lines below
        ' create new ೞ from U+0CB4 and ಀ. If these were swapped, the newly made ೞ would also
        ' become ಫ಼.
        strTarget = strTarget.Replace("ೞ", "ಫ಼") '0CDE KANNADA LETTER FA
        strTarget = strTarget.Replace(ChrW(&HCB4), "ೞ") '0CB4 LLLA
        strTarget = strTarget.Replace(ChrW(&HC8D), "ಎ") '0C8D
        strTarget = strTarget.Replace(ChrW(&HC91), "ಒ") '0C91
        strTarget = strTarget.Replace(ChrW(&HCC5), "ೆ") '0CC5
        strTarget = strTarget.Replace(ChrW(&HCC9), "ೊ") '0CC9
        ' U+0CD8 to U+0CDB and U+0CDF each become the listed consonant plus nukta, two units in
        ' place of one.
        strTarget = strTarget.Replace(ChrW(&HCD8), "ಕ಼")
        strTarget = strTarget.Replace(ChrW(&HCD9), "ಖ಼")
        strTarget = strTarget.Replace(ChrW(&HCDA), "ಗ಼")
        strTarget = strTarget.Replace(ChrW(&HCDB), "ಜ಼")
        strTarget = strTarget.Replace("೜", "ಡ಼")
        strTarget = strTarget.Replace("ೝ", "ಢ಼")
        strTarget = strTarget.Replace("ಀ", "ೞ")
        strTarget = strTarget.Replace(ChrW(&HCDF), "ಯ಼")
        Return strTarget
    End Function
    ''' <summary>
    ''' Shared by Assamese, Bengali and Manipuri. Common folds are applied first; then only the
    ''' letters that differ between the three targets (va and ra) are chosen by strTargetScript.
    ''' </summary>
    Private Function TargetAsBeManHandler(ByVal strTarget As System.Text.StringBuilder, ByVal strTargetScript As String)
        strTarget = strTarget.Replace(ChrW(&H98D), "এ")
        strTarget = strTarget.Replace(ChrW(&H98E), "এ")
        strTarget = strTarget.Replace(ChrW(&H991), "অ")
        strTarget = strTarget.Replace(ChrW(&H992), "ও")
        strTarget = strTarget.Replace(ChrW(&H9A9), "ন")
        strTarget = strTarget.Replace(ChrW(&H9B3), "ল")
        strTarget = strTarget.Replace(ChrW(&H9B4), "ল")

        ' U+09B5 becomes ব for Bengali and ৱ for Assamese or Manipuri. This handler is only called
        ' with those three names.
        If (strTargetScript = "Bengali") Then
            strTarget = strTarget.Replace(ChrW(&H9B5), "ব")
        ElseIf (strTargetScript = "Assamese" Or strTargetScript = "Manipuri") Then
            strTarget = strTarget.Replace(ChrW(&H9B5), "ৱ")
        End If
        ' Normalizes ra in both directions: Assamese gets ৰ everywhere and Bengali or Manipuri get
        ' র everywhere, whatever the source produced.
        If (strTargetScript = "Assamese") Then
            strTarget = strTarget.Replace("র", "ৰ")
        End If
        If (strTargetScript = "Bengali" Or strTargetScript = "Manipuri") Then
            strTarget = strTarget.Replace("ৰ", "র")
        End If

        ' These run after the ra swap, so U+09B1 goes straight to the target's ra and needs no
        ' second pass.
        If (strTargetScript = "Bengali" Or strTargetScript = "Manipuri") Then
            strTarget = strTarget.Replace(ChrW(&H9B1), "র")
        End If
        If (strTargetScript = "Assamese") Then
            strTarget = strTarget.Replace(ChrW(&H9B1), "ৰ")
        End If

        ' Unused vowel-sign positions fold to the nearest Bengali sign, so ে or ো is written in
        ' their place.
        strTarget = strTarget.Replace(ChrW(&H9C5), "ে")
        strTarget = strTarget.Replace(ChrW(&H9C6), "ে")
        strTarget = strTarget.Replace(ChrW(&H9C9), "ো")
        strTarget = strTarget.Replace(ChrW(&H9CA), "ো")
        strTarget = strTarget.Replace(ChrW(&H9D8), "ক")
        strTarget = strTarget.Replace(ChrW(&H9D9), "খ")
        strTarget = strTarget.Replace(ChrW(&H9DA), "গ")
        strTarget = strTarget.Replace(ChrW(&H9DB), "জ")
        strTarget = strTarget.Replace(ChrW(&H9DE), "ফ")
        Return strTarget
    End Function
    ''' <summary>
    ''' Folds characters that ordinary Malayalam text does not use into plain letters, then builds
    ''' atomic chillu letters.
    ''' </summary>
    Private Function TargetMalayalamHandler(ByVal strtarget As System.Text.StringBuilder)
        ' Candrabindu becomes anusvara.
        strtarget = strtarget.Replace("ഁ", "ം")
        strtarget = strtarget.Replace(ChrW(&HD0D), "എ")
        strtarget = strtarget.Replace(ChrW(&HD11), "ഒ")
        strtarget = strtarget.Replace("ഩ", "ന")
        ' The nukta is deleted, so a consonant with nukta leaves just the base consonant.
        strtarget = strtarget.Replace("഼", "")
        strtarget = strtarget.Replace(ChrW(&HD45), "െ")
        strtarget = strtarget.Replace(ChrW(&HD49), "ൊ")
        strtarget = strtarget.Replace("൘", "ക")
        strtarget = strtarget.Replace("൙", "ഖ")
        strtarget = strtarget.Replace("൚", "ഗ")
        strtarget = strtarget.Replace("൛", "ജ")
        strtarget = strtarget.Replace("൜", "ഡ")
        strtarget = strtarget.Replace("൝", "ഢ")
        strtarget = strtarget.Replace("൞", "ഫ")
        strtarget = strtarget.Replace("ൟ", "യ")
        strtarget = strtarget.Replace("ൌ", "ൗ")
        ' A consonant, virama and zero-width joiner (U+200D) collapse into the one atomic chillu,
        ' for example ണ + ് + ZWJ becomes ൺ. The sequence without a joiner is left alone. These
        ' rules run last, so they see letters already folded by the lines above.
        strtarget = strtarget.Replace("ണ്" & ChrW(&H200D), "ൺ")
        strtarget = strtarget.Replace("ന്" & ChrW(&H200D), "ൻ")
        strtarget = strtarget.Replace("ര്" & ChrW(&H200D), "ർ")
        strtarget = strtarget.Replace("ല്" & ChrW(&H200D), "ൽ")
        strtarget = strtarget.Replace("ള്" & ChrW(&H200D), "ൾ")
        strtarget = strtarget.Replace("ക്" & ChrW(&H200D), "ൿ")
        strtarget = strtarget.Replace("മ്" & ChrW(&H200D), "ൔ")
        strtarget = strtarget.Replace("യ്" & ChrW(&H200D), "ൕ")
        strtarget = strtarget.Replace("ഴ്" & ChrW(&H200D), "ൖ")
        Return strtarget
    End Function
    ''' <summary>
    ''' Folds characters Tamil does not write into existing Tamil letters and rewrites anusvara
    ''' before a stop as a nasal with virama.
    ''' </summary>
    Private Function TargetTamilHandler(ByVal strTarget As System.Text.StringBuilder)
        ' Each group maps to the one Tamil letter of its row. For example U+0B96, U+0B97 and
        ' U+0B98 all become க, so aspiration and voicing are lost.
        strTarget = strTarget.Replace(ChrW(&HB96), "க")
        strTarget = strTarget.Replace(ChrW(&HB97), "க")
        strTarget = strTarget.Replace(ChrW(&HB98), "க")
        strTarget = strTarget.Replace(ChrW(&HB9B), "ச")
        strTarget = strTarget.Replace(ChrW(&HB9D), "ஜ")
        strTarget = strTarget.Replace(ChrW(&HBA0), "ட")
        strTarget = strTarget.Replace(ChrW(&HBA1), "ட")
        strTarget = strTarget.Replace(ChrW(&HBA2), "ட")
        strTarget = strTarget.Replace(ChrW(&HBA5), "த")
        strTarget = strTarget.Replace(ChrW(&HBA6), "த")
        strTarget = strTarget.Replace(ChrW(&HBA7), "த")
        strTarget = strTarget.Replace(ChrW(&HBAB), "ப")
        strTarget = strTarget.Replace(ChrW(&HBAC), "ப")
        strTarget = strTarget.Replace(ChrW(&HBAD), "ப")
        strTarget = strTarget.Replace("ஶ", "ச")
        ' The vocalic letter and its signs are spelled with ra plus a vowel sign: ரி, ரு and ரூ.
        strTarget = strTarget.Replace(ChrW(&HB8B), "ரி")
        strTarget = strTarget.Replace(ChrW(&HBC3), "ரு")
        strTarget = strTarget.Replace(ChrW(&HBC4), "ரூ")
        ' These run after the folding above, so a source anusvara before kha has already become ஂக
        ' and now becomes ங்க. The nasal chosen matches the following consonant: ங், ஞ், ண், ந் or
        ' ம்.
        strTarget = strTarget.Replace("ஂக", "ங்க")
        strTarget = strTarget.Replace("ஂச", "ஞ்ச")
        strTarget = strTarget.Replace("ஂஜ", "ஞ்ஜ")
        strTarget = strTarget.Replace("ஂட", "ண்ட")
        strTarget = strTarget.Replace("ஂத", "ந்த")
        strTarget = strTarget.Replace("ஂப", "ம்ப")
        strTarget = strTarget.Replace(ChrW(&HBD8), "க")
        strTarget = strTarget.Replace(ChrW(&HBD9), "க")
        strTarget = strTarget.Replace(ChrW(&HBDA), "க")
        strTarget = strTarget.Replace(ChrW(&HBDB), "ஜ")
        strTarget = strTarget.Replace(ChrW(&HBDC), "ட")
        strTarget = strTarget.Replace(ChrW(&HBDD), "ட")
        strTarget = strTarget.Replace(ChrW(&HBDE), "ப")
        strTarget = strTarget.Replace(ChrW(&HBDF), "ய")
        strTarget = strTarget.Replace(ChrW(&HBE0), "ரூ")
        strTarget = strTarget.Replace(ChrW(&HBE1), "ல்ரூ")
        ' These three code points are deleted from the output entirely.
        strTarget = strTarget.Replace(ChrW(&HBBC), "")
        strTarget = strTarget.Replace(ChrW(&HB81), "")
        strTarget = strTarget.Replace(ChrW(&HBBD), "")
        Return strTarget
    End Function
    ''' <summary>
    ''' Remaps Gurmukhi block positions that Gurmukhi text does not use, then shortens doubled
    ''' consonants.
    ''' </summary>
    Private Function TargetGurmukhiHandler(ByVal strTarget As System.Text.StringBuilder)
        ' Positions with no Gurmukhi letter are spelled out, for example U+0A0B as ਰਿ and U+0A43
        ' as subjoined ra ੍ਰ, so some single units become two or three.
        strTarget = strTarget.Replace(ChrW(&HA0B), "ਰਿ")
        strTarget = strTarget.Replace(ChrW(&HA0C), "ਲ੍ਰ")
        strTarget = strTarget.Replace(ChrW(&HA0D), "ਐ")
        strTarget = strTarget.Replace(ChrW(&HA0E), "ਏ")
        strTarget = strTarget.Replace(ChrW(&HA11), "ਔ")
        strTarget = strTarget.Replace(ChrW(&HA29), "ਨ਼")
        strTarget = strTarget.Replace(ChrW(&HA31), "ਰ਼")
        strTarget = strTarget.Replace(ChrW(&HA34), "ਲ਼")
        strTarget = strTarget.Replace(ChrW(&HA37), "ਸ਼")
        ' The avagraha position becomes the Devanagari ऽ. That character is not in
        ' TargetPostProcessing's deletion list, so it survives.
        strTarget = strTarget.Replace(ChrW(&HA3D), "ऽ")
        strTarget = strTarget.Replace(ChrW(&HA43), "੍ਰ")
        strTarget = strTarget.Replace(ChrW(&HA44), "੍ਰ")
        strTarget = strTarget.Replace(ChrW(&HA45), "ੈ")
        strTarget = strTarget.Replace(ChrW(&HA46), "ੇ")
        strTarget = strTarget.Replace(ChrW(&HA49), "ੌ")
        strTarget = strTarget.Replace(ChrW(&HA4A), "ੋ")
        strTarget = strTarget.Replace(ChrW(&HA58), "ਕ਼")
        strTarget = strTarget.Replace(ChrW(&HA5D), "ਢ਼")
        strTarget = strTarget.Replace(ChrW(&HA5F), "ਯ਼")
        strTarget = strTarget.Replace(ChrW(&HA60), "ਰੀ")
        strTarget = strTarget.Replace(ChrW(&HA61), "ਲ੍ਰ")
        strTarget = strTarget.Replace("ਁ", "ੰ")
        strTarget = strTarget.Replace("ਁ", "ੰ")
        ' A consonant, virama and the same consonant becomes the addak ੱ followed by one
        ' consonant. For example ਕ੍ਕ becomes ੱਕ, so three units become two. Runs of three
        ' identical consonants are only partly collapsed, since each Replace scans left to right
        ' once.
        strTarget = strTarget.Replace("ਕ੍ਕ", "ੱਕ")
        strTarget = strTarget.Replace("ਖ੍ਖ", "ੱਖ")
        strTarget = strTarget.Replace("ਗ੍ਗ", "ੱਗ")
        strTarget = strTarget.Replace("ਘ੍ਘ", "ੱਘ")
        strTarget = strTarget.Replace("ਙ੍ਙ", "ੱਙ")
        strTarget = strTarget.Replace("ਚ੍ਚ", "ੱਚ")
        strTarget = strTarget.Replace("ਛ੍ਛ", "ੱਛ")
        strTarget = strTarget.Replace("ਜ੍ਜ", "ੱਜ")
        strTarget = strTarget.Replace("ਝ੍ਝ", "ੱਝ")
        strTarget = strTarget.Replace("ਞ੍ਞ", "ੱਞ")
        strTarget = strTarget.Replace("ਟ੍ਟ", "ੱਟ")
        strTarget = strTarget.Replace("ਠ੍ਠ", "ੱਠ")
        strTarget = strTarget.Replace("ਡ੍ਡ", "ੱਡ")
        strTarget = strTarget.Replace("ਢ੍ਢ", "ੱਢ")
        strTarget = strTarget.Replace("ਣ੍ਣ", "ੱਣ")
        strTarget = strTarget.Replace("ਤ੍ਤ", "ੱਤ")
        strTarget = strTarget.Replace("ਥ੍ਥ", "ੱਥ")
        strTarget = strTarget.Replace("ਦ੍ਦ", "ੱਦ")
        strTarget = strTarget.Replace("ਧ੍ਧ", "ੱਧ")
        strTarget = strTarget.Replace("ਨ੍ਨ", "ੱਨ")
        strTarget = strTarget.Replace("ਪ੍ਪ", "ੱਪ")
        strTarget = strTarget.Replace("ਫ੍ਫ", "ੱਫ")
        strTarget = strTarget.Replace("ਬ੍ਬ", "ੱਬ")
        strTarget = strTarget.Replace("ਭ੍ਭ", "ੱਭ")
        strTarget = strTarget.Replace("ਮ੍ਮ", "ੱਮ")
        strTarget = strTarget.Replace("ਯ੍ਯ", "ੱਯ")
        strTarget = strTarget.Replace("ਰ੍ਰ", "ੱਰ")
        strTarget = strTarget.Replace("ਲ੍ਲ", "ੱਲ")
        strTarget = strTarget.Replace("ਲ਼੍ਲ਼", "ੱਲ਼")
        strTarget = strTarget.Replace("ਵ੍ਵ", "ੱਵ")
        strTarget = strTarget.Replace("ਸ਼੍ਸ਼", "ੱਸ਼")
        strTarget = strTarget.Replace("ਸ੍ਸ", "ੱਸ")
        strTarget = strTarget.Replace("ਹ੍ਹ", "ੱਹ")
        strTarget = strTarget.Replace("ਖ਼੍ਖ਼", "ੱਖ਼")
        strTarget = strTarget.Replace("ਗ਼੍ਗ਼", "ੱਗ਼")
        strTarget = strTarget.Replace("ਜ਼੍ਜ਼", "ੱਜ਼")
        strTarget = strTarget.Replace("ੜ੍ੜ", "ੱੜ")
        strTarget = strTarget.Replace("ਫ਼੍ਫ਼", "ੱਫ਼")

        Return strTarget
    End Function

End Class
End Namespace
