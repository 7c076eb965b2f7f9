' Stand-in for Messenger and the Windows window-message call that hands it a "now playing"
' status. Neither exists here, so each status it is given, and its clearing, is printed on
' standard output instead.
Module WindowApi

    Public Sub SetMessengerStatus(ByVal category As String, ByVal status As String, ByVal artist As String, _
                                  ByVal album As String, ByVal contentId As String, ByVal format As String, ByVal show As Boolean)
        If show Then
            Console.WriteLine("Messenger status: " & status)
        Else
            Console.WriteLine("Messenger status cleared")
        End If
    End Sub
End Module
