Namespace My

    ' The compiler's My template supplies Sub Main, which runs this application.
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.miniSURsoft.mainSUR
        End Sub
    End Class
End Namespace
