' Stand-in for the InSim/OutGauge client library: the InSim connection that Form1 opens to the
' game, with the settings, requests and events that Form1 uses. It speaks InSim 4 over TCP with
' InSim 4's packet layouts and raises its events on the thread that connected, one at a time.
Namespace InSim.Flags

    <System.Flags()> _
    Public Enum InSimFlags As UShort
        ''' <summary>
        ''' Only two flags are declared here, while InSim itself defines more, such as ISF_LOCAL and
        ''' ISF_NLP, so no other flag can be passed through this stub.
        ''' </summary>
        ISF_MSO_COLS = 8
        ISF_MCI = 32
    End Enum
End Namespace

Namespace InSim

    Public Class InSimSettings
        Friend ReadOnly IP As String
        Friend ReadOnly Port As UShort
        Friend ReadOnly UDPPort As UShort
        Friend ReadOnly InSimFlags As UShort
        Friend ReadOnly Prefix As Char
        Friend ReadOnly Interval As UShort
        Friend ReadOnly Admin As String
        Friend ReadOnly Name As String
        Friend ReadOnly ReconnectTries As Integer

        Public Sub New(ByVal IP As String, ByVal Port As UShort, ByVal UDPPort As UShort, ByVal Flags As Flags.InSimFlags, _
                       ByVal Prefix As Char, ByVal Interval As UShort, ByVal Admin As String, ByVal Name As String, _
                       ByVal ReconnectTries As Integer)
            Me.IP = IP
            Me.Port = Port
            Me.UDPPort = UDPPort
            Me.InSimFlags = Flags
            Me.Prefix = Prefix
            Me.Interval = Interval
            Me.Admin = Admin
            Me.Name = Name
            Me.ReconnectTries = ReconnectTries
        End Sub
    End Class

    Public Class InSimInterface

        Public Enum InSimState
            Disconnected
            Connected
        End Enum

        Public Event ConnectionLost()
        Public Event Reconnected()
        Public Event VER_Received(ByVal VER As Packets.IS_VER)
        Public Event ISM_Received(ByVal ISM As Packets.IS_ISM)
        Public Event RST_Received(ByVal RST As Packets.IS_RST)
        Public Event NCN_Received(ByVal NCN As Packets.IS_NCN)
        Public Event CNL_Received(ByVal CNL As Packets.IS_CNL)
        Public Event CPR_Received(ByVal CPR As Packets.IS_CPR)
        Public Event NPL_Received(ByVal NPL As Packets.IS_NPL)
        Public Event PLL_Received(ByVal PLL As Packets.IS_PLL)
        Public Event LAP_Received(ByVal LAP As Packets.IS_LAP)
        Public Event SPX_Received(ByVal SPX As Packets.IS_SPX)
        Public Event TOC_Received(ByVal TOC As Packets.IS_TOC)
        ' Form1 attaches these too; this stand-in never receives them.
        Public Event PFL_Received(ByVal PFL As Packets.IS_PFL)
        Public Event PLP_Received(ByVal PLP As Packets.IS_PLP)
        Public Event FIN_Received(ByVal FIN As Packets.IS_FIN)
        Public Event CRS_Received(ByVal CRS As Packets.IS_CRS)
        Public Event PIT_Received(ByVal PIT As Packets.IS_PIT)
        Public Event PSF_Received(ByVal PSF As Packets.IS_PSF)
        Public Event AXO_Received(ByVal AXO As Packets.IS_AXO)
        Public Event BFN_Received(ByVal BFN As Packets.IS_BFN)
        Public Event BTC_Received(ByVal BTC As Packets.IS_BTC)
        Public Event BTT_Received(ByVal BTT As Packets.IS_BTT)
        Public Event PEN_Received(ByVal PEN As Packets.IS_PEN)
        Public Event FLG_Received(ByVal FLG As Packets.IS_FLG)
        Public Event PLA_Received(ByVal PLA As Packets.IS_PLA)
        Public Event CCH_Received(ByVal CCH As Packets.IS_CCH)
        Public Event STA_Received(ByVal STA As Packets.IS_STA)
        Public Event MPE_Received()
        Public Event CLR_Received()
        Public Event REO_Received(ByVal REO As Packets.IS_REO)
        Public Event RES_Received(ByVal RES As Packets.IS_RES)
        Public Event REN_Received()
        Public Event RTP_Received(ByVal UNID As UInt32)
        Public Event AXC_Received()
        Public Event AXI_Received(ByVal AXI As Packets.IS_AXI)
        Public Event CPP_Received(ByVal CPP As Packets.IS_CPP)
        Public Event VTA_Received(ByVal UcidVoteAction As Byte)
        Public Event VTC_Received()
        Public Event VTN_Received(ByVal VTN As Packets.IS_VTN)
        Public Event MCI_Received(ByVal MCI As Packets.IS_MCI)
        Public Event NLP_Received(ByVal NLP As Packets.IS_NLP)
        Public Event MSO_Received(ByVal MSO As Packets.IS_MSO)
        Public Event III_Received(ByVal III As Packets.IS_III)
        Public Event REPLY_Received()

        Private Shared ReadOnly Dispatching As New Object
        Private ReadOnly _Settings As InSimSettings
        Private _Client As TcpClient
        Private _Closing As Boolean
        Private _State As InSimState = InSimState.Disconnected
        Private _Connector As SynchronizationContext

        Public Sub New(ByVal Settings As InSimSettings)
            _Settings = Settings
        End Sub

        Public ReadOnly Property State() As InSimState
            Get
                Return _State
            End Get
        End Property

        ''' <summary>
        ''' Connects to the game and starts the receive thread. Throws
        ''' UnableToConnectToInSimException when nothing accepts the connection.
        ''' </summary>
        Public Sub Connect()
            _Connector = SynchronizationContext.Current
            Open()
            Dim receiver As New Thread(AddressOf Receive)
            receiver.IsBackground = True
            receiver.Start()
        End Sub

        ''' <summary>
        ''' Says goodbye with TINY_CLOSE; ConnectionLost is not raised, and a reconnection under way
        ''' stops.
        ''' </summary>
        Public Sub Close()
            _Closing = True
            If _State = InSimState.Connected Then
                _State = InSimState.Disconnected
                Send(New Byte() {4, 3, 0, 2})
                _Client.Close()
            End If
        End Sub

        Public Sub Request_NCN_AllConnections(ByVal ReqI As Byte)
            RequestTiny(ReqI, 13)
        End Sub

        Public Sub Request_NPL_AllPlayers(ByVal ReqI As Byte)
            RequestTiny(ReqI, 14)
        End Sub

        Public Sub Request_ISM_MutliplayerInfo()
            RequestTiny(1, 10)
        End Sub

        Public Sub Request_RST_RaceStart()
            RequestTiny(1, 19)
        End Sub

        Private Sub RequestTiny(ByVal ReqI As Byte, ByVal SubT As Byte)
            If _State = InSimState.Connected Then
                Send(New Byte() {4, 3, ReqI, SubT})
            End If
        End Sub

        ''' <summary>Opens the TCP connection and introduces this program with IS_ISI.</summary>
        Private Sub Open()
            Try
                _Client = New TcpClient(_Settings.IP, _Settings.Port)
            Catch ex As SocketException
                Throw New UnableToConnectToInSimException()
            End Try
            Dim isi(43) As Byte
            isi(0) = 44
            isi(1) = 1
            isi(2) = 1
            BitConverter.GetBytes(_Settings.UDPPort).CopyTo(isi, 4)
            BitConverter.GetBytes(_Settings.InSimFlags).CopyTo(isi, 6)
            isi(9) = CByte(AscW(_Settings.Prefix))
            BitConverter.GetBytes(_Settings.Interval).CopyTo(isi, 10)
            System.Text.Encoding.UTF8.GetBytes(_Settings.Admin, 0, Math.Min(_Settings.Admin.Length, 15), isi, 12)
            System.Text.Encoding.UTF8.GetBytes(_Settings.Name, 0, Math.Min(_Settings.Name.Length, 15), isi, 28)
            Send(isi)
            _State = InSimState.Connected
        End Sub

        Private Sub Send(ByVal packet As Byte())
            _Client.GetStream().Write(packet, 0, packet.Length)
        End Sub

        Private Sub Receive()
            Do
                Dim packet As Byte() = ReadPacket()
                If packet IsNot Nothing Then
                    ' Form1 keeps its lists without locks, so the packets of all connections
                    ' are handed over one at a time. Form1 connects before its window exists,
                    ' when Mono's Invoke would run Form1's handlers again on this thread, without
                    ' end; so they run on the thread that connected.
                    SyncLock Dispatching
                        _Connector.Send(Sub(state) Dispatch(packet), Nothing)
                    End SyncLock
                ElseIf _Closing OrElse Not Reconnect() Then
                    Return
                End If
            Loop
        End Sub

        ''' <summary>Reads one whole packet by its Size byte; Nothing once the connection is gone.</summary>
        Private Function ReadPacket() As Byte()
            Try
                Dim stream As NetworkStream = _Client.GetStream()
                Dim size As Integer = stream.ReadByte()
                If size < 1 Then Return Nothing
                Dim packet(size - 1) As Byte
                packet(0) = CByte(size)
                Dim count As Integer = 1
                Do While count < size
                    Dim read As Integer = stream.Read(packet, count, size - count)
                    If read = 0 Then Return Nothing
                    count += read
                Loop
                Return packet
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException _
                                       OrElse TypeOf ex Is InvalidOperationException
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Raises ConnectionLost, then tries the settings' number of times, a second apart, to
        ''' connect again; raises Reconnected when one succeeds. Both are raised like the packets.
        ''' </summary>
        Private Function Reconnect() As Boolean
            _State = InSimState.Disconnected
            _Client.Close()
            SyncLock Dispatching
                _Connector.Send(Sub(state) RaiseEvent ConnectionLost(), Nothing)
            End SyncLock
            For attempt As Integer = 1 To _Settings.ReconnectTries
                Thread.Sleep(1000)
                If _Closing Then Return False
                Try
                    Open()
                    SyncLock Dispatching
                        If Not _Closing Then _Connector.Send(Sub(state) RaiseEvent Reconnected(), Nothing)
                    End SyncLock
                    Return True
                Catch ex As UnableToConnectToInSimException
                End Try
            Next
            Return False
        End Function

        Private Sub Dispatch(ByVal packet As Byte())
            Select Case packet(1)
                Case 2
                    ' The reply's bytes are not decoded, so the event always carries an empty
                    ' IS_VER.
                    RaiseEvent VER_Received(New Packets.IS_VER())
                Case 3
                    ' A TINY_NONE keep-alive is answered with the same.
                    If packet(3) = 0 Then Send(New Byte() {4, 3, 0, 0})
                Case 10
                    RaiseEvent ISM_Received(New Packets.IS_ISM(packet))
                Case 17
                    RaiseEvent RST_Received(New Packets.IS_RST(packet))
                Case 18
                    RaiseEvent NCN_Received(New Packets.IS_NCN(packet))
                Case 19
                    RaiseEvent CNL_Received(New Packets.IS_CNL(packet))
                Case 20
                    RaiseEvent CPR_Received(New Packets.IS_CPR(packet))
                Case 21
                    RaiseEvent NPL_Received(New Packets.IS_NPL(packet))
                Case 23
                    RaiseEvent PLL_Received(New Packets.IS_PLL(packet))
                Case 24
                    RaiseEvent LAP_Received(New Packets.IS_LAP(packet))
                Case 25
                    RaiseEvent SPX_Received(New Packets.IS_SPX(packet))
                Case 31
                    RaiseEvent TOC_Received(New Packets.IS_TOC(packet))
            End Select
        End Sub
    End Class
End Namespace
