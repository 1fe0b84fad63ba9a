' Converts text between Indian scripts and Roman, either live between two text boxes or as a
' background batch over .txt files. Editing the source, changing the target script or toggling the
' Roman option all run Transliterate, which can first convert Roman input to an Indian script,
' then converts between Indian scripts, and for a Roman target replaces that result with a chain
' of script-to-Roman converters. For a batch, cmdBrowse collects the file list and copies the
' target script into fields, then starts bgw, whose worker runs ReadInput to convert each file and
' write it to a subfolder, posting progress through SetLabelText_ThreadSafe. Font lists are filled
' on load, a script choice picks a default target font and size, and the font handlers apply them
' to the boxes.
Imports System.IO
Imports System.ComponentModel


Namespace Lorbetra
Public Class frmTransliterationIL2ILText
    ''' <summary>
    ''' Set when the worker starts and read by ReadInput to show elapsed time after each file.
    ''' </summary>
    Dim batchStart As DateTime
    ''' <summary>
    ''' Holds the last chosen folder, or the full path of the last chosen file, and seeds the folder
    ''' dialog's starting path.
    ''' </summary>
    Dim systemFolderPath As String
    ''' <summary>
    ''' Files for the current batch, filled by cmdBrowse and read on the worker thread by ReadInput.
    ''' </summary>
    Dim txtfilelist() As String
    ''' <summary>
    ''' Copy of the target script taken when a batch starts, so the worker never reads the combo box
    ''' and later changes to it do not affect a running batch.
    ''' </summary>
    Dim targetscript As String
    Dim title As String = "ಮಿಲಿ|മിലി|मिलि|মিলি|మిలి|મિલિ|ਮਿਲਿ|ମିଲି|மிலி|lorbetra"
    ''' <summary>
    ''' Tooltip titles, split on "|" and cycled by TTPtitleChange.
    ''' </summary>
    Dim ttpTitles() As String = title.Split("|"c)
    ''' <summary>
    ''' Index of the next title to show; TTPtitleChange wraps it back to 0 at the end of ttpTitles.
    ''' </summary>
    Dim titleIndex As Int16 = 0


    Private Sub frmTransliterationIL2ILText_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Both boxes stay disabled until a target script is chosen, when
        ' cboTargetScript_SelectedIndexChanged enables them.
        txtSource.Enabled = False
        txtTarget.Enabled = False
        cboTargetScript.Focus()
        pbTransliterate.Visible = False

        Dim FontsAvailable As New ArrayList
        Dim loopIndex As Integer
        Dim fntName As String
        FontsAvailable.AddRange(FontFamily.Families)

        For loopIndex = 0 To FontsAvailable.Count - 1
            fntName = FontsAvailable(loopIndex).ToString
            ' FontFamily.ToString gives a form such as "[FontFamily: Name=Arial]" (length 24, "="
            ' at 17), so the start is 18 and the length is 24-2-17 = 5, giving "Arial" without the
            ' closing bracket.
            fntName = fntName.Substring(fntName.IndexOf("=") + 1, fntName.Length - 2 - fntName.IndexOf("="))
            cboFontSource.Items.Add(fntName)
            cboFontTarget.Items.Add(fntName)
        Next

        Me.cboFontSource.SelectedIndex = cboFontSource.Items.IndexOf("Times New Roman")
        ' Both lists were filled with the same names in the same order, so the index found in the
        ' source list also fits the target list; a missing name gives -1, which leaves nothing
        ' selected.
        Me.cboFontTarget.SelectedIndex = cboFontSource.Items.IndexOf("Times New Roman")
        ' Applied explicitly so each box gets its font and size even if the selection handlers did
        ' not run.
        FontPropertyChange(cboFontSource.Text, CInt(fontSizeSource.Value), txtSource)
        FontPropertyChange(cboFontTarget.Text, CInt(nudFontSizeTarget.Value), txtTarget)


    End Sub

    Private Sub txtSource_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSource.TextChanged
        Transliterate()
    End Sub

    Private Sub cboTargetScript_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboTargetScript.SelectedIndexChanged

        ' Only Kharoshthi is shown right to left; every other script takes the form's direction.
        If cboTargetScript.Text = "Kharoshthi" Then
            txtTarget.RightToLeft = Windows.Forms.RightToLeft.Yes
        Else : txtTarget.RightToLeft = Windows.Forms.RightToLeft.Inherit
        End If

        ' Changing the target font or size raises the target font handlers, which reapply the
        ' font; a script not listed in AutoFontSelector keeps the current font and size.
        Call AutoFontSelector(cboTargetScript.Text)
        txtSource.Enabled = True
        txtTarget.Enabled = True
        Call Transliterate()
    End Sub

    ''' <summary>
    ''' Maps a target script name to a default font and size for the target box, taking effect
    ''' through the handlers raised by these assignments.
    ''' </summary>
    Private Sub AutoFontSelector(ByVal strTargetScript As String)

        Select Case strTargetScript
            Case "Assamese"
                cboFontTarget.Text = "Vrinda"
                nudFontSizeTarget.Value = 24
            Case "Bengali"
                cboFontTarget.Text = "Vrinda"
                nudFontSizeTarget.Value = 24
            Case "Devanagari"
                cboFontTarget.Text = "Mangal"
                nudFontSizeTarget.Value = 24
            Case "Roman"
                cboFontTarget.Text = "Times New Roman"
                nudFontSizeTarget.Value = 24
            Case "Gujarati"
                cboFontTarget.Text = "Shruti"
                nudFontSizeTarget.Value = 24
            Case "Kannada"
                cboFontTarget.Text = "Tunga"
                nudFontSizeTarget.Value = 24
            Case "Persio-Arabic"
                cboFontTarget.Text = "Alvi Nastaleeq"
                nudFontSizeTarget.Value = 24
            Case "Malayalam"
                cboFontTarget.Text = "Kartika"
                nudFontSizeTarget.Value = 24
            Case "Manipuri"
                cboFontTarget.Text = "Vrinda"
                nudFontSizeTarget.Value = 24
            Case "Odia"
                cboFontTarget.Text = "Arial Unicode MS"
                nudFontSizeTarget.Value = 24
            Case "Gurmukhi"
                cboFontTarget.Text = "Raavi"
                nudFontSizeTarget.Value = 24
            Case "Ol Chiki"
                cboFontTarget.Text = "Arial Unicode MS"
                nudFontSizeTarget.Value = 24
            Case "Tamil"
                cboFontTarget.Text = "Latha"
                nudFontSizeTarget.Value = 24
            Case "Telugu"
                cboFontTarget.Text = "Gautami"
                nudFontSizeTarget.Value = 24
            Case "Meetei Mayek"
                cboFontTarget.Text = "Eeyek Unicode"
                nudFontSizeTarget.Value = 24
            Case "Saurashtra"
                cboFontTarget.Text = "Code2000"
                nudFontSizeTarget.Value = 24
            Case "Lepcha"
                cboFontTarget.Text = "Mingzat"
                nudFontSizeTarget.Value = 16
            Case "Limbu"
                cboFontTarget.Text = "Code2000"
                nudFontSizeTarget.Value = 24
            Case "Chakma"
                cboFontTarget.Text = "RibengUni"
                nudFontSizeTarget.Value = 24
            Case "Kharoshthi"
                cboFontTarget.Text = "MPH 2B Damase"
                nudFontSizeTarget.Value = 24
            Case "Syloti Nagri"
                cboFontTarget.Text = "MPH 2B Damase"
                nudFontSizeTarget.Value = 24
        End Select

    End Sub

    ''' <summary>
    ''' Builds a Font from name and size and assigns it to the box; if constructing the font fails,
    ''' the error is swallowed and the box keeps its previous font.
    ''' </summary>
    Private Sub FontPropertyChange(ByVal strFont As String, ByVal fontSize As Integer, ByVal txtbox As TextBox)

        Dim strFontName As String = strFont
        ' Any name containing "Afan Koshur" is reduced to exactly that name before the font is
        ' created.
        If strFontName.Contains("Afan Koshur") Then
            strFontName = "Afan Koshur"
        End If
        Try

            Dim Newfont As New Font(strFontName, CSng(fontSize))
            txtbox.Font = Newfont

        Catch

        End Try

    End Sub

    Private Sub cboFontSource_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboFontSource.SelectedIndexChanged

        Call FontPropertyChange(cboFontSource.Text, CInt(fontSizeSource.Value), txtSource)

    End Sub

    Private Sub cboFontTarget_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboFontTarget.SelectedIndexChanged

        Call FontPropertyChange(cboFontTarget.Text, CInt(nudFontSizeTarget.Value), txtTarget)
    End Sub

    Private Sub fontSizeSource_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles fontSizeSource.ValueChanged
        Call FontPropertyChange(cboFontSource.Text, CInt(fontSizeSource.Value), txtSource)
    End Sub


    Private Sub fontSizeTarget_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudFontSizeTarget.ValueChanged

        Call FontPropertyChange(cboFontTarget.Text, CInt(nudFontSizeTarget.Value), txtTarget)
    End Sub

    Private Sub chkEnableR2IL_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEnableR2IL.CheckedChanged

        If chkEnableR2IL.Checked = True Then
            ttp.SetToolTip(chkEnableR2IL, "Uncheck to not Transliterate Roman Script to Indian Scripts")
        Else : ttp.SetToolTip(chkEnableR2IL, "Check to Transliterate Roman Script to Indian Scripts")
        End If

        Call Transliterate()
    End Sub

    ''' <summary>
    ''' Rebuilds txtTarget from the whole of txtSource on every call, so it runs on each keystroke
    ''' as well as on script or option changes.
    ''' </summary>
    Private Sub Transliterate()
        Dim Input As String
        Dim strConverted As String
        ' Cleared first so that, if a converter throws, no output from an earlier conversion is
        ' left showing.
        txtTarget.Text = ""

        Input = txtSource.Text
        If chkEnableR2IL.Checked = True Then
            ' With the Roman option on, Roman letters are first turned into the target script and
            ' the result then goes through the Indic-to-Indic pass.
            Input = clsR2IL.WelcomeR2IL(Input, cboTargetScript.Text, pbTransliterate)
        End If
        Dim ILConverter As New clsIL2IL
        txtTarget.Text = ILConverter.WelcomeIL2IL(Input, cboTargetScript.Text, pbTransliterate)
        ' The tooltip title is set to the first title entry rendered in the target script; the
        ' next hover replaces it via TTPtitleChange.
        ttp.ToolTipTitle = ILConverter.WelcomeIL2IL("ಮಿಲಿ", cboTargetScript.Text, pbTransliterate)
        ' Hidden after conversion since the converters are handed the bar to report progress.
        pbTransliterate.Visible = False

        '''course correction
        If cboTargetScript.Text = "Roman" Then
            ' For a Roman target the earlier result is replaced: the chain starts again from the
            ' raw source text, not from the output of the Roman-to-Indic step.
            strConverted = txtSource.Text
            Dim RomanConverter As New clsIL2R
            ' Each converter receives the previous stage's output, so text that mixes several
            ' scripts passes through every stage in this order.
            strConverted = RomanConverter.Kannada2Roman(strConverted)
            strConverted = RomanConverter.Devanagari2Roman(strConverted)
            strConverted = RomanConverter.Assamese2Roman(strConverted)
            strConverted = RomanConverter.Bengali2Roman(strConverted)
            strConverted = RomanConverter.Gujarati2Roman(strConverted)
            strConverted = RomanConverter.Malayalam2Roman(strConverted)
            strConverted = RomanConverter.Odia2Roman(strConverted)
            strConverted = RomanConverter.Punjabi2Roman(strConverted)
            strConverted = RomanConverter.Tamil2Roman(strConverted)
            strConverted = RomanConverter.Telugu2Roman(strConverted)
            strConverted = ILConverter.SourceMeeteiHandler(strConverted, cboTargetScript.Text)
            strConverted = ILConverter.SourceSaurashtraHandler(strConverted, cboTargetScript.Text)
            strConverted = ILConverter.SourceSharadaHandler(strConverted, cboTargetScript.Text)
            strConverted = ILConverter.SourceKaithiHandler(strConverted, cboTargetScript.Text)
            strConverted = ILConverter.SourceTakriHandler(strConverted, cboTargetScript.Text)
            strConverted = ILConverter.SourceChakmaHandler(strConverted, cboTargetScript.Text)
            strConverted = ILConverter.SourceBrahmiHandler(strConverted, cboTargetScript.Text)
            strConverted = ILConverter.SourceTuluHandler(strConverted, cboTargetScript.Text)
            strConverted = ILConverter.SourceTirhutaHandler(strConverted, cboTargetScript.Text)
            strConverted = ILConverter.SourceSylotiNagriHandler(strConverted, cboTargetScript.Text)
            strConverted = ILConverter.SourceKharoshthiHandler(strConverted, cboTargetScript.Text)
            strConverted = ILConverter.SourceLepchaHandler(strConverted, cboTargetScript.Text)
            strConverted = ILConverter.SourceLimbuHandler(strConverted, cboTargetScript.Text)
            txtTarget.Text = strConverted.Trim
        End If
        ' Every "¿" is stripped from whatever result ends up in the target box, Roman or not.
        txtTarget.Text = txtTarget.Text.Replace("¿", "")

    End Sub

    Private Sub CmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdClear.Click
        ' Clearing the source raises TextChanged, so Transliterate also empties the target.
        txtSource.Text = ""
    End Sub

    Private Sub rbText_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbText.CheckedChanged
        If rbText.Checked = True Then
            CmdClear.Visible = True
            gb1.Visible = False
        Else
            CmdClear.Visible = False
            gb1.Visible = True
        End If
    End Sub


    Private Sub SplitContainer3_SplitterMoved(ByVal sender As System.Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles SplitContainer3.SplitterMoved

    End Sub

    Private Sub rbFiles_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbFiles.CheckedChanged

        If rbFiles.Checked = True Then
            ' File mode collapses the second panel of both split containers; any other choice
            ' shows them again.
            SplitContainer3.Panel2Collapsed = True
            SplitContainer2.Panel2Collapsed = True
        Else
            SplitContainer3.Panel2Collapsed = False
            SplitContainer2.Panel2Collapsed = False
        End If
    End Sub

    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowse.Click
        ' The running batch reads txtfilelist and targetscript, and RunWorkerAsync would throw.
        If bgw.IsBusy Then
            MsgBox("Wait for the running batch to finish", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        ' The batch needs a target script because it is copied into targetscript and used to name
        ' output folders.
        If cboTargetScript.Text.Length = 0 Then
            MsgBox("Select Target Script", MsgBoxStyle.Critical)
            cboTargetScript.Focus()
            Exit Sub
        End If
        If rbDirectory.Checked = True Then
            Dim folderDlg As New FolderBrowserDialog
            folderDlg.ShowNewFolderButton = False
            folderDlg.SelectedPath = systemFolderPath

            If (folderDlg.ShowDialog() = DialogResult.OK) Then
                systemFolderPath = folderDlg.SelectedPath
                ' AllDirectories also searches subfolders, and each output lands in a
                ' "Translietration" plus script subfolder beside its input. Those earlier outputs
                ' are left out, so a second run on the same folder does not read them as input.
                txtfilelist = Array.FindAll(Directory.GetFiles(systemFolderPath, "*.txt", SearchOption.AllDirectories), Function(f) Not Path.GetFileName(Path.GetDirectoryName(f)).StartsWith("Translietration"))
            Else
                MsgBox("Select a Directory")
                Exit Sub
            End If
        Else
            Dim openFileDialog1 As New OpenFileDialog()
            openFileDialog1.Filter = "Text files (*.txt)|*.txt"
            openFileDialog1.FilterIndex = 1
            openFileDialog1.RestoreDirectory = True
            If openFileDialog1.ShowDialog() = DialogResult.OK Then
                systemFolderPath = openFileDialog1.FileName
                ' Resizes the list to a single element, whatever it held before, so only the
                ' chosen file is processed.
                ReDim Preserve txtfilelist(0)
                txtfilelist(0) = systemFolderPath

            Else : MsgBox("Select a File")
                Exit Sub
            End If
        End If
        targetscript = cboTargetScript.Text
        ' Starts bgw_DoWork on a background thread; the form stays responsive while ReadInput
        ' runs.
        bgw.RunWorkerAsync()
    End Sub

    Private Sub bgw_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgw.DoWork
        batchStart = Now
        ReadInput()
    End Sub

    ''' <summary>
    ''' Runs on the worker thread, reading, converting and writing one file at a time in list order,
    ''' and reporting progress after each file.
    ''' </summary>
    Private Sub ReadInput()

        Dim Input As String
        Dim Output As String
        Dim ILConverter As clsIL2IL
        Dim RomanConverter As clsIL2R
        Dim strOutputPath As String
        Dim DirectoryName As DirectoryInfo

        Dim OutputPath As String
        ' A local bar not shown on the form, only to satisfy the converters' progress parameter
        ' from the worker thread.
        Dim pbTransliterate As New ProgressBar
        Dim loopIndex As Integer
        Dim Item As String

        For loopIndex = 0 To txtfilelist.Count - 1
            Item = txtfilelist(loopIndex)
            Dim FileReader As StreamReader
            FileReader = File.OpenText(Item)
            Input = FileReader.ReadToEnd
            FileReader.Close()

            If chkEnableR2IL.Checked = True Then
                ' In the batch, when the Roman option is on, the Roman-to-Indic result is written
                ' as is, with no Indic-to-Indic pass after it.
                Output = clsR2IL.WelcomeR2IL(Input, targetscript, pbTransliterate)
            Else
                ILConverter = New clsIL2IL
                Output = ILConverter.WelcomeIL2IL(Input, targetscript, pbTransliterate)

                If targetscript = "Roman" Then
                    RomanConverter = New clsIL2R
                    ' For a Roman target the chain starts from the file's raw text, replacing the
                    ' Indic-to-Indic output, and ends with the Meetei handler only.
                    Output = RomanConverter.Kannada2Roman(Input)
                    Output = RomanConverter.Devanagari2Roman(Output)
                    Output = RomanConverter.Assamese2Roman(Output)
                    Output = RomanConverter.Bengali2Roman(Output)
                    Output = RomanConverter.Gujarati2Roman(Output)
                    Output = RomanConverter.Malayalam2Roman(Output)
                    Output = RomanConverter.Odia2Roman(Output)
                    Output = RomanConverter.Punjabi2Roman(Output)
                    Output = RomanConverter.Tamil2Roman(Output)
                    Output = RomanConverter.Telugu2Roman(Output)
                    Output = ILConverter.SourceMeeteiHandler(Output, targetscript)
                End If

            End If

            ' For input "C:\in\a.txt" and target "Tamil" this gives the folder
            ' "C:\in\TranslietrationTamil", created if it does not yet exist.
            strOutputPath = Item.Substring(0, Item.LastIndexOf("\")) + "\Translietration" + targetscript
            DirectoryName = New DirectoryInfo(strOutputPath)

            If Not DirectoryName.Exists Then DirectoryName.Create()
            ' Inserting at the last backslash turns "C:\in\a.txt" into
            ' "C:\in\TranslietrationTamil\a.txt", keeping the input file name.
            OutputPath = Item.Insert((Item.LastIndexOf("\")), "\Translietration" + targetscript)
            WriteOutput(OutputPath, Output)
            ' Passed through SetLabelText_ThreadSafe because this runs off the UI thread; after
            ' the third of ten files it shows "Files : 3/10".
            SetLabelText_ThreadSafe(lblStatus, "Time Elapsed: " + (Now - batchStart).ToString + "   |   Files : " + (loopIndex + 1).ToString + "/" + (txtfilelist.Count.ToString))
            Application.DoEvents()
        Next

    End Sub

    ''' <summary>
    ''' StreamWriter created from a path overwrites any existing file and writes UTF-8 by default.
    ''' </summary>
    Private Sub WriteOutput(ByVal FileName As String, ByVal strOutputText As String)

        Dim writer As New StreamWriter(FileName)
        writer.Write(strOutputText)
        writer.Close()

    End Sub
    ''' <summary>
    ''' Signature matches SetLabelText_ThreadSafe so that method can pass itself to Invoke.
    ''' </summary>
    Public Delegate Sub SetLabelText_Delegate(ByVal Label As Label, ByVal [text] As String)

    ''' <summary>
    ''' When called off the UI thread, marshals the call back to the form's thread with Me.Invoke,
    ''' where the second call takes the Else branch and sets the text; any error in either path is
    ''' swallowed so the batch loop keeps going.
    ''' </summary>
    Private Sub SetLabelText_ThreadSafe(ByVal Label As Label, ByVal text As String)
        Try
            If Label.InvokeRequired Then
                Dim d As New SetLabelText_Delegate(AddressOf SetLabelText_ThreadSafe)
                Me.Invoke(d, New Object() {Label, text})
            Else
                Label.Text = text
            End If
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Each hover over one of the listed controls shows the next title in ttpTitles, going back to
    ''' the first after the last.
    ''' </summary>
    Private Sub TTPtitleChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboFontSource.MouseHover, cboFontTarget.MouseHover, chkEnableR2IL.MouseHover, cboTargetScript.MouseHover, CmdClear.MouseHover, txtSource.MouseHover, txtTarget.MouseHover
        ttp.ToolTipTitle = ttpTitles(titleIndex)
        titleIndex = titleIndex + 1
        If titleIndex = ttpTitles.Length Then
            titleIndex = 0
        End If
    End Sub


End Class
End Namespace
