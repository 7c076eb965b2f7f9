<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The game stand-in (stubs/LFS) as a child process, driven by the lines it is typed.
''' </summary>
Friend Class Game
    Implements IDisposable

    Private ReadOnly Proc As New Process()
    Private ReadOnly Output As New List(Of String)

    Friend Sub New(ByVal ParamArray lines As String())
        Proc.StartInfo = New ProcessStartInfo(Path.Combine(Ui.Folder, "..", "..", "..", "..", "..", "stubs", "LFS", "bin", _
                                                           "Debug", "net10.0", "LFS"))
        Proc.StartInfo.UseShellExecute = False
        Proc.StartInfo.RedirectStandardInput = True
        Proc.StartInfo.RedirectStandardOutput = True
        AddHandler Proc.OutputDataReceived, Sub(sender, e)
                                                SyncLock Output
                                                    If e.Data IsNot Nothing Then Output.Add(e.Data)
                                                End SyncLock
                                            End Sub
        Proc.Start()
        Proc.BeginOutputReadLine()
        Ui.WaitFor(Function() Count("LFS stand-in") = 1)
        For Each line As String In lines
            Send(line)
        Next
    End Sub

    Friend Sub Send(ByVal line As String)
        Proc.StandardInput.WriteLine(line)
        Proc.StandardInput.Flush()
    End Sub

    Friend Function Count(ByVal start As String) As Integer
        SyncLock Output
            Return Output.FindAll(Function(line) line.StartsWith(start)).Count
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Proc.HasExited Then
            Send("quit")
            Proc.WaitForExit()
        End If
    End Sub
End Class

''' <summary>
''' Form1 on a UI thread of its own. Each message box is read into Notices and closed with its OK
''' button; what Messenger is handed (standard output) is kept in Messenger.
''' </summary>
Friend Module Ui

    Friend ReadOnly Folder As String = Path.GetDirectoryName(GetType(Ui).Assembly.Location)
    Friend ReadOnly SettingsFile As String = Path.Combine(Application.StartupPath, "MSN_Settings.txt")
    Friend ReadOnly Notices As New List(Of String)
    Friend ReadOnly Messenger As New Recorder(Console.Out)
    Private ReadOnly Links As New List(Of InSim.InSimInterface)
    Private ReadOnly LoopThread As Thread
    Private Host As Control

    Sub New()
        Console.SetOut(Messenger)
        ' The loop's thread must not touch this module while it is still being set up.
        Dim ready As New ManualResetEvent(False)
        Dim created As Control = Nothing
        LoopThread = New Thread(Sub()
                                    created = New Control()
                                    created.CreateControl()
                                    ready.Set()
                                    Application.Run()
                                End Sub)
        LoopThread.IsBackground = True
        LoopThread.SetApartmentState(ApartmentState.STA)
        LoopThread.Start()
        ready.WaitOne()
        Host = created
        Dim watcher As New Thread(AddressOf CloseNotices)
        watcher.IsBackground = True
        watcher.Start()
    End Sub

    ''' <summary>Opens Form1 as the program does, with this layout in the settings file, or none.</summary>
    Friend Function Open(ByVal layout As String) As Form1
        If layout Is Nothing Then
            File.Delete(SettingsFile)
        Else
            File.WriteAllText(SettingsFile, layout & Environment.NewLine)
        End If
        SyncLock Notices
            Notices.Clear()
        End SyncLock
        Return Run(Function()
                       Dim form As New Form1()
                       Links.Add(CType(Field(form, "_InSim"), InSim.InSimInterface))
                       form.Show()
                       Links.Add(CType(Field(form, "_InSim"), InSim.InSimInterface))
                       Return form
                   End Function)
    End Function

    ''' <summary>Closes the InSim connections of the forms opened so far, so none reconnects later.</summary>
    Friend Sub CloseInSim()
        For Each link As InSim.InSimInterface In Links
            link.Close()
        Next
        Links.Clear()
    End Sub

    ''' <summary>Ends the loop, which disposes the forms left on it, so that the run can end.</summary>
    Friend Sub Finish()
        Run(AddressOf Application.ExitThread)
        LoopThread.Join()
    End Sub

    Friend Function Run(Of T)(ByVal work As Func(Of T)) As T
        Return CType(Host.Invoke(work), T)
    End Function

    Friend Sub Run(ByVal work As Action)
        Host.Invoke(work)
    End Sub

    Friend Function Field(ByVal target As Object, ByVal name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target)
    End Function

    ''' <summary>Waits up to ten seconds for the condition, which may meet lists being changed.</summary>
    Friend Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do While clock.ElapsedMilliseconds < 10000
            Try
                If condition() Then Return True
            Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ArgumentOutOfRangeException
            End Try
            Thread.Sleep(50)
        Loop
        Return False
    End Function

    Friend Function Noticed(ByVal text As String) As Boolean
        SyncLock Notices
            Return Notices.Contains(text)
        End SyncLock
    End Function

    Private Sub CloseNotices()
        Dim boxType As Type = GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic)
        Dim seen As New HashSet(Of Form)
        Do
            Thread.Sleep(50)
            Dim forms As Form()
            Try
                forms = Application.OpenForms.Cast(Of Form)().ToArray()
            Catch ex As InvalidOperationException
                Continue Do
            End Try
            For Each box As Form In forms
                If box.GetType() Is boxType AndAlso box.IsHandleCreated AndAlso seen.Add(box) Then
                    SyncLock Notices
                        Notices.Add(CStr(Field(box, "msgbox_text")))
                    End SyncLock
                    box.BeginInvoke(New MethodInvoker(AddressOf box.AcceptButton.PerformClick))
                End If
            Next
        Loop
    End Sub

    Friend Class Recorder
        Inherits TextWriter

        Private ReadOnly Original As TextWriter
        Private ReadOnly Text As New StringBuilder()

        Friend Sub New(ByVal original As TextWriter)
            Me.Original = original
        End Sub

        Public Overrides ReadOnly Property Encoding() As Encoding
            Get
                Return Original.Encoding
            End Get
        End Property

        Public Overrides Sub Write(ByVal value As Char)
            SyncLock Text
                Text.Append(value)
            End SyncLock
            Original.Write(value)
        End Sub

        Public Overrides Function ToString() As String
            SyncLock Text
                Return Text.ToString()
            End SyncLock
        End Function
    End Class
End Module

''' <summary>All the tests share the loop, which ends after the last of them.</summary>
<CollectionDefinition("Form1")>
Public Class Form1Collection
    Implements ICollectionFixture(Of LoopEnd)
End Class

Public Class LoopEnd
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Ui.Finish()
    End Sub
End Class

''' <summary>
''' A test with Form1 and, where it starts one, the game; both are let go after it, and the form
''' is hidden so that it no longer paints.
''' </summary>
<Collection("Form1")>
Public MustInherit Class FormTest
    Implements IDisposable

    Friend Form As Form1
    Friend Game As Game

    Friend Function Boxes() As Integer()
        Return Ui.Run(Function() {Form.ComboBox1.SelectedIndex, Form.ComboBox2.SelectedIndex, Form.ComboBox3.SelectedIndex, _
                                  Form.ComboBox4.SelectedIndex, Form.ComboBox5.SelectedIndex, Form.ComboBox6.SelectedIndex, _
                                  Form.ComboBox7.SelectedIndex})
    End Function

    Friend Sub Shows(ByVal text As String)
        Ui.WaitFor(Function() Form.lbloutput.Text = text)
        Assert.Equal(text, Form.lbloutput.Text)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ui.CloseInSim()
        If Game IsNot Nothing Then Game.Dispose()
        If Form IsNot Nothing Then Ui.Run(AddressOf Form.Hide)
    End Sub
End Class
