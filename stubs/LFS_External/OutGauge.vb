' Stand-in for the InSim/OutGauge client library: the OutGauge listener that Form1 starts. Each
' datagram on the port is decoded and raised on the listener's own thread.
Namespace OutGauge

    Public Class OutGaugeInterface

        Public Event OutGauge_Received(ByVal Packet As Packets.OutGaugePack)

        Private ReadOnly _Port As UShort
        Private _Client As UdpClient

        Public Sub New(ByVal Port As UShort)
            _Port = Port
        End Sub

        Public Sub Listen()
            _Client = New UdpClient(New IPEndPoint(IPAddress.Any, _Port))
            Dim receiver As New Thread(AddressOf Receive)
            receiver.IsBackground = True
            receiver.Start()
        End Sub

        Private Sub Receive()
            Dim sender As IPEndPoint = Nothing
            Do
                Dim data As Byte() = _Client.Receive(sender)
                If data.Length >= 92 Then
                    RaiseEvent OutGauge_Received(New Packets.OutGaugePack(data))
                End If
            Loop
        End Sub
    End Class
End Namespace
