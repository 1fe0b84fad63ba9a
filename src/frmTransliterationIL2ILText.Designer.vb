Namespace Lorbetra
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTransliterationIL2ILText
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTransliterationIL2ILText))
        Me.txtSource = New System.Windows.Forms.TextBox
        Me.txtTarget = New System.Windows.Forms.TextBox
        Me.pbTransliterate = New System.Windows.Forms.ProgressBar
        Me.fontSizeSource = New System.Windows.Forms.NumericUpDown
        Me.cboFontSource = New System.Windows.Forms.ComboBox
        Me.lblFilecount = New System.Windows.Forms.Label
        Me.nudFontSizeTarget = New System.Windows.Forms.NumericUpDown
        Me.cboFontTarget = New System.Windows.Forms.ComboBox
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer
        Me.SplitContainer6 = New System.Windows.Forms.SplitContainer
        Me.rbFiles = New System.Windows.Forms.RadioButton
        Me.CmdClear = New System.Windows.Forms.Button
        Me.rbText = New System.Windows.Forms.RadioButton
        Me.chkEnableR2IL = New System.Windows.Forms.CheckBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.cboTargetScript = New System.Windows.Forms.ComboBox
        Me.lblAksharaCount = New System.Windows.Forms.Label
        Me.gb1 = New System.Windows.Forms.GroupBox
        Me.lblStatus = New System.Windows.Forms.Label
        Me.cmdBrowse = New System.Windows.Forms.Button
        Me.rbFile = New System.Windows.Forms.RadioButton
        Me.rbDirectory = New System.Windows.Forms.RadioButton
        Me.SplitContainer3 = New System.Windows.Forms.SplitContainer
        Me.SplitContainer4 = New System.Windows.Forms.SplitContainer
        Me.SplitContainer5 = New System.Windows.Forms.SplitContainer
        Me.ttp = New System.Windows.Forms.ToolTip(Me.components)
        Me.bgw = New System.ComponentModel.BackgroundWorker
        CType(Me.fontSizeSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudFontSizeTarget, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.SplitContainer6.Panel1.SuspendLayout()
        Me.SplitContainer6.Panel2.SuspendLayout()
        Me.SplitContainer6.SuspendLayout()
        Me.gb1.SuspendLayout()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.Panel2.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        Me.SplitContainer4.Panel1.SuspendLayout()
        Me.SplitContainer4.Panel2.SuspendLayout()
        Me.SplitContainer4.SuspendLayout()
        Me.SplitContainer5.Panel1.SuspendLayout()
        Me.SplitContainer5.Panel2.SuspendLayout()
        Me.SplitContainer5.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtSource
        '
        Me.txtSource.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtSource.Font = New System.Drawing.Font("Arial Unicode MS", 21.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSource.Location = New System.Drawing.Point(0, 0)
        Me.txtSource.MaxLength = 500000
        Me.txtSource.Multiline = True
        Me.txtSource.Name = "txtSource"
        Me.txtSource.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtSource.Size = New System.Drawing.Size(427, 335)
        Me.txtSource.TabIndex = 0
        Me.ttp.SetToolTip(Me.txtSource, "Text to be Transliterated")
        '
        'txtTarget
        '
        Me.txtTarget.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtTarget.Font = New System.Drawing.Font("Arial Unicode MS", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTarget.Location = New System.Drawing.Point(0, 0)
        Me.txtTarget.MaxLength = 500000
        Me.txtTarget.Multiline = True
        Me.txtTarget.Name = "txtTarget"
        Me.txtTarget.ReadOnly = True
        Me.txtTarget.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtTarget.Size = New System.Drawing.Size(438, 335)
        Me.txtTarget.TabIndex = 1
        Me.ttp.SetToolTip(Me.txtTarget, "Transliterated Text")
        '
        'pbTransliterate
        '
        Me.pbTransliterate.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pbTransliterate.Location = New System.Drawing.Point(0, 438)
        Me.pbTransliterate.Name = "pbTransliterate"
        Me.pbTransliterate.Size = New System.Drawing.Size(869, 23)
        Me.pbTransliterate.TabIndex = 7
        '
        'fontSizeSource
        '
        Me.fontSizeSource.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fontSizeSource.Location = New System.Drawing.Point(195, 0)
        Me.fontSizeSource.Maximum = New Decimal(New Integer() {72, 0, 0, 0})
        Me.fontSizeSource.Minimum = New Decimal(New Integer() {8, 0, 0, 0})
        Me.fontSizeSource.Name = "fontSizeSource"
        Me.fontSizeSource.Size = New System.Drawing.Size(36, 23)
        Me.fontSizeSource.TabIndex = 33
        Me.ttp.SetToolTip(Me.fontSizeSource, "Sets font size for input text")
        Me.fontSizeSource.Value = New Decimal(New Integer() {24, 0, 0, 0})
        '
        'cboFontSource
        '
        Me.cboFontSource.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFontSource.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboFontSource.FormattingEnabled = True
        Me.cboFontSource.Location = New System.Drawing.Point(1, 0)
        Me.cboFontSource.Name = "cboFontSource"
        Me.cboFontSource.Size = New System.Drawing.Size(193, 24)
        Me.cboFontSource.TabIndex = 32
        Me.ttp.SetToolTip(Me.cboFontSource, "Sets Font for Input text")
        '
        'lblFilecount
        '
        Me.lblFilecount.AutoSize = True
        Me.lblFilecount.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFilecount.Location = New System.Drawing.Point(869, 137)
        Me.lblFilecount.Name = "lblFilecount"
        Me.lblFilecount.Size = New System.Drawing.Size(0, 13)
        Me.lblFilecount.TabIndex = 31
        '
        'nudFontSizeTarget
        '
        Me.nudFontSizeTarget.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.nudFontSizeTarget.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.nudFontSizeTarget.Location = New System.Drawing.Point(400, 0)
        Me.nudFontSizeTarget.Maximum = New Decimal(New Integer() {72, 0, 0, 0})
        Me.nudFontSizeTarget.Minimum = New Decimal(New Integer() {8, 0, 0, 0})
        Me.nudFontSizeTarget.Name = "nudFontSizeTarget"
        Me.nudFontSizeTarget.Size = New System.Drawing.Size(36, 23)
        Me.nudFontSizeTarget.TabIndex = 35
        Me.ttp.SetToolTip(Me.nudFontSizeTarget, "Sets Font size for output text")
        Me.nudFontSizeTarget.Value = New Decimal(New Integer() {24, 0, 0, 0})
        '
        'cboFontTarget
        '
        Me.cboFontTarget.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboFontTarget.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFontTarget.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboFontTarget.FormattingEnabled = True
        Me.cboFontTarget.Location = New System.Drawing.Point(201, 0)
        Me.cboFontTarget.Name = "cboFontTarget"
        Me.cboFontTarget.Size = New System.Drawing.Size(193, 24)
        Me.cboFontTarget.TabIndex = 34
        Me.ttp.SetToolTip(Me.cboFontTarget, "Sets font for output text")
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.SplitContainer1.Panel1Collapsed = True
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.SplitContainer2)
        Me.SplitContainer1.Panel2MinSize = 150
        Me.SplitContainer1.Size = New System.Drawing.Size(869, 438)
        Me.SplitContainer1.SplitterDistance = 25
        Me.SplitContainer1.TabIndex = 38
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer2.IsSplitterFixed = True
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.SplitContainer6)
        Me.SplitContainer2.Panel1MinSize = 70
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.SplitContainer3)
        Me.SplitContainer2.Size = New System.Drawing.Size(869, 438)
        Me.SplitContainer2.SplitterDistance = 70
        Me.SplitContainer2.TabIndex = 0
        '
        'SplitContainer6
        '
        Me.SplitContainer6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer6.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer6.Name = "SplitContainer6"
        '
        'SplitContainer6.Panel1
        '
        Me.SplitContainer6.Panel1.AutoScroll = True
        Me.SplitContainer6.Panel1.Controls.Add(Me.rbFiles)
        Me.SplitContainer6.Panel1.Controls.Add(Me.CmdClear)
        Me.SplitContainer6.Panel1.Controls.Add(Me.rbText)
        Me.SplitContainer6.Panel1.Controls.Add(Me.chkEnableR2IL)
        Me.SplitContainer6.Panel1.Controls.Add(Me.Label1)
        Me.SplitContainer6.Panel1.Controls.Add(Me.cboTargetScript)
        Me.ttp.SetToolTip(Me.SplitContainer6.Panel1, " ")
        '
        'SplitContainer6.Panel2
        '
        Me.SplitContainer6.Panel2.AutoScroll = True
        Me.SplitContainer6.Panel2.Controls.Add(Me.lblAksharaCount)
        Me.SplitContainer6.Panel2.Controls.Add(Me.gb1)
        Me.SplitContainer6.Panel2MinSize = 103
        Me.SplitContainer6.Size = New System.Drawing.Size(869, 70)
        Me.SplitContainer6.SplitterDistance = 427
        Me.SplitContainer6.TabIndex = 38
        '
        'rbFiles
        '
        Me.rbFiles.AutoSize = True
        Me.rbFiles.Location = New System.Drawing.Point(463, 11)
        Me.rbFiles.Name = "rbFiles"
        Me.rbFiles.Size = New System.Drawing.Size(70, 17)
        Me.rbFiles.TabIndex = 59
        Me.rbFiles.Text = "Txt File(s)"
        Me.rbFiles.UseVisualStyleBackColor = True
        Me.rbFiles.Visible = False
        '
        'CmdClear
        '
        Me.CmdClear.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CmdClear.Location = New System.Drawing.Point(266, 6)
        Me.CmdClear.Name = "CmdClear"
        Me.CmdClear.Size = New System.Drawing.Size(136, 27)
        Me.CmdClear.TabIndex = 37
        Me.CmdClear.Text = "Clear"
        Me.CmdClear.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ttp.SetToolTip(Me.CmdClear, "Clears the text")
        Me.CmdClear.UseVisualStyleBackColor = True
        '
        'rbText
        '
        Me.rbText.AutoSize = True
        Me.rbText.Checked = True
        Me.rbText.Location = New System.Drawing.Point(411, 11)
        Me.rbText.Name = "rbText"
        Me.rbText.Size = New System.Drawing.Size(46, 17)
        Me.rbText.TabIndex = 58
        Me.rbText.TabStop = True
        Me.rbText.Text = "Text"
        Me.rbText.UseVisualStyleBackColor = True
        Me.rbText.Visible = False
        '
        'chkEnableR2IL
        '
        Me.chkEnableR2IL.AutoSize = True
        Me.chkEnableR2IL.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkEnableR2IL.Location = New System.Drawing.Point(5, 40)
        Me.chkEnableR2IL.Name = "chkEnableR2IL"
        Me.chkEnableR2IL.Size = New System.Drawing.Size(239, 23)
        Me.chkEnableR2IL.TabIndex = 8
        Me.chkEnableR2IL.Text = "Enable Roman to Indian Scripts"
        Me.ttp.SetToolTip(Me.chkEnableR2IL, "Check to Transliterate Roman Script to Indian Scripts ")
        Me.chkEnableR2IL.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(1, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(122, 19)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Set Target Script"
        Me.ttp.SetToolTip(Me.Label1, " ")
        '
        'cboTargetScript
        '
        Me.cboTargetScript.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cboTargetScript.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTargetScript.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboTargetScript.FormattingEnabled = True
        Me.cboTargetScript.Items.AddRange(New Object() {"Assamese", "Bengali", "Brahmi", "Chakma", "Devanagari", "Gujarati", "Gurmukhi", "Kaithi", "Kannada", "Kharoshthi", "Lepcha", "Limbu", "Malayalam", "Manipuri", "Meetei Mayek", "Odia", "Roman", "Saurashtra", "Sharada", "Syloti Nagri", "Takri", "Tamil", "Telugu", "Tirhuta"})
        Me.cboTargetScript.Location = New System.Drawing.Point(124, 6)
        Me.cboTargetScript.MaxDropDownItems = 12
        Me.cboTargetScript.Name = "cboTargetScript"
        Me.cboTargetScript.Size = New System.Drawing.Size(136, 27)
        Me.cboTargetScript.Sorted = True
        Me.cboTargetScript.TabIndex = 4
        Me.ttp.SetToolTip(Me.cboTargetScript, "Select Script to Which Text to be Transliterated")
        '
        'lblAksharaCount
        '
        Me.lblAksharaCount.AutoSize = True
        Me.lblAksharaCount.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.lblAksharaCount.Location = New System.Drawing.Point(3, 50)
        Me.lblAksharaCount.Name = "lblAksharaCount"
        Me.lblAksharaCount.Size = New System.Drawing.Size(0, 19)
        Me.lblAksharaCount.TabIndex = 36
        '
        'gb1
        '
        Me.gb1.Controls.Add(Me.lblStatus)
        Me.gb1.Controls.Add(Me.cmdBrowse)
        Me.gb1.Controls.Add(Me.rbFile)
        Me.gb1.Controls.Add(Me.rbDirectory)
        Me.gb1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb1.Location = New System.Drawing.Point(0, 0)
        Me.gb1.Name = "gb1"
        Me.gb1.Size = New System.Drawing.Size(438, 70)
        Me.gb1.TabIndex = 60
        Me.gb1.TabStop = False
        Me.ttp.SetToolTip(Me.gb1, "  ")
        Me.gb1.Visible = False
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(181, 45)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(9, 13)
        Me.lblStatus.TabIndex = 63
        Me.lblStatus.Text = "|"
        Me.lblStatus.Visible = False
        '
        'cmdBrowse
        '
        Me.cmdBrowse.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdBrowse.Location = New System.Drawing.Point(13, 36)
        Me.cmdBrowse.Name = "cmdBrowse"
        Me.cmdBrowse.Size = New System.Drawing.Size(162, 31)
        Me.cmdBrowse.TabIndex = 62
        Me.cmdBrowse.Text = "Browse && Process"
        Me.cmdBrowse.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ttp.SetToolTip(Me.cmdBrowse, "Clear Text")
        Me.cmdBrowse.UseVisualStyleBackColor = True
        '
        'rbFile
        '
        Me.rbFile.AutoSize = True
        Me.rbFile.Location = New System.Drawing.Point(13, 11)
        Me.rbFile.Name = "rbFile"
        Me.rbFile.Size = New System.Drawing.Size(41, 17)
        Me.rbFile.TabIndex = 61
        Me.rbFile.Text = "File"
        Me.rbFile.UseVisualStyleBackColor = True
        '
        'rbDirectory
        '
        Me.rbDirectory.AutoSize = True
        Me.rbDirectory.Checked = True
        Me.rbDirectory.Location = New System.Drawing.Point(107, 11)
        Me.rbDirectory.Name = "rbDirectory"
        Me.rbDirectory.Size = New System.Drawing.Size(67, 17)
        Me.rbDirectory.TabIndex = 60
        Me.rbDirectory.TabStop = True
        Me.rbDirectory.Text = "Directory"
        Me.rbDirectory.UseVisualStyleBackColor = True
        '
        'SplitContainer3
        '
        Me.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer3.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer3.Name = "SplitContainer3"
        '
        'SplitContainer3.Panel1
        '
        Me.SplitContainer3.Panel1.Controls.Add(Me.SplitContainer4)
        '
        'SplitContainer3.Panel2
        '
        Me.SplitContainer3.Panel2.Controls.Add(Me.SplitContainer5)
        Me.SplitContainer3.Size = New System.Drawing.Size(869, 364)
        Me.SplitContainer3.SplitterDistance = 427
        Me.SplitContainer3.TabIndex = 0
        '
        'SplitContainer4
        '
        Me.SplitContainer4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer4.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer4.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer4.Name = "SplitContainer4"
        Me.SplitContainer4.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer4.Panel1
        '
        Me.SplitContainer4.Panel1.Controls.Add(Me.cboFontSource)
        Me.SplitContainer4.Panel1.Controls.Add(Me.fontSizeSource)
        Me.ttp.SetToolTip(Me.SplitContainer4.Panel1, " ")
        '
        'SplitContainer4.Panel2
        '
        Me.SplitContainer4.Panel2.Controls.Add(Me.txtSource)
        Me.SplitContainer4.Size = New System.Drawing.Size(427, 364)
        Me.SplitContainer4.SplitterDistance = 25
        Me.SplitContainer4.TabIndex = 0
        '
        'SplitContainer5
        '
        Me.SplitContainer5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer5.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer5.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer5.Name = "SplitContainer5"
        Me.SplitContainer5.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer5.Panel1
        '
        Me.SplitContainer5.Panel1.Controls.Add(Me.cboFontTarget)
        Me.SplitContainer5.Panel1.Controls.Add(Me.nudFontSizeTarget)
        Me.ttp.SetToolTip(Me.SplitContainer5.Panel1, " ")
        '
        'SplitContainer5.Panel2
        '
        Me.SplitContainer5.Panel2.Controls.Add(Me.txtTarget)
        Me.SplitContainer5.Size = New System.Drawing.Size(438, 364)
        Me.SplitContainer5.SplitterDistance = 25
        Me.SplitContainer5.TabIndex = 0
        '
        'ttp
        '
        Me.ttp.ToolTipTitle = "Lorbetra"
        '
        'bgw
        '
        '
        'frmTransliterationIL2ILText
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.Lavender
        Me.ClientSize = New System.Drawing.Size(869, 461)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.pbTransliterate)
        Me.Controls.Add(Me.lblFilecount)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmTransliterationIL2ILText"
        Me.Text = "Lorbetra: VALTEZO Transliterator"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.fontSizeSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudFontSizeTarget, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        Me.SplitContainer6.Panel1.ResumeLayout(False)
        Me.SplitContainer6.Panel1.PerformLayout()
        Me.SplitContainer6.Panel2.ResumeLayout(False)
        Me.SplitContainer6.Panel2.PerformLayout()
        Me.SplitContainer6.ResumeLayout(False)
        Me.gb1.ResumeLayout(False)
        Me.gb1.PerformLayout()
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel2.ResumeLayout(False)
        Me.SplitContainer3.ResumeLayout(False)
        Me.SplitContainer4.Panel1.ResumeLayout(False)
        Me.SplitContainer4.Panel2.ResumeLayout(False)
        Me.SplitContainer4.Panel2.PerformLayout()
        Me.SplitContainer4.ResumeLayout(False)
        Me.SplitContainer5.Panel1.ResumeLayout(False)
        Me.SplitContainer5.Panel2.ResumeLayout(False)
        Me.SplitContainer5.Panel2.PerformLayout()
        Me.SplitContainer5.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtSource As System.Windows.Forms.TextBox
    Friend WithEvents txtTarget As System.Windows.Forms.TextBox
    Friend WithEvents pbTransliterate As System.Windows.Forms.ProgressBar
    Friend WithEvents fontSizeSource As System.Windows.Forms.NumericUpDown
    Friend WithEvents cboFontSource As System.Windows.Forms.ComboBox
    Friend WithEvents lblFilecount As System.Windows.Forms.Label
    Friend WithEvents nudFontSizeTarget As System.Windows.Forms.NumericUpDown
    Friend WithEvents cboFontTarget As System.Windows.Forms.ComboBox
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer3 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer4 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer5 As System.Windows.Forms.SplitContainer
    Friend WithEvents ttp As System.Windows.Forms.ToolTip
    Friend WithEvents SplitContainer6 As System.Windows.Forms.SplitContainer
    Friend WithEvents CmdClear As System.Windows.Forms.Button
    Friend WithEvents chkEnableR2IL As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cboTargetScript As System.Windows.Forms.ComboBox
    Friend WithEvents lblAksharaCount As System.Windows.Forms.Label
    Friend WithEvents rbFiles As System.Windows.Forms.RadioButton
    Friend WithEvents rbText As System.Windows.Forms.RadioButton
    Friend WithEvents gb1 As System.Windows.Forms.GroupBox
    Friend WithEvents rbFile As System.Windows.Forms.RadioButton
    Friend WithEvents rbDirectory As System.Windows.Forms.RadioButton
    Friend WithEvents cmdBrowse As System.Windows.Forms.Button
    Friend WithEvents bgw As System.ComponentModel.BackgroundWorker
    Friend WithEvents lblStatus As System.Windows.Forms.Label

End Class
End Namespace
