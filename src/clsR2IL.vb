' Converts Roman-script text into one of many Indic scripts, chosen by a target-script name.
' WelcomeR2IL resets the caller's progress bar to span the source length, then hands the text to a
' transliteration function for that script. Scripts without their own function are built in two
' stages: the Roman text is first rendered in Bengali, Devanagari or Kannada, and that result is
' passed with the target name to clsIL2IL.WelcomeIL2IL. Module-level fields hold shared state,
' including a late-bound Scripting.Dictionary and a reference string of Roman characters.
Namespace Lorbetra
Partial Module clsR2IL
    Dim lang, words, langs, tex, cntr1, fname, flg As Object
    ''' <summary>
    ''' Created late-bound through COM when the module initialises, so CreateObject throws if the
    ''' Scripting runtime is not registered on the machine, and the module's first use then fails.
    ''' </summary>
    Dim dic As Object = CreateObject("Scripting.Dictionary", "")
    ''' <summary>
    ''' Holds the 26 upper-case and 26 lower-case ASCII letters, the ten digits and the apostrophe.
    ''' </summary>
    Dim strRomanset As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz1234567890'"

    ''' <summary>
    ''' Returns the converted text as Object. The progress bar must not be null because it is set up
    ''' before any dispatch. A target name that matches no Case returns Nothing, since the function
    ''' then ends without a Return.
    ''' </summary>
    Function WelcomeR2IL(ByVal strSource As String, ByVal strTargetScript As String, ByVal pb As ProgressBar) As Object

        pb.Value = 0
        pb.Minimum = 0
        ' Maximum equals the character count: a 40-character source gives a range of 0 to 40 with
        ' step 1, and an empty source gives a zero-width range.
        pb.Maximum = strSource.Length
        pb.Step = 1

        Select Case strTargetScript
            'toplevelstart -----------------------------------------
            Case "Assamese"
                Return BengaliTrans(strSource, pb)

            Case "Bengali"
                Return BengaliTrans(strSource, pb)

            Case "Devanagari"
                Return DevanagariTrans(strSource, pb)

            Case "Gujarati"
                Return GujaratiTrans(strSource, pb)

            Case "Gurmukhi"
                Return PunjabiTrans(strSource, pb)

            Case "Kannada"
                Return KannadaTrans(strSource, pb)

            Case "Malayalam"
                Return MalayalamTrans(strSource, pb)

            Case "Manipuri"
                Return BengaliTrans(strSource, pb)

            Case "Odia"
                Return OriyaTrans(strSource, pb)

            ' Roman input needs no conversion and is returned as given, which leaves the progress
            ' bar at zero.
            Case "Roman"
                Return strSource


            Case "Tamil"
                Return TamilTrans(strSource, pb)

            Case "Telugu"
                Return TeluguTrans(strSource, pb)

            ' From here on, each case runs in two stages. The intermediate transliteration
            ' finishes first, then its output and the original target name go to a new clsIL2IL,
            ' which uses the same progress bar. Meetei Mayek goes through Bengali, Sharada and
            ' Kaithi go through Devanagari, and every later case goes through Kannada.
            Case "Meetei Mayek"
                Dim ILConverter As New clsIL2IL()
                strSource = ILConverter.WelcomeIL2IL(BengaliTrans(strSource, pb), strTargetScript, pb)
                Return strSource
            Case "Saurashtra"
                Dim ILConverter As New clsIL2IL()
                strSource = ILConverter.WelcomeIL2IL(KannadaTrans(strSource, pb), strTargetScript, pb)
                Return strSource

            Case "Sharada"
                Dim ILConverter As New clsIL2IL()
                strSource = ILConverter.WelcomeIL2IL(DevanagariTrans(strSource, pb), strTargetScript, pb)
                Return strSource
            Case "Kaithi"
                Dim ILConverter As New clsIL2IL()
                strSource = ILConverter.WelcomeIL2IL(DevanagariTrans(strSource, pb), strTargetScript, pb)
                Return strSource
            Case "Takri"
                Dim ILConverter As New clsIL2IL()
                strSource = ILConverter.WelcomeIL2IL(KannadaTrans(strSource, pb), strTargetScript, pb)
                Return strSource


            Case "Chakma"
                Dim ILConverter As New clsIL2IL()
                strSource = ILConverter.WelcomeIL2IL(KannadaTrans(strSource, pb), strTargetScript, pb)
                Return strSource


            Case "Brahmi"
                Dim ILConverter As New clsIL2IL()
                strSource = ILConverter.WelcomeIL2IL(KannadaTrans(strSource, pb), strTargetScript, pb)
                Return strSource


            Case "Tulu"
                Dim ILConverter As New clsIL2IL()
                strSource = ILConverter.WelcomeIL2IL(KannadaTrans(strSource, pb), strTargetScript, pb)
                Return strSource


            Case "Tirhuta"
                Dim ILConverter As New clsIL2IL()
                strSource = ILConverter.WelcomeIL2IL(KannadaTrans(strSource, pb), strTargetScript, pb)
                Return strSource


            Case "Syloti Nagri"
                Dim ILConverter As New clsIL2IL()
                strSource = ILConverter.WelcomeIL2IL(KannadaTrans(strSource, pb), strTargetScript, pb)
                Return strSource

            Case "Kharoshthi"
                Dim ILConverter As New clsIL2IL()
                strSource = ILConverter.WelcomeIL2IL(KannadaTrans(strSource, pb), strTargetScript, pb)
                Return strSource
            Case "Lepcha"
                Dim ILConverter As New clsIL2IL()
                strSource = ILConverter.WelcomeIL2IL(KannadaTrans(strSource, pb), strTargetScript, pb)
                Return strSource
            Case "Limbu"
                Dim ILConverter As New clsIL2IL()
                strSource = ILConverter.WelcomeIL2IL(KannadaTrans(strSource, pb), strTargetScript, pb)
                Return strSource
            Case "Multani"
                Dim ILConverter As New clsIL2IL()
                strSource = ILConverter.WelcomeIL2IL(KannadaTrans(strSource, pb), strTargetScript, pb)
                Return strSource
                'toplevelend----------------------------------------------
            Case Else


        End Select

    End Function


End Module
End Namespace
