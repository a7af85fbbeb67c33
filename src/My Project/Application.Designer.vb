Namespace My

    'The application framework start: frmMain is the main form.
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SFC_Editor.frmMain
        End Sub

    End Class

End Namespace
