' Stand-in for the racing game LFS, which is not on these machines and is not rebuilt. Its process
' is named LFS, as Form1 looks for. It serves InSim (TCP 127.0.0.1:29999) to any number of clients
' and sends OutGauge to 127.0.0.1:35555, with InSim 4's and OutGauge's layouts. Each line
' typed on standard input sends one packet, built from the values typed, and keeps the state that
' the InSim requests are answered from:
'   ncn UCID UName PName        cnl UCID               cpr UCID PName Plate
'   npl PLID UCID PName Car     pll PLID               toc PLID OldUCID NewUCID
'   lap LTime LapsDone          spx STime              rst Track
'   ism HostName                gauge Car Fuel Time    quit
Module Program

    Private ReadOnly Clients As New List(Of TcpClient)
    Private ReadOnly Connections As New Dictionary(Of Byte, Byte())
    Private ReadOnly Players As New Dictionary(Of Byte, Byte())
    Private Race As Byte()
    Private Host As Byte()

    Sub Main()
        Dim listener As New TcpListener(IPAddress.Loopback, 29999)
        listener.Start()
        Dim acceptor As New Thread(Sub() Accept(listener))
        acceptor.IsBackground = True
        acceptor.Start()
        Console.WriteLine("LFS stand-in: InSim on 29999, OutGauge to 127.0.0.1:35555. Type a command, or quit.")
        Dim line As String = Console.ReadLine()
        Do Until line Is Nothing OrElse line.Trim() = "quit"
            Try
                Command(line.Trim().Split(" "c))
            Catch ex As Exception When TypeOf ex Is IndexOutOfRangeException OrElse TypeOf ex Is InvalidCastException _
                                       OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is FormatException
                Console.WriteLine("?  " & line)
            End Try
            line = Console.ReadLine()
        Loop
        SyncLock Clients
            For Each client As TcpClient In Clients
                client.Close()
            Next
        End SyncLock
        listener.Stop()
    End Sub

    Private Sub Command(ByVal word As String())
        Dim p As Byte()
        Select Case word(0)
            Case "ncn"
                p = Packet(18, 56)
                p(3) = CByte(word(1))
                PutText(p, 4, 24, word(2))
                PutText(p, 28, 24, word(3))
                Connections(p(3)) = p
            Case "cnl"
                p = Packet(19, 8)
                p(3) = CByte(word(1))
                Connections.Remove(p(3))
            Case "cpr"
                p = Packet(20, 36)
                p(3) = CByte(word(1))
                PutText(p, 4, 24, word(2))
                PutText(p, 28, 8, word(3))
                If Connections.ContainsKey(p(3)) Then PutText(Connections(p(3)), 28, 24, word(2))
                For Each npl As Byte() In Players.Values
                    If npl(4) = p(3) Then
                        PutText(npl, 8, 24, word(2))
                        PutText(npl, 32, 8, word(3))
                    End If
                Next
            Case "npl"
                p = Packet(21, 76)
                p(3) = CByte(word(1))
                p(4) = CByte(word(2))
                PutText(p, 8, 24, word(3))
                PutText(p, 40, 4, word(4))
                Players(p(3)) = p
            Case "pll"
                p = Packet(23, 4)
                p(3) = CByte(word(1))
                Players.Remove(p(3))
            Case "toc"
                p = Packet(31, 8)
                p(3) = CByte(word(1))
                p(4) = CByte(word(2))
                p(5) = CByte(word(3))
                If Players.ContainsKey(p(3)) Then Players(p(3))(4) = p(5)
            Case "lap"
                p = Packet(24, 20)
                BitConverter.GetBytes(CUInt(word(1))).CopyTo(p, 4)
                BitConverter.GetBytes(CUShort(word(2))).CopyTo(p, 12)
            Case "spx"
                p = Packet(25, 16)
                BitConverter.GetBytes(CUInt(word(1))).CopyTo(p, 4)
            Case "rst"
                p = Packet(17, 28)
                PutText(p, 8, 6, word(1))
                Race = p
            Case "ism"
                p = Packet(10, 40)
                p(4) = 1
                PutText(p, 8, 32, String.Join(" ", word, 1, word.Length - 1))
                Host = p
            Case "gauge"
                ' Only time, car and fuel are filled in. The game fills every OutGauge field, such
                ' as speed and RPM, and those stay zero here.
                Dim gauge(91) As Byte
                BitConverter.GetBytes(CUInt(word(3))).CopyTo(gauge, 0)
                PutText(gauge, 4, 4, word(1))
                BitConverter.GetBytes(Single.Parse(word(2), CultureInfo.InvariantCulture)).CopyTo(gauge, 28)
                Using udp As New UdpClient()
                    udp.Send(gauge, gauge.Length, "127.0.0.1", 35555)
                End Using
                Return
            Case Else
                Console.WriteLine("?  " & String.Join(" ", word))
                Return
        End Select
        SyncLock Clients
            For Each client As TcpClient In Clients.ToArray()
                Send(client, p, 0)
            Next
        End SyncLock
    End Sub

    Private Sub Accept(ByVal listener As TcpListener)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            SyncLock Clients
                Clients.Add(client)
            End SyncLock
            Dim server As New Thread(Sub() Serve(client))
            server.IsBackground = True
            server.Start()
        Loop
    End Sub

    ''' <summary>Answers one InSim client's ISI and TINY requests until it closes.</summary>
    Private Sub Serve(ByVal client As TcpClient)
        Dim stream As NetworkStream = client.GetStream()
        Console.WriteLine("InSim client connected")
        Try
            Do
                Dim size As Integer = stream.ReadByte()
                If size < 1 Then Exit Do
                Dim data(size - 1) As Byte
                stream.ReadExactly(data, 1, size - 1)
                ' Only IS_ISI and IS_TINY are acted on, and any other packet a client sends is
                ' read and dropped. The game acts on many more types, such as IS_MST messages.
                If data(1) = 1 Then
                    Console.WriteLine("IS_ISI from " & Encoding.UTF8.GetString(data, 28, 16).TrimEnd(ChrW(0)) & ", prefix " & _
                                      ChrW(data(9)) & ", interval " & BitConverter.ToUInt16(data, 10) & ", flags " & BitConverter.ToUInt16(data, 6))
                    Dim ver As Byte() = Packet(2, 20)
                    ' The version text here is always "0.0", whereas the game reports its own
                    ' version string in IS_VER.
                    PutText(ver, 4, 8, "0.0")
                    PutText(ver, 12, 6, "S2")
                    ver(18) = 4
                    If data(2) <> 0 Then Send(client, ver, data(2))
                ElseIf data(1) = 3 Then
                    Console.WriteLine("IS_TINY request " & data(3))
                    Select Case data(3)
                        Case 2
                            Console.WriteLine("InSim client closed")
                            Exit Do
                        Case 3
                            Send(client, New Byte() {4, 3, 0, 4}, data(2))
                        Case 10
                            If Host IsNot Nothing Then Send(client, Host, data(2))
                        Case 13
                            For Each ncn As Byte() In Connections.Values
                                Send(client, ncn, data(2))
                            Next
                        Case 14
                            For Each npl As Byte() In Players.Values
                                Send(client, npl, data(2))
                            Next
                        Case 19
                            If Race IsNot Nothing Then Send(client, Race, data(2))
                    End Select
                End If
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
        End Try
        SyncLock Clients
            Clients.Remove(client)
        End SyncLock
        client.Close()
    End Sub

    Private Sub Send(ByVal client As TcpClient, ByVal p As Byte(), ByVal ReqI As Byte)
        Dim copy As Byte() = CType(p.Clone(), Byte())
        copy(2) = ReqI
        Try
            SyncLock client
                client.GetStream().Write(copy, 0, copy.Length)
            End SyncLock
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidOperationException
        End Try
    End Sub

    Private Function Packet(ByVal type As Byte, ByVal size As Byte) As Byte()
        Dim p(size - 1) As Byte
        p(0) = size
        p(1) = type
        Return p
    End Function

    ''' <summary>Writes text into a char[length] field, zero-padded.</summary>
    Private Sub PutText(ByVal p As Byte(), ByVal offset As Integer, ByVal length As Integer, ByVal text As String)
        Array.Clear(p, offset, length)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
        Array.Copy(bytes, 0, p, offset, Math.Min(bytes.Length, length))
    End Sub
End Module
