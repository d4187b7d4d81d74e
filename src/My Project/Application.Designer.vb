Namespace My
    Partial Friend Class MyApplication
        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Alrelio.Sample.WinDev0612.SqlServerReaderTest
        End Sub
    End Class
End Namespace
