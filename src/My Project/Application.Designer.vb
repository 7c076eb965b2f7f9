Namespace My

    ' The compiler's My.Application starts the program; it opens Form1 as the main form.
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.LFS_MSNStat.My.MyProject.Forms.Form1
        End Sub
    End Class
End Namespace
