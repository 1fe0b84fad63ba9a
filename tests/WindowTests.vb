''' <summary>
''' Each test drives frmTransliterationIL2ILText as a user would: the window is shown, a target
''' script is chosen and text is typed into the source pane.
''' </summary>
<TestFixture>
Public Class WindowTests
    ''' <summary>
    ''' A new window is made for each test and closed and disposed after it, so no text, choice or
    ''' font carries over from one test to the next.
    ''' </summary>
    Private form As frmTransliterationIL2ILText

    <SetUp>
    Public Sub ShowWindow()
        form = New frmTransliterationIL2ILText
        ' Showing the window creates its handle, which the BeginInvoke call in
        ' KeyTypedDuringAConversionIsShown needs.
        form.Show()
    End Sub

    <TearDown>
    Public Sub CloseWindow()
        form.Close()
        form.Dispose()
    End Sub

    ''' <summary>
    ''' The target is set before the source because the panes stay disabled until a script is
    ''' chosen, and the target pane is read straight after the source is set, so the result must
    ''' already be there.
    ''' </summary>
    Private Function Convert(ByVal target As String, ByVal source As String) As String
        form.cboTargetScript.Text = target
        form.txtSource.Text = source
        Return form.txtTarget.Text
    End Function

    <Test>
    Public Sub KannadaTypedShowsInDevanagari()
        Assert.That(Convert("Devanagari", "ಮಿಲಿ"), [Is].EqualTo("मिलि"))
    End Sub

    <Test>
    Public Sub KeyTypedDuringAConversionIsShown()
        form.cboTargetScript.Text = "Devanagari"
        ' The append is only queued here; it runs when DoEvents pumps messages, after the source
        ' has been set to the first syllable, so "मिलि" comes out only if the text added then is
        ' converted too.
        form.BeginInvoke(New Action(Sub() form.txtSource.AppendText("ಲಿ")))
        form.txtSource.Text = "ಮಿ"
        Application.DoEvents()
        Assert.That(form.txtTarget.Text, [Is].EqualTo("मिलि"))
    End Sub

    <Test>
    Public Sub RomanTypedShowsInDevanagari()
        ' Roman input is read as Roman only while this box is checked.
        form.chkEnableR2IL.Checked = True
        Assert.That(Convert("Devanagari", "namastE bhArata"), [Is].EqualTo("नमस्ते भारत"))
    End Sub

    <Test>
    Public Sub RomanTypedReachesScriptsBuiltFromKannada()
        form.chkEnableR2IL.Checked = True
        Assert.That(Convert("Tamil", "namastE"), [Is].EqualTo("நமஸ்தே"))
        ' Converting the Roman form and the Kannada form to Brahmi must give the same text, and
        ' StartsWith keeps both from matching when they come back empty.
        Dim brahmi As String = Convert("Brahmi", "namastE")
        form.chkEnableR2IL.Checked = False
        Assert.That(Convert("Brahmi", "ನಮಸ್ತೇ"), [Is].EqualTo(brahmi).And.StartsWith("𑀦𑀫"))
    End Sub

    <Test>
    Public Sub TextOutsideTheRomanSetPassesThrough()
        form.chkEnableR2IL.Checked = True
        ' The Kannada word and the punctuation lie outside the Roman set and are copied as they
        ' are; only "kannaDa" is converted.
        Assert.That(Convert("Kannada", "ಮಿಲಿ, kannaDa!"), [Is].EqualTo("ಮಿಲಿ, ಕನ್ನಡ!"))
    End Sub

    <TestCase("Meetei Mayek", "ꯃꯤꯂꯤ")>
    <TestCase("Saurashtra", "ꢪꢶꢭꢶ")>
    <TestCase("Sharada", "𑆩𑆴𑆬𑆴")>
    <TestCase("Kaithi", "𑂧𑂱𑂪𑂱")>
    <TestCase("Kharoshthi", "𐨨𐨁𐨫𐨁")>
    Public Sub KannadaTypedShowsInScriptsWithTheirOwnHandlers(ByVal target As String, ByVal expected As String)
        Assert.That(Convert(target, "ಮಿಲಿ"), [Is].EqualTo(expected))
        ' This checks both ways: Kharoshthi must turn the target pane right-to-left, and every
        ' other script must leave it otherwise.
        Assert.That(form.txtTarget.RightToLeft = RightToLeft.Yes, [Is].EqualTo(target = "Kharoshthi"))
    End Sub

    <Test>
    Public Sub MixedScriptsShowInRoman()
        Assert.That(Convert("Roman", "ಕನ್ನಡ नमस्ते ସଂସ୍କୃତ"), [Is].EqualTo("kannaDa namastE saMskxta"))
    End Sub

    <TestCase("ꯀꯨ", "ku")>
    <TestCase("କଁ", "kam'")>
    Public Sub RomanDropsTheInherentABeforeASign(ByVal source As String, ByVal expected As String)
        ' Each source is one consonant with one sign, and the Roman form must have no a between
        ' them.
        Assert.That(Convert("Roman", source), [Is].EqualTo(expected))
    End Sub

    <Test>
    Public Sub RomanisersDropTheInherentAAfterANukta()
        ' In the window's chain a later romaniser hides these; each is called on its own here.
        Dim romaniser As New clsIL2R
        Assert.That(romaniser.Devanagari2Roman("ज़िंदगी"), [Is].EqualTo("j'iMdagI"))
        Assert.That(romaniser.Bengali2Roman("পড়া"), [Is].EqualTo("paD'A"))
    End Sub

    <TestCase("Tamil", "ಕಂಬ", "கம்ப")>
    <TestCase("Meetei Mayek", "ಛಲ", "ꯁꯂ")>
    <TestCase("Meetei Mayek", "ಫೆ", "ꯐꯦ")>
    <TestCase("Syloti Nagri", "ಮರೊ", "ꠝꠞꠧ")>
    <TestCase("Devanagari", "ம்க", "म्ग")>
    <TestCase("Kannada", "ᰧᰣ ᰧᰣᰶ ᰴᰣ ᰩᰣ", "ಇ ಈ ಐ ಔ")>
    <TestCase("Kannada", "ᰍ ᰎ ᰐ ᰓ ᰕ ᰣ", "ನ್ ಪ್ ಫ್ ಬ್ ಮ್ ಅ")>
    <TestCase("Kannada", "ᰜᰛᰪ", "ಌ")>
    <TestCase("Takri", "ಕಂ", "𑚊𑚫")>
    Public Sub EachScriptRuleReachesItsLetters(ByVal target As String, ByVal source As String, ByVal expected As String)
        ' Each row is one source and target pair that depends on one script's own rule.
        Assert.That(Convert(target, source), [Is].EqualTo(expected))
    End Sub

    <Test>
    Public Sub TuluRulesReachTheRephaAndTheOSign()
        ' Tulu is not in the window's list; the engine takes it by name.
        Assert.That(New clsIL2IL().WelcomeIL2IL("ರ್ಕ ಕೊ", "Tulu", form.pbTransliterate), [Is].EqualTo("𑮛𑭠 𑭠𑮔"))
    End Sub

    <Test>
    Public Sub FileBatchWritesTheRomanisedFileAndClosesTheInput()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        ' The batch takes Windows paths; MONO_IOMAP lets this one stand for folder/a.txt.
        Dim input As String = folder & "\a.txt"
        File.WriteAllText(input, "ಕನ್ನಡ नमस्ते")
        form.cboTargetScript.Text = "Roman"
        ' The browse dialog fills these two fields before it starts the worker.
        Dim fields As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        ' If either private field is renamed, GetField returns Nothing and SetValue throws, so the
        ' test fails here rather than at the assertions.
        form.GetType().GetField("txtfilelist", fields).SetValue(form, New String() {input})
        form.GetType().GetField("targetscript", fields).SetValue(form, "Roman")
        form.bgw.RunWorkerAsync()
        ' The worker runs on another thread, so this loop keeps handling window messages until
        ' IsBusy goes false.
        Do While form.bgw.IsBusy
            Application.DoEvents()
        Loop
        ' The output goes to a subfolder named for the target script, spelled as shown, beside the
        ' input; Trim ignores any trailing line break.
        Assert.That(File.ReadAllText(folder & "\TranslietrationRoman\a.txt").Trim(), [Is].EqualTo("kannaDa namastE"))
        ' Opening with FileShare.None fails while any handle to the input is still open, so this
        ' shows the batch released the file.
        Assert.DoesNotThrow(Sub() Call New FileStream(input, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close())
        ' The folder is left behind if an assertion above fails.
        Directory.Delete(folder, True)
    End Sub

    <Test>
    Public Sub TargetScriptChoosesTargetFont()
        ' A family can only be selected if it is in the list, so one is added for choosing Lepcha
        ' to pick.
        form.cboFontTarget.Items.Add("Mingzat")
        ' The source is empty because only the target choice matters here.
        Convert("Lepcha", "")
        Assert.That(form.cboFontTarget.Text, [Is].EqualTo("Mingzat"))
        Assert.That(form.nudFontSizeTarget.Value, [Is].EqualTo(16))
        Assert.That(form.txtTarget.Font.Size, [Is].EqualTo(16))
    End Sub

    <Test>
    Public Sub FontListsAndSizesSetThePaneFonts()
        ' Taking the first listed family lets the test run on whatever fonts the machine has.
        Dim family As String = form.cboFontSource.Items(0)
        form.cboFontSource.Text = family
        form.fontSizeSource.Value = 30
        form.cboFontTarget.Text = family
        form.nudFontSizeTarget.Value = 12
        Assert.That(form.txtSource.Font.Name, [Is].EqualTo(family))
        Assert.That(form.txtSource.Font.Size, [Is].EqualTo(30))
        Assert.That(form.txtTarget.Font.Name, [Is].EqualTo(family))
        Assert.That(form.txtTarget.Font.Size, [Is].EqualTo(12))
    End Sub

    <Test>
    Public Sub ClearEmptiesBothPanes()
        Convert("Devanagari", "ಮಿಲಿ")
        form.CmdClear.PerformClick()
        Assert.That(form.txtSource.Text, [Is].Empty)
        Assert.That(form.txtTarget.Text, [Is].Empty)
    End Sub

    <Test>
    Public Sub PanesStayDisabledUntilATargetIsChosen()
        ' Neither pane may be enabled before a target is chosen.
        Assert.That(form.txtSource.Enabled Or form.txtTarget.Enabled, [Is].False)
        form.cboTargetScript.Text = "Tamil"
        Assert.That(form.txtSource.Enabled And form.txtTarget.Enabled, [Is].True)
    End Sub
End Class
