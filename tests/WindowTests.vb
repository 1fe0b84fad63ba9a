''' <summary>
''' Each test drives frmTransliterationIL2ILText as a user would: the window is shown, a target
''' script is chosen and text is typed into the source pane.
''' </summary>
<TestFixture>
Public Class WindowTests
    Private form As frmTransliterationIL2ILText

    <SetUp>
    Public Sub ShowWindow()
        form = New frmTransliterationIL2ILText
        form.Show()
    End Sub

    <TearDown>
    Public Sub CloseWindow()
        form.Close()
        form.Dispose()
    End Sub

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
        form.BeginInvoke(New Action(Sub() form.txtSource.AppendText("ಲಿ")))
        form.txtSource.Text = "ಮಿ"
        Application.DoEvents()
        Assert.That(form.txtTarget.Text, [Is].EqualTo("मिलि"))
    End Sub

    <Test>
    Public Sub RomanTypedShowsInDevanagari()
        form.chkEnableR2IL.Checked = True
        Assert.That(Convert("Devanagari", "namastE bhArata"), [Is].EqualTo("नमस्ते भारत"))
    End Sub

    <Test>
    Public Sub RomanTypedReachesScriptsBuiltFromKannada()
        form.chkEnableR2IL.Checked = True
        Assert.That(Convert("Tamil", "namastE"), [Is].EqualTo("நமஸ்தே"))
        Dim brahmi As String = Convert("Brahmi", "namastE")
        form.chkEnableR2IL.Checked = False
        Assert.That(Convert("Brahmi", "ನಮಸ್ತೇ"), [Is].EqualTo(brahmi).And.StartsWith("𑀦𑀫"))
    End Sub

    <Test>
    Public Sub TextOutsideTheRomanSetPassesThrough()
        form.chkEnableR2IL.Checked = True
        Assert.That(Convert("Kannada", "ಮಿಲಿ, kannaDa!"), [Is].EqualTo("ಮಿಲಿ, ಕನ್ನಡ!"))
    End Sub

    <TestCase("Meetei Mayek", "ꯃꯤꯂꯤ")>
    <TestCase("Saurashtra", "ꢪꢶꢭꢶ")>
    <TestCase("Sharada", "𑆩𑆴𑆬𑆴")>
    <TestCase("Kaithi", "𑂧𑂱𑂪𑂱")>
    <TestCase("Kharoshthi", "𐨨𐨁𐨫𐨁")>
    Public Sub KannadaTypedShowsInScriptsWithTheirOwnHandlers(ByVal target As String, ByVal expected As String)
        Assert.That(Convert(target, "ಮಿಲಿ"), [Is].EqualTo(expected))
        Assert.That(form.txtTarget.RightToLeft = RightToLeft.Yes, [Is].EqualTo(target = "Kharoshthi"))
    End Sub

    <Test>
    Public Sub MixedScriptsShowInRoman()
        Assert.That(Convert("Roman", "ಕನ್ನಡ नमस्ते ସଂସ୍କୃତ"), [Is].EqualTo("kannaDa namastE saMskxta"))
    End Sub

    <Test>
    Public Sub TargetScriptChoosesTargetFont()
        form.cboFontTarget.Items.Add("Mingzat")
        Convert("Lepcha", "")
        Assert.That(form.cboFontTarget.Text, [Is].EqualTo("Mingzat"))
        Assert.That(form.nudFontSizeTarget.Value, [Is].EqualTo(16))
        Assert.That(form.txtTarget.Font.Size, [Is].EqualTo(16))
    End Sub

    <Test>
    Public Sub FontListsAndSizesSetThePaneFonts()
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
        Assert.That(form.txtSource.Enabled Or form.txtTarget.Enabled, [Is].False)
        form.cboTargetScript.Text = "Tamil"
        Assert.That(form.txtSource.Enabled And form.txtTarget.Enabled, [Is].True)
    End Sub
End Class
