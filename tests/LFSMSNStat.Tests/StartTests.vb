''' <summary>The start without the game, Keep Settings, and closing the window.</summary>
Public Class StartTests
    Inherits FormTest

    <Fact>
    Public Sub FirstStartWithoutTheGameLoadsAndSavesTheDefaultLayout()
        ' The test relies on no process named LFS running, so the form finds no game to connect
        ' to.
        Assert.Empty(Process.GetProcessesByName("LFS"))
        ' Passing Nothing deletes the settings file, so the form starts with no saved layout.
        Form = Ui.Open(Nothing)
        ' The watcher thread records the message boxes in the order they appear, closing each one.
        Assert.Equal({"hey, default script launched. Open LFS and the script will show settings saved in MSN_Settings.txt.", _
                      "Hey, default install. You have no settings saved so default was loaded."}, Ui.Notices)
        Assert.Equal({1, 2, 4, 5, 6, 7, 8}, Boxes())
        ' The default indices are saved back as one comma-joined line.
        Assert.Equal({"1,2,4,5,6,7,8"}, File.ReadAllLines(Ui.SettingsFile))
        Assert.Equal("LFS not detected.", Form.lbloutput.Text)
    End Sub

    <Fact>
    Public Sub KeepSettingsWritesTheBoxesReadBackAtTheStart()
        Form = Ui.Open("8,7,6,5,4,2,1")
        Assert.Equal({8, 7, 6, 5, 4, 2, 1}, Boxes())
        Assert.False(Ui.Noticed("Hey, default install. You have no settings saved so default was loaded."))
        ' The combo box and button belong to the loop thread, so they are changed there.
        Ui.Run(Sub()
                   Form.ComboBox1.SelectedIndex = 3
                   Form.Button1.PerformClick()
               End Sub)
        ' Only the first box changed, from 8 to 3.
        Assert.Equal({"3,7,6,5,4,2,1"}, File.ReadAllLines(Ui.SettingsFile))
        Assert.True(Ui.Noticed("Settings saved, type !restart in game to begin."))
    End Sub

    <Fact>
    Public Sub ClosingTheWindowClosesInSimSavesTheLayoutClearsTheStatusAndEnds()
        Game = New Game()
        Dim settings As String = Path.Combine(Ui.Folder, "MSN_Settings.txt")
        File.WriteAllText(settings, "2,0,0,0,0,0,1" & vbLf & "an older second line" & vbLf)
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(Ui.Folder, "LFSMSNStat.Tests.exe") & """")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Dim program As Process = Process.Start(info)
        ' Standard output is read before waiting so that a full pipe cannot stall the child.
        Dim output As Tasks.Task(Of String) = program.StandardOutput.ReadToEndAsync()
        If Not program.WaitForExit(30000) Then program.Kill()
        Assert.Equal(0, program.ExitCode)
        Assert.EndsWith("Messenger status cleared", output.Result.TrimEnd())
        ' The saved file keeps only the layout line and drops the older second line.
        Assert.Equal({"2,0,0,0,0,0,1"}, File.ReadAllLines(settings))
        Assert.True(Ui.WaitFor(Function() Game.Count("InSim client closed") = 1))
    End Sub
End Class
