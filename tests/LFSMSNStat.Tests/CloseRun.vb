''' <summary>
''' The close test's own process: closing Form1 ends the process it runs in, so the test runs the
''' form here and closes it once it is shown, as the window's close box does.
''' </summary>
Module CloseRun

    Sub Main()
        Dim form As New Form1()
        AddHandler form.Shown, Sub() form.BeginInvoke(New MethodInvoker(AddressOf form.Close))
        Application.Run(form)
    End Sub
End Module
