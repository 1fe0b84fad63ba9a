Namespace My
    Partial Friend Class MyApplication
        <Global.System.Diagnostics.DebuggerStepThrough()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.My.Forms.frmTransliterationIL2ILText
        End Sub
    End Class
End Namespace
