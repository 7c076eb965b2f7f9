' Windows form that collects live race data from the game's InSim and OutGauge feeds and turns it
' into one status line. Seven combo boxes each choose one item (car, track, host, speed, laps,
' laps done, time, fastest lap, or nothing) for one of seven slot strings, speedoutput2 through
' speedoutput8. Packet handlers and combo box changes refresh shared fields and rebuild slots with
' the same nine-way Select Case. They then call update_output, which joins the slots and passes
' them to WindowApi.SetMessengerStatus and the output label while the LFS process is running.
' Handlers raised on other threads first re-enter themselves on the UI thread through Invoke. The
' combo selections are stored as one comma-separated line in MSN_Settings.txt beside the
' executable; it is read at startup and written on save and on close.
Imports LFS_External

Namespace LFS_External_Client
Public Class Form1

    ''' <summary>
    ''' Created and set listening only in Form1_Load, and only when the LFS process was found at
    ''' that moment; otherwise it stays Nothing for the life of the form.
    ''' </summary>
    Private OutGauge As LFS_External.OutGauge.OutGaugeInterface

    ''' <summary>
    ''' Built by Start from _InSimSettings. Form1_Load calls Start again when this interface is not
    ''' Connected, which replaces the reference with a fresh interface and attaches a new set of
    ''' handlers to it.
    ''' </summary>
    Private _InSim As InSim.InSimInterface
    ''' <summary>
    ''' Connects to InSim on the local loopback address at port 29999. The Or merges the two InSim
    ''' flags into one value. The remaining arguments, including the "!"c character, go to the
    ''' library unchanged.
    ''' </summary>
    Private _InSimSettings As New InSim.InSimSettings("127.0.0.1", 29999, Nothing, InSim.Flags.InSimFlags.ISF_MSO_COLS Or _
                                                      InSim.Flags.InSimFlags.ISF_MCI, "!"c, 500, "", "MSNStat", 5)
    ''' <summary>
    ''' Connection entries keyed by UNID (the packet's UCID). NCN packets add entries, CNL packets
    ''' remove them and CPR packets rename them.
    ''' </summary>
    Private Connections As New List(Of ClientDetails)
    ''' <summary>
    ''' Player entries keyed by PLID. NPL packets add or refresh entries, PLL removes them, TOC
    ''' moves them to a new UCID and CPR renames them.
    ''' </summary>
    Private Vehicles As New List(Of NewPlayerInfo)
    ''' <summary>
    ''' These display values are declared As Object so one field can hold a number at one time and
    ''' text such as "NA" at another. String building with &amp; and the equality test in
    ''' OutGaugeData rely on late binding.
    ''' </summary>
    Dim character As Object
    Dim Speed As Object
    Dim Lap As Object
    Dim laps As Object
    Dim LapTime As Object
    Dim FastestLap As Object
    Dim Torque As Object
    Dim Gear As Object
    Dim FuelLeft As Object
    ''' <summary>
    ''' hostName is written only by IS_ISM and trackName only by IS_RST. Until those packets arrive,
    ''' both are Nothing, and a Track or Host slot shows just its label.
    ''' </summary>
    Dim hostName As String
    Dim trackName As String
    ''' <summary>
    ''' Refreshed by LFSCheck at load and on each Timer1 tick. update_output reads it to decide
    ''' between pushing the status and showing "LFS not detected.".
    ''' </summary>
    Dim lfsRunning As Boolean = False
    ''' <summary>
    ''' Written by OutGaugeData from Data.Time, but it is not one of the seven strings that
    ''' update_output receives.
    ''' </summary>
    Dim speedoutput1 As String
    ''' <summary>
    ''' speedoutput2 through speedoutput8 belong to combobox1 through combobox7 in that order, and
    ''' update_output joins them in that same order.
    ''' </summary>
    Dim speedoutput2 As String
    Dim speedoutput3 As String
    Dim speedoutput4 As String
    Dim speedoutput5 As String
    Dim speedoutput6 As String
    Dim speedoutput7 As String
    Dim speedoutput8 As String
    Dim pos As String
    Dim sectorC As String
    Dim sectorT As String
    ''' <summary>
    ''' Holds 51 entries, indexes 0 to 50. GetFileContents fills it from the settings file and reads
    ''' only line(0) afterwards.
    ''' </summary>
    Dim line(50) As String
    Dim cntrArray As Integer
    Dim fullPath As String
    Private displayMsg As String
    Private RPM As Long

    ''' <summary>
    ''' InitializeComponent has to run first so the combo boxes and labels exist before any handler
    ''' touches them. Start then connects InSim before Form1_Load runs.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Start()
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' The order matters here: InSim is closed first, then the selections are saved. The
        ' closing status call follows, and End finally stops the whole process at once, so nothing
        ' after it runs.
        Me._InSim.Close()
        Call SaveTextToFile(Application.StartupPath & "\MSN_Settings.txt")
        ' update_output makes the same call with the joined slot text and True. Here every text
        ' argument is empty and the last argument is False.
        WindowApi.SetMessengerStatus("!carinfo", String.Empty, String.Empty, String.Empty, Nothing, "!carinfo", False)
        End
    End Sub

    ''' <summary>
    ''' Creates the InSim interface, wires its events and connects. Each known library exception is
    ''' shown in a message box, except an unreachable InSim, which returns silently so the form
    ''' still opens without a connection.
    ''' </summary>
    Private Sub Start()
        Try
            Me._InSim = New InSim.InSimInterface(Me._InSimSettings)
            ' Handlers are attached before Connect so that packets arriving as soon as the link is
            ' up already reach them.
            AddHandler Me._InSim.ConnectionLost, AddressOf IS_ConnectionLost
            AddHandler Me._InSim.Reconnected, AddressOf IS_Reconnected
            InitializeInSimListeners()

            Me._InSim.Connect()

        Catch ex As LFS_External.InvalidConfigurationException
            MessageBox.Show(ex.Message)
        Catch ex As LFS_External.UnableToConnectToInSimException
            ' A failed connection shows no message. The Finally block still runs, but the state
            ' check there keeps the requests from being sent.
            Return
        Catch ex As LFS_External.AdminPasswordDoesNotMatchException
            MessageBox.Show(ex.Message)
        Catch ex As LFS_External.UDPListenPortAlreadyInUseException
            MessageBox.Show(ex.Message)
        Catch ex As LFS_External.AutoReconnectFailedException
            MessageBox.Show(ex.Message)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            ' Finally runs on every path, including the Return above. The request calls below go
            ' out only when the interface reports Connected, and each passes 255 to the library.
            If (Me._InSim.State = InSim.InSimInterface.InSimState.Connected) Then
                Me._InSim.Request_NCN_AllConnections(255)
                Me._InSim.Request_NPL_AllPlayers(255)
            End If
        End Try
    End Sub

    Private Sub IS_ConnectionLost()
        MessageBox.Show("Connection to LFS InSim has been lost!")
    End Sub

    Private Sub IS_Reconnected()
        MessageBox.Show("Reconnection to InSim was successful!")
    End Sub

    Private Sub InitializeInSimListeners()
        AddHandler Me._InSim.NCN_Received, AddressOf IS_NCN
        AddHandler Me._InSim.CNL_Received, AddressOf IS_CNL
        AddHandler Me._InSim.CPR_Received, AddressOf IS_CPR
        AddHandler Me._InSim.PFL_Received, AddressOf IS_PFL
        AddHandler Me._InSim.PLP_Received, AddressOf IS_PLP
        AddHandler Me._InSim.NPL_Received, AddressOf IS_NPL
        AddHandler Me._InSim.LAP_Received, AddressOf IS_LAP
        AddHandler Me._InSim.TOC_Received, AddressOf IS_TOC
        AddHandler Me._InSim.FIN_Received, AddressOf IS_FIN
        AddHandler Me._InSim.CRS_Received, AddressOf IS_CRS
        AddHandler Me._InSim.PIT_Received, AddressOf IS_PIT
        AddHandler Me._InSim.PSF_Received, AddressOf IS_PSF
        AddHandler Me._InSim.AXO_Received, AddressOf IS_AXO
        AddHandler Me._InSim.PLL_Received, AddressOf IS_PLL
        AddHandler Me._InSim.BFN_Received, AddressOf IS_BFN
        AddHandler Me._InSim.BTC_Received, AddressOf IS_BTC
        AddHandler Me._InSim.BTT_Received, AddressOf IS_BTT
        AddHandler Me._InSim.PEN_Received, AddressOf IS_PEN
        AddHandler Me._InSim.FLG_Received, AddressOf IS_FLG
        AddHandler Me._InSim.PLA_Received, AddressOf IS_PLA
        AddHandler Me._InSim.SPX_Received, AddressOf IS_SPX
        AddHandler Me._InSim.CCH_Received, AddressOf IS_CCH
        AddHandler Me._InSim.STA_Received, AddressOf IS_STA
        AddHandler Me._InSim.ISM_Received, AddressOf IS_ISM
        AddHandler Me._InSim.MPE_Received, AddressOf IS_MPE
        AddHandler Me._InSim.CLR_Received, AddressOf IS_CLR
        AddHandler Me._InSim.REO_Received, AddressOf IS_REO
        AddHandler Me._InSim.RST_Received, AddressOf IS_RST
        AddHandler Me._InSim.RES_Received, AddressOf IS_RES
        AddHandler Me._InSim.REN_Received, AddressOf IS_REN
        AddHandler Me._InSim.RTP_Received, AddressOf IS_RTP
        AddHandler Me._InSim.AXC_Received, AddressOf IS_AXC
        AddHandler Me._InSim.AXI_Received, AddressOf IS_AXI
        AddHandler Me._InSim.CPP_Received, AddressOf IS_CPP
        AddHandler Me._InSim.VTA_Received, AddressOf IS_VTA
        AddHandler Me._InSim.VTC_Received, AddressOf IS_VTC
        AddHandler Me._InSim.VTN_Received, AddressOf IS_VTN
        AddHandler Me._InSim.MCI_Received, AddressOf IS_MCI
        AddHandler Me._InSim.NLP_Received, AddressOf IS_NLP
        AddHandler Me._InSim.MSO_Received, AddressOf IS_MSO
        AddHandler Me._InSim.III_Received, AddressOf IS_III
        AddHandler Me._InSim.VER_Received, AddressOf IS_VER
        AddHandler Me._InSim.REPLY_Received, AddressOf IS_REPLY
    End Sub

    'Keeps an updated list of UNIDs (UCIDs) with its corresponding information
    'List of Integer >>> UNID
    '                >>> U_Name
    '                >>> P_Name
    '                >>> Admin
    '                >>> Flags
    '
    Private Sub RemoveConnectionTracker(ByVal UCID As Byte)
        ' Scans the whole list and keeps the last entry whose UNID matches. The list then removes
        ' that one entry, so at most one entry goes per call, even if several share the UCID.
        Dim connectiontoberemoved As ClientDetails = New ClientDetails
        Dim _ConnectionTracker As ClientDetails
        For Each _ConnectionTracker In Me.Connections
            If UCID = _ConnectionTracker.UNID Then
                connectiontoberemoved = _ConnectionTracker
            End If
        Next
        Me.Connections.Remove(connectiontoberemoved)
    End Sub

    Private Sub AddConnectionTracker(ByVal NCN As Packets.IS_NCN)
        ' A UCID that is already present is skipped, not refreshed. A repeated NCN therefore
        ' leaves the stored names, Admin and Flags as they were; only CPR changes P_Name
        ' afterwards.
        Dim existingtracker As Boolean = False
        Dim _ConnectionTracker As ClientDetails
        For Each _ConnectionTracker In Me.Connections
            If _ConnectionTracker.UNID = NCN.UCID Then
                existingtracker = True
            End If
        Next
        If existingtracker = False Then
            Dim newConnectionTracker As New ClientDetails
            newConnectionTracker.UNID = NCN.UCID
            newConnectionTracker.U_Name = NCN.UName
            newConnectionTracker.P_Name = NCN.PName
            newConnectionTracker.Admin = NCN.Admin
            newConnectionTracker.Flags = NCN.Flags
            Me.Connections.Add(newConnectionTracker)
        End If
    End Sub

    Private Sub RemoveVehicleTracker(ByVal PLID As Byte)
        Dim vehicleToRemove As New NewPlayerInfo
        Dim _VehicleTracker As NewPlayerInfo
        For Each _VehicleTracker In Vehicles
            If PLID = _VehicleTracker.PLID Then
                vehicleToRemove = _VehicleTracker
            End If
        Next
        Vehicles.Remove(vehicleToRemove)
    End Sub

    'Keeps an updated list of vehicles (PLIDs) with its corresponding information 
    'List of Integer >>> Vehicle's PLID
    '                >>> Modified Mass
    '                >>> Flags
    '                >>> ...Vehicle Name
    '                >>> ...Player Type
    '                >>> ...Plate
    Private Function UpdateVehicleTracker(ByVal NPL As Packets.IS_NPL) As Boolean
        ' Returns True when an entry with the same PLID was found and refreshed in place, and
        ' False when a new entry was added. The refresh leaves PLID, UNID and PName untouched;
        ' IS_TOC and IS_CPR change those.
        Dim vt As NewPlayerInfo
        Dim existingtrackerfound As Boolean = False
        For Each vt In Vehicles
            If vt.PLID = NPL.PLID Then
                vt.H_MASS = NPL.H_Mass
                vt.CName = NPL.CName
                vt.Flags = NPL.Flags
                vt.Pass = NPL.Pass
                vt.Plate = NPL.Plate
                vt.PType = NPL.PType
                vt.SName = NPL.SName
                vt.tyre_FL = NPL.Tyre_FL
                vt.tyre_FR = NPL.Tyre_FR
                vt.tyre_RL = NPL.Tyre_RL
                vt.tyre_RR = NPL.Tyre_RR
                vt.H_TRes = NPL.H_TRes
                Return True
            End If
        Next
        ' Reaching this line means no match was found, because a match returns inside the loop.
        ' The flag is never set to True, so this branch always runs here.
        If existingtrackerfound = False Then
            Dim newVehicle As New NewPlayerInfo
            newVehicle.H_MASS = NPL.H_Mass
            newVehicle.CName = NPL.CName
            newVehicle.Flags = NPL.Flags
            newVehicle.Pass = NPL.Pass
            newVehicle.Plate = NPL.Plate
            newVehicle.PLID = NPL.PLID
            newVehicle.UNID = NPL.UCID
            newVehicle.PName = NPL.PName
            newVehicle.PType = NPL.PType
            newVehicle.SName = NPL.SName
            newVehicle.tyre_FL = NPL.Tyre_FL
            newVehicle.tyre_FR = NPL.Tyre_FR
            newVehicle.tyre_RL = NPL.Tyre_RL
            newVehicle.tyre_RR = NPL.Tyre_RR
            newVehicle.H_TRes = NPL.H_TRes
            Me.Vehicles.Add(newVehicle)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Linear search that returns the list position of the first connection whose UNID matches.
    ''' Callers must check for -1 before indexing Connections with the result.
    ''' </summary>
    Function GetConnIdx(ByVal UNID As Integer) As Integer
        For i As Integer = 0 To Me.Connections.Count - 1
            If Me.Connections(i).UNID = UNID Then
                Return i
            End If
        Next
        ' When no entry matches, the result is -1.
        Return -1
    End Function

    ''' <summary>
    ''' Same search over Vehicles by PLID. IS_TOC relies on its -1 result to ignore players it has
    ''' not tracked.
    ''' </summary>
    Function GetPlyIdx(ByVal PLID As Integer) As Integer
        For i As Integer = 0 To Me.Vehicles.Count - 1
            If Me.Vehicles(i).PLID = PLID Then
                Return i
            End If
        Next
        ' When no entry matches, the result is -1.
        Return -1
    End Function

    ''' <summary>
    ''' Only moves the packet to the UI thread. When already there, the message is not used.
    ''' </summary>
    Private Sub IS_MSO(ByVal MSO As Packets.IS_MSO)
        If Me.InvokeRequired() Then
            Me.Invoke(New MsoHandler(AddressOf IS_MSO), New Object() {MSO})
        End If
    End Sub

    ''' <summary>
    ''' Connection add handler. It depends on the ISF_MSO_COLS/ISF_MCI connection and the Start
    ''' request to report connections that already exist.
    ''' </summary>
    Private Sub IS_NCN(ByVal NCN As Packets.IS_NCN)
        Call AddConnectionTracker(NCN)
    End Sub

    Private Sub IS_CNL(ByVal CNL As Packets.IS_CNL)
        Call RemoveConnectionTracker(CNL.UCID)
    End Sub

    ''' <summary>
    ''' Updates every matching entry, not just the first: each connection with this UCID gets the
    ''' new player name, and each vehicle owned by that UCID gets the new name and plate.
    ''' </summary>
    Private Sub IS_CPR(ByVal CPR As Packets.IS_CPR)
        Dim cn As ClientDetails
        Dim vt As NewPlayerInfo
        For Each cn In Me.Connections
            If cn.UNID = CPR.UCID Then
                cn.P_Name = CPR.PName
            End If
        Next
        For Each vt In Me.Vehicles
            If vt.UNID = CPR.UCID Then
                vt.PName = CPR.PName
                vt.Plate = CPR.Plate
            End If
        Next
    End Sub

    Private Sub IS_TOC(ByVal TOC As Packets.IS_TOC)
        ' Ignores a PLID that is not tracked. Otherwise it moves the player to NewUCID; the PLID
        ' itself does not change, so the PLID assignment writes back the same value.
        If GetPlyIdx(TOC.PLID) = -1 Then Return
        Me.Vehicles(GetPlyIdx(TOC.PLID)).UNID = TOC.NewUCID
        Me.Vehicles(GetPlyIdx(TOC.PLID)).PLID = TOC.PLID
    End Sub

    Private Sub IS_PLL(ByVal PLL As Packets.IS_PLL)
        ' Player leave: drops the vehicle entry for this PLID through RemoveVehicleTracker.
        RemoveVehicleTracker(PLL.PLID)
    End Sub

    ''' <summary>
    ''' This handler and the other empty ones below are still registered in
    ''' InitializeInSimListeners, so their packets are received and discarded.
    ''' </summary>
    Private Sub IS_PFL(ByVal PFL As Packets.IS_PFL)

    End Sub

    Private Sub IS_PLP(ByVal PLP As Packets.IS_PLP)

    End Sub

    Private Sub IS_NPL(ByVal NPL As Packets.IS_NPL)
        Call UpdateVehicleTracker(NPL)
    End Sub

    ''' <summary>
    ''' Runs once per completed lap. It updates the lap fields and two labels, rebuilds all seven
    ''' slots, asks for fresh multiplayer info and pushes the result.
    ''' </summary>
    Private Sub IS_LAP(ByVal LapPacket As Packets.IS_LAP)
        If Me.InvokeRequired() Then
            Me.Invoke(New LapHandler(AddressOf IS_LAP), New Object() {LapPacket})
        Else
            ' Example: LapsDone = 3 gives laps = 4 and Lap = 3, so the labels read "Lap Completed:
            ' 3" and "Current Lap: 4".
            laps = LapPacket.LapsDone + 1
            Lap = LapPacket.LapsDone
            ' FastestLap is overwritten with this packet's LTime, formatted by Milli2HMS, on every
            ' lap. No comparison with an earlier value is made here.
            FastestLap = Milli2HMS(LapPacket.LTime)
            ' Each label helper also sends an ISM request and pushes output, using the slot
            ' strings as they were before the rebuild below. One lap therefore sends three ISM
            ' requests and three status pushes.
            update_lblscreen2("Lap Completed: " & LapPacket.LapsDone)
            update_lblscreen1("Current Lap: " & LapPacket.LapsDone + 1)
            ' Clears the running time shown by a Time slot until the next split packet sets it
            ' again.
            LapTime = "NA"
            ' The same mapping is repeated for each combo box: 0 empty, 1 car, 2 track, 3 host, 4
            ' speed, 5 Lap, 6 laps, 7 time, 8 fastest lap. SelectedIndex -1, when nothing is
            ' chosen, matches no case and leaves that slot's previous text unchanged.
            Select Case combobox1.SelectedIndex
                Case 0
                    speedoutput2 = String.Empty
                Case 1
                    speedoutput2 = "Character: " & character
                Case 2
                    speedoutput2 = "Track: " & trackName
                Case 3
                    speedoutput2 = "Host: " & hostName
                Case 4
                    speedoutput2 = "Speed: " & Speed & "mph"
                Case 5
                    speedoutput2 = "Laps: " & Lap
                Case 6
                    speedoutput2 = "Laps Done: " & laps
                Case 7
                    speedoutput2 = "Time: " & LapTime
                Case 8
                    speedoutput2 = "Fastest Lap: " & FastestLap
            End Select

            Select Case combobox2.SelectedIndex
                Case 0
                    speedoutput3 = String.Empty
                Case 1
                    speedoutput3 = "Character: " & character
                Case 2
                    speedoutput3 = "Track: " & trackName
                Case 3
                    speedoutput3 = "Host: " & hostName
                Case 4
                    speedoutput3 = "Speed: " & Speed & "mph"
                Case 5
                    speedoutput3 = "Laps: " & Lap
                Case 6
                    speedoutput3 = "Laps Done: " & laps
                Case 7
                    speedoutput3 = "Time: " & LapTime
                Case 8
                    speedoutput3 = "Fastest Lap: " & FastestLap
            End Select

            Select Case combobox3.SelectedIndex
                Case 0
                    speedoutput4 = String.Empty
                Case 1
                    speedoutput4 = "Character: " & character
                Case 2
                    speedoutput4 = "Track: " & trackName
                Case 3
                    speedoutput4 = "Host: " & hostName
                Case 4
                    speedoutput4 = "Speed: " & Speed & "mph"
                Case 5
                    speedoutput4 = "Laps: " & Lap
                Case 6
                    speedoutput4 = "Laps Done: " & laps
                Case 7
                    speedoutput4 = "Time: " & LapTime
                Case 8
                    speedoutput4 = "Fastest Lap: " & FastestLap
            End Select

            Select Case combobox4.SelectedIndex
                Case 0
                    speedoutput5 = String.Empty
                Case 1
                    speedoutput5 = "Character: " & character
                Case 2
                    speedoutput5 = "Track: " & trackName
                Case 3
                    speedoutput5 = "Host: " & hostName
                Case 4
                    speedoutput5 = "Speed: " & Speed & "mph"
                Case 5
                    speedoutput5 = "Laps: " & Lap
                Case 6
                    speedoutput5 = "Laps Done: " & laps
                Case 7
                    speedoutput5 = "Time: " & LapTime
                Case 8
                    speedoutput5 = "Fastest Lap: " & FastestLap
            End Select

            Select Case combobox5.SelectedIndex
                Case 0
                    speedoutput6 = String.Empty
                Case 1
                    speedoutput6 = "Character: " & character
                Case 2
                    speedoutput6 = "Track: " & trackName
                Case 3
                    speedoutput6 = "Host: " & hostName
                Case 4
                    speedoutput6 = "Speed: " & Speed & "mph"
                Case 5
                    speedoutput6 = "Laps: " & Lap
                Case 6
                    speedoutput6 = "Laps Done: " & laps
                Case 7
                    speedoutput6 = "Time: " & LapTime
                Case 8
                    speedoutput6 = "Fastest Lap: " & FastestLap
            End Select

            Select Case combobox6.SelectedIndex
                Case 0
                    speedoutput7 = String.Empty
                Case 1
                    speedoutput7 = "Character: " & character
                Case 2
                    speedoutput7 = "Track: " & trackName
                Case 3
                    speedoutput7 = "Host: " & hostName
                Case 4
                    speedoutput7 = "Speed: " & Speed & "mph"
                Case 5
                    speedoutput7 = "Laps: " & Lap
                Case 6
                    speedoutput7 = "Laps Done: " & laps
                Case 7
                    speedoutput7 = "Time: " & LapTime
                Case 8
                    speedoutput7 = "Fastest Lap: " & FastestLap
            End Select

            Select Case combobox7.SelectedIndex
                Case 0
                    speedoutput8 = String.Empty
                Case 1
                    speedoutput8 = "Character: " & character
                Case 2
                    speedoutput8 = "Track: " & trackName
                Case 3
                    speedoutput8 = "Host: " & hostName
                Case 4
                    speedoutput8 = "Speed: " & Speed & "mph"
                Case 5
                    speedoutput8 = "Laps: " & Lap
                Case 6
                    speedoutput8 = "Laps Done: " & laps
                Case 7
                    speedoutput8 = "Time: " & LapTime
                Case 8
                    speedoutput8 = "Fastest Lap: " & FastestLap
            End Select
            ' The ISM reply refreshes hostName in IS_ISM only after it arrives. Until the
            ' next rebuild, the "Host" slot built above keeps the earlier value.
            Me._InSim.Request_ISM_MutliplayerInfo()
            ' The slots are passed in combo box order, and update_output marshals to the UI thread
            ' by itself if it has to.
            Call update_output(speedoutput2, speedoutput3, speedoutput4, speedoutput5, speedoutput6, speedoutput7, speedoutput8)
        End If
    End Sub

    ''' <summary>
    ''' Sets Label6 on the UI thread, then requests ISM info and pushes the current slots without
    ''' rebuilding them. The helpers for Label5, Label2 and Label4 below follow the same pattern.
    ''' </summary>
    Private Sub update_lblscreen1(ByVal text As String)
        If Me.InvokeRequired() Then
            Me.Invoke(New LblScreen1Handler(AddressOf update_lblscreen1), New Object() {text})
        Else
            Me.Label6.Text = text
            Me._InSim.Request_ISM_MutliplayerInfo()
            Call update_output(speedoutput2, speedoutput3, speedoutput4, speedoutput5, speedoutput6, speedoutput7, speedoutput8)
        End If
    End Sub

    Private Sub update_lblscreen2(ByVal text As String)
        If Me.InvokeRequired() Then
            Me.Invoke(New LblScreen2Handler(AddressOf update_lblscreen2), New Object() {text})
        Else
            Me.Label5.Text = text
            Me._InSim.Request_ISM_MutliplayerInfo()
            Call update_output(speedoutput2, speedoutput3, speedoutput4, speedoutput5, speedoutput6, speedoutput7, speedoutput8)
        End If
    End Sub

    ''' <summary>
    ''' IS_SPX calls this before rebuilding its slots, so the label shows the new time before the
    ''' pushed status does.
    ''' </summary>
    Private Sub update_lblscreen3(ByVal text As String)
        If Me.InvokeRequired() Then
            Me.Invoke(New LblScreen3Handler(AddressOf update_lblscreen3), New Object() {text})
        Else
            Me.Label2.Text = text
            Me._InSim.Request_ISM_MutliplayerInfo()
            Call update_output(speedoutput2, speedoutput3, speedoutput4, speedoutput5, speedoutput6, speedoutput7, speedoutput8)
        End If
    End Sub

    Private Sub update_lblscreen4(ByVal text As String)
        If Me.InvokeRequired() Then
            Me.Invoke(New LblScreen4Handler(AddressOf update_lblscreen4), New Object() {text})
        Else
            Me.Label4.Text = text
            Me._InSim.Request_ISM_MutliplayerInfo()
            Call update_output(speedoutput2, speedoutput3, speedoutput4, speedoutput5, speedoutput6, speedoutput7, speedoutput8)
        End If
    End Sub

    ''' <summary>
    ''' Race finish, crash, pit and penalty-style packets from here on are all accepted with empty
    ''' bodies.
    ''' </summary>
    Private Sub IS_FIN(ByVal FIN As Packets.IS_FIN)

    End Sub

    Private Sub IS_CRS(ByVal CRS As Packets.IS_CRS)

    End Sub

    Private Sub IS_PIT(ByVal PIT As Packets.IS_PIT)

    End Sub

    Private Sub IS_PSF(ByVal PSF As Packets.IS_PSF)

    End Sub

    Private Sub IS_AXO(ByVal AXO As Packets.IS_AXO)

    End Sub

    Private Sub IS_BFN(ByVal BFN As Packets.IS_BFN)

    End Sub

    Private Sub IS_BTC(ByVal BTC As Packets.IS_BTC)

    End Sub

    Private Sub IS_BTT(ByVal BTT As Packets.IS_BTT)

    End Sub

    Private Sub IS_PEN(ByVal PEN As Packets.IS_PEN)

    End Sub

    Private Sub IS_FLG(ByVal FLG As Packets.IS_FLG)

    End Sub

    Private Sub IS_PLA(ByVal PLA As Packets.IS_PLA)

    End Sub

    ''' <summary>
    ''' Runs for each split time. It formats STime into LapTime, shows it on Label2, rebuilds all
    ''' seven slots with the new time and pushes them.
    ''' </summary>
    Private Sub IS_SPX(ByVal SPX As Packets.IS_SPX)
        If Me.InvokeRequired() Then
            Me.Invoke(New SpxHandler(AddressOf IS_SPX), New Object() {SPX})
        Else
            ' Example: an STime of 83456 gives LapTime "1:23:45", and a Time slot then reads
            ' "Time: 1:23:45".
            LapTime = Milli2HMS(SPX.STime)
            update_lblscreen3("Time: " & LapTime)
            Select Case combobox1.SelectedIndex
                Case 0
                    speedoutput2 = String.Empty
                Case 1
                    speedoutput2 = "Character: " & character
                Case 2
                    speedoutput2 = "Track: " & trackName
                Case 3
                    speedoutput2 = "Host: " & hostName
                Case 4
                    speedoutput2 = "Speed: " & Speed & "mph"
                Case 5
                    speedoutput2 = "Laps: " & Lap
                Case 6
                    speedoutput2 = "Laps Done: " & laps
                Case 7
                    speedoutput2 = "Time: " & LapTime
                Case 8
                    speedoutput2 = "Fastest Lap: " & FastestLap
            End Select

            Select Case combobox2.SelectedIndex
                Case 0
                    speedoutput3 = String.Empty
                Case 1
                    speedoutput3 = "Character: " & character
                Case 2
                    speedoutput3 = "Track: " & trackName
                Case 3
                    speedoutput3 = "Host: " & hostName
                Case 4
                    speedoutput3 = "Speed: " & Speed & "mph"
                Case 5
                    speedoutput3 = "Laps: " & Lap
                Case 6
                    speedoutput3 = "Laps Done: " & laps
                Case 7
                    speedoutput3 = "Time: " & LapTime
                Case 8
                    speedoutput3 = "Fastest Lap: " & FastestLap
            End Select

            Select Case combobox3.SelectedIndex
                Case 0
                    speedoutput4 = String.Empty
                Case 1
                    speedoutput4 = "Character: " & character
                Case 2
                    speedoutput4 = "Track: " & trackName
                Case 3
                    speedoutput4 = "Host: " & hostName
                Case 4
                    speedoutput4 = "Speed: " & Speed & "mph"
                Case 5
                    speedoutput4 = "Laps: " & Lap
                Case 6
                    speedoutput4 = "Laps Done: " & laps
                Case 7
                    speedoutput4 = "Time: " & LapTime
                Case 8
                    speedoutput4 = "Fastest Lap: " & FastestLap
            End Select

            Select Case combobox4.SelectedIndex
                Case 0
                    speedoutput5 = String.Empty
                Case 1
                    speedoutput5 = "Character: " & character
                Case 2
                    speedoutput5 = "Track: " & trackName
                Case 3
                    speedoutput5 = "Host: " & hostName
                Case 4
                    speedoutput5 = "Speed: " & Speed & "mph"
                Case 5
                    speedoutput5 = "Laps: " & Lap
                Case 6
                    speedoutput5 = "Laps Done: " & laps
                Case 7
                    speedoutput5 = "Time: " & LapTime
                Case 8
                    speedoutput5 = "Fastest Lap: " & FastestLap
            End Select

            Select Case combobox5.SelectedIndex
                Case 0
                    speedoutput6 = String.Empty
                Case 1
                    speedoutput6 = "Character: " & character
                Case 2
                    speedoutput6 = "Track: " & trackName
                Case 3
                    speedoutput6 = "Host: " & hostName
                Case 4
                    speedoutput6 = "Speed: " & Speed & "mph"
                Case 5
                    speedoutput6 = "Laps: " & Lap
                Case 6
                    speedoutput6 = "Laps Done: " & laps
                Case 7
                    speedoutput6 = "Time: " & LapTime
                Case 8
                    speedoutput6 = "Fastest Lap: " & FastestLap
            End Select

            Select Case combobox6.SelectedIndex
                Case 0
                    speedoutput7 = String.Empty
                Case 1
                    speedoutput7 = "Character: " & character
                Case 2
                    speedoutput7 = "Track: " & trackName
                Case 3
                    speedoutput7 = "Host: " & hostName
                Case 4
                    speedoutput7 = "Speed: " & Speed & "mph"
                Case 5
                    speedoutput7 = "Laps: " & Lap
                Case 6
                    speedoutput7 = "Laps Done: " & laps
                Case 7
                    speedoutput7 = "Time: " & LapTime
                Case 8
                    speedoutput7 = "Fastest Lap: " & FastestLap
            End Select

            Select Case combobox7.SelectedIndex
                Case 0
                    speedoutput8 = String.Empty
                Case 1
                    speedoutput8 = "Character: " & character
                Case 2
                    speedoutput8 = "Track: " & trackName
                Case 3
                    speedoutput8 = "Host: " & hostName
                Case 4
                    speedoutput8 = "Speed: " & Speed & "mph"
                Case 5
                    speedoutput8 = "Laps: " & Lap
                Case 6
                    speedoutput8 = "Laps Done: " & laps
                Case 7
                    speedoutput8 = "Time: " & LapTime
                Case 8
                    speedoutput8 = "Fastest Lap: " & FastestLap
            End Select
            ' The output is pushed twice per split: once inside update_lblscreen3 with the old
            ' slots, and again here with the rebuilt ones.
            Me._InSim.Request_ISM_MutliplayerInfo()
            Call update_output(speedoutput2, speedoutput3, speedoutput4, speedoutput5, speedoutput6, speedoutput7, speedoutput8)
        End If
    End Sub

    Function Milli2HMS(ByVal lngTimeInMilliSeconds As Long) As String
        ' Converts a time value in milliseconds into minutes:seconds:hundredths

        Dim lngHours As Long
        Dim lngMilliSeconds As Long
        Dim lngRemainder As Long
        Dim lngMinutes As Long
        Dim lngSeconds As Long
        Dim lngSecondsRemainder As Long
        Dim strTemp As String

        ' Worked example for 83456 ms: hours 0, remainder 83456, minutes 1, seconds remainder
        ' 23456, seconds 23.
        lngHours = lngTimeInMilliSeconds \ 3600000
        lngRemainder = lngTimeInMilliSeconds Mod 3600000
        lngMinutes = lngRemainder \ 60000
        lngSecondsRemainder = lngRemainder Mod 60000
        lngSeconds = lngSecondsRemainder \ 1000

        strTemp = CStr(lngTimeInMilliSeconds)
        ' The hundredths come from the decimal text, not from arithmetic: for "83456",
        ' Substring(2, 2) takes "45". The value needs at least three digits, or the start index
        ' falls below zero and Substring throws.
        lngMilliSeconds = CLng(strTemp.Substring(strTemp.Length - 3, 2))

        Dim strHours As String = Format(lngHours, "0")
        Dim strMilliSeconds As String
        Dim strMinutes As String = Format(lngMinutes, "0")
        Dim strSeconds As String = Format(lngSeconds, "0")
        strMilliSeconds = Format(lngMilliSeconds, "0")

        Dim strTotal As String

        ' Hours are worked out but never placed in the text, and no field is zero-padded. For
        ' example, 3661000 ms gives "1:1:00", and 61005 ms also gives "1:1:00".
        strTotal = strMinutes & ":" & strSeconds & ":" & strMilliSeconds

        Milli2HMS = strTotal
    End Function 'Milli2HMS

    Private Sub IS_CCH(ByVal CCH As Packets.IS_CCH)

    End Sub

    Private Sub IS_STA(ByVal STA As Packets.IS_STA)

    End Sub

    ''' <summary>
    ''' Sets hostName from an ISM reply. The Host field's string form decides between "Offline" and
    ''' the cleaned host name.
    ''' </summary>
    Private Sub IS_ISM(ByVal ISM As Packets.IS_ISM)
        ' Replace is case-sensitive and removes every occurrence, so only these exact spellings
        ' are stripped from HName. What remains becomes hostName, which the "Host" slot
        ' shows.
        If ISM.Host.ToString.Length < 1 Then
            hostName = "Offline"
        Else
            ' For example, an HName of "Entries Alpha" becomes " Alpha"; the leading space stays
            ' because nothing is trimmed.
            hostName = ISM.HName.Replace("Game Mode", "").Replace("Track", "").Replace("View Mode", "") _
                .Replace("Entries", "").Replace("Cars", "").Replace("Demo Mode", "").Replace("Ver Dir", "") _
                .Replace("Working Folder", "").Replace("Path Datafiles", "")
        End If
    End Sub

    Private Sub IS_MPE()

    End Sub

    Private Sub IS_CLR()

    End Sub

    Private Sub IS_REO(ByVal REO As Packets.IS_REO)

    End Sub

    ''' <summary>
    ''' Marshals to the UI thread first. Any exception from Invoke, including one thrown by the
    ''' re-entered call, is swallowed and the packet is dropped.
    ''' </summary>
    Private Sub IS_RST(ByVal RST As Packets.IS_RST)
        Try
            If Me.InvokeRequired() Then
                Me.Invoke(New RstHandler(AddressOf IS_RST), New Object() {RST})
                Return
            End If
        Catch ex As Exception
            Return
        End Try

        ' A race start sets the lap fields to "NA" and takes trackName from the RST track name
        ' before all seven slots are rebuilt.
        Lap = "NA"
        laps = "Fastest Lap:  "
        LapTime = "NA"
        FastestLap = "NA"
        ' Track comes from the race start packet, which GetFileContents also requests after
        ' loading settings. A Track slot is filled once that reply arrives.
        trackName = RST.Track

        Select Case combobox1.SelectedIndex
            Case 0
                speedoutput2 = String.Empty
            Case 1
                speedoutput2 = "Character: " & character
            Case 2
                speedoutput2 = "Track: " & trackName
            Case 3
                speedoutput2 = "Host: " & hostName
            Case 4
                speedoutput2 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput2 = "Laps: " & Lap
            Case 6
                speedoutput2 = "Laps Done: " & laps
            Case 7
                speedoutput2 = "Time: " & LapTime
            Case 8
                speedoutput2 = "Fastest Lap: " & FastestLap
        End Select

        Select Case combobox2.SelectedIndex
            Case 0
                speedoutput3 = String.Empty
            Case 1
                speedoutput3 = "Character: " & character
            Case 2
                speedoutput3 = "Track: " & trackName
            Case 3
                speedoutput3 = "Host: " & hostName
            Case 4
                speedoutput3 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput3 = "Laps: " & Lap
            Case 6
                speedoutput3 = "Laps Done: " & laps
            Case 7
                speedoutput3 = "Time: " & LapTime
            Case 8
                speedoutput3 = "Fastest Lap: " & FastestLap
        End Select

        Select Case combobox3.SelectedIndex
            Case 0
                speedoutput4 = String.Empty
            Case 1
                speedoutput4 = "Character: " & character
            Case 2
                speedoutput4 = "Track: " & trackName
            Case 3
                speedoutput4 = "Host: " & hostName
            Case 4
                speedoutput4 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput4 = "Laps: " & Lap
            Case 6
                speedoutput4 = "Laps Done: " & laps
            Case 7
                speedoutput4 = "Time: " & LapTime
            Case 8
                speedoutput4 = "Fastest Lap: " & FastestLap
        End Select

        Select Case combobox4.SelectedIndex
            Case 0
                speedoutput5 = String.Empty
            Case 1
                speedoutput5 = "Character: " & character
            Case 2
                speedoutput5 = "Track: " & trackName
            Case 3
                speedoutput5 = "Host: " & hostName
            Case 4
                speedoutput5 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput5 = "Laps: " & Lap
            Case 6
                speedoutput5 = "Laps Done: " & laps
            Case 7
                speedoutput5 = "Time: " & LapTime
            Case 8
                speedoutput5 = "Fastest Lap: " & FastestLap
        End Select

        Select Case combobox5.SelectedIndex
            Case 0
                speedoutput6 = String.Empty
            Case 1
                speedoutput6 = "Character: " & character
            Case 2
                speedoutput6 = "Track: " & trackName
            Case 3
                speedoutput6 = "Host: " & hostName
            Case 4
                speedoutput6 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput6 = "Laps: " & Lap
            Case 6
                speedoutput6 = "Laps Done: " & laps
            Case 7
                speedoutput6 = "Time: " & LapTime
            Case 8
                speedoutput6 = "Fastest Lap: " & FastestLap
        End Select

        Select Case combobox6.SelectedIndex
            Case 0
                speedoutput7 = String.Empty
            Case 1
                speedoutput7 = "Character: " & character
            Case 2
                speedoutput7 = "Track: " & trackName
            Case 3
                speedoutput7 = "Host: " & hostName
            Case 4
                speedoutput7 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput7 = "Laps: " & Lap
            Case 6
                speedoutput7 = "Laps Done: " & laps
            Case 7
                speedoutput7 = "Time: " & LapTime
            Case 8
                speedoutput7 = "Fastest Lap: " & FastestLap
        End Select

        Select Case combobox7.SelectedIndex
            Case 0
                speedoutput8 = String.Empty
            Case 1
                speedoutput8 = "Character: " & character
            Case 2
                speedoutput8 = "Track: " & trackName
            Case 3
                speedoutput8 = "Host: " & hostName
            Case 4
                speedoutput8 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput8 = "Laps: " & Lap
            Case 6
                speedoutput8 = "Laps Done: " & laps
            Case 7
                speedoutput8 = "Time: " & LapTime
            Case 8
                speedoutput8 = "Fastest Lap: " & FastestLap
        End Select
        ' Every RST, whether it comes from a real restart or from the request in GetFileContents,
        ' ends with a full rebuild and a push.
        Me._InSim.Request_ISM_MutliplayerInfo()
        Call update_output(speedoutput2, speedoutput3, speedoutput4, speedoutput5, speedoutput6, speedoutput7, speedoutput8)
    End Sub

    Private Sub IS_RES(ByVal RES As Packets.IS_RES)

    End Sub

    Private Sub IS_REN()

    End Sub

    Private Sub IS_RTP(ByVal UNID As UInt32)

    End Sub

    Private Sub IS_AXC()

    End Sub

    Private Sub IS_AXI(ByVal AXI As Packets.IS_AXI)

    End Sub

    Private Sub IS_CPP(ByVal CPP As Packets.IS_CPP)

    End Sub

    Private Sub IS_VTA(ByVal UcidVoteAction As Byte)

    End Sub

    Private Sub IS_VTC()

    End Sub

    Private Sub IS_VTN(ByVal VTN As Packets.IS_VTN)

    End Sub

    ''' <summary>
    ''' MCI packets are requested through ISF_MCI in _InSimSettings, but this handler does nothing
    ''' with them.
    ''' </summary>
    Private Sub IS_MCI(ByVal MCI As Packets.IS_MCI)

    End Sub

    Private Sub IS_NLP(ByVal NLP As Packets.IS_NLP)

    End Sub

    Private Sub IS_III(ByVal III As Packets.IS_III)

    End Sub

    Private Sub IS_VER(ByVal VER As Packets.IS_VER)

    End Sub

    Private Sub IS_REPLY()

    End Sub

    ' Additional Functions:
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' lfsRunning decides the whole path. With LFS running, settings load, OutGauge starts
        ' listening and InSim starts again if it is not connected. Without LFS, only the settings
        ' load. OutGauge is started only here, so if LFS is launched after the form opens, the timer
        ' sets lfsRunning but no OutGauge packets arrive.
        Call LFSCheck()
        If lfsRunning = True Then
            ' On the first pass every slot is still Nothing, so the joined text is empty.
            Call update_output(speedoutput2, speedoutput3, speedoutput4, speedoutput5, speedoutput6, speedoutput7, speedoutput8)
            Try
                If System.IO.File.Exists(Application.StartupPath & "\MSN_Settings.txt") Then
                    Call GetFileContents(Application.StartupPath & "\MSN_Settings.txt")
                Else
                    MsgBox("Hey, default install. You have no settings saved so default was loaded.")
                    ' Defaults are car, track, speed, Lap, laps, time and fastest lap. Setting
                    ' SelectedIndex raises SelectedIndexChanged, so each assignment runs its
                    ' updater, which sends an ISM request and pushes output.
                    combobox1.SelectedIndex = 1
                    combobox2.SelectedIndex = 2
                    combobox3.SelectedIndex = 4
                    combobox4.SelectedIndex = 5
                    combobox5.SelectedIndex = 6
                    combobox6.SelectedIndex = 7
                    combobox7.SelectedIndex = 8
                    ' Writes the defaults straight away, so the next start takes the
                    ' GetFileContents path instead.
                    Call SaveTextToFile(Application.StartupPath & "\MSN_Settings.txt")
                End If

                ' This port must match the OutGauge port set in LFS.
                Dim port As UInt16 = 35555
                ' OutGauge is created here, after the settings load, so the combo indices are
                ' already in place when the first packet rebuilds the slots.
                OutGauge = New LFS_External.OutGauge.OutGaugeInterface(port)
                AddHandler OutGauge.OutGauge_Received, AddressOf OutGaugeData

                OutGauge.Listen()
                ' Retries the InSim connection only when the constructor's attempt did not leave
                ' the interface Connected.
                If Me._InSim.State <> InSim.InSimInterface.InSimState.Connected Then Call Start()

                Call update_output(speedoutput2, speedoutput3, speedoutput4, speedoutput5, speedoutput6, speedoutput7, speedoutput8)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        Else
            ' In this branch OutGauge is not created and InSim is not retried; the form only shows
            ' the saved or default selections.
            MsgBox("hey, default script launched. Open LFS and the script will show settings saved in MSN_Settings.txt.")
            If System.IO.File.Exists(Application.StartupPath & "\MSN_Settings.txt") Then
                Call GetFileContents(Application.StartupPath & "\MSN_Settings.txt")
            Else
                MsgBox("Hey, default install. You have no settings saved so default was loaded.")
                combobox1.SelectedIndex = 1
                combobox2.SelectedIndex = 2
                combobox3.SelectedIndex = 4
                combobox4.SelectedIndex = 5
                combobox5.SelectedIndex = 6
                combobox6.SelectedIndex = 7
                combobox7.SelectedIndex = 8
                Call SaveTextToFile(Application.StartupPath & "\MSN_Settings.txt")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets lfsRunning to True when at least one process named "LFS" exists, matched by the process
    ''' name without its extension, and to False otherwise.
    ''' </summary>
    Private Sub LFSCheck()
        Dim lfsprocess() As Process
        lfsprocess = Process.GetProcessesByName("LFS")
        If lfsprocess.Length > 0 Then
            lfsRunning = True
        Else
            lfsRunning = False
        End If
    End Sub

    ''' <summary>
    ''' Handles each OutGauge packet. It marshals to the UI thread, refreshes Speed and character,
    ''' rebuilds all seven slots and pushes them.
    ''' </summary>
    Private Sub OutGaugeData(ByVal Data As Packets.OutGaugePack)
        Try
            If Me.InvokeRequired() Then
                Me.Invoke(New OutGaugeHandler(AddressOf OutGaugeData), New Object() {Data})
                Return
            End If
        Catch ex As Exception
            Return
        End Try
        ' FormatNumber keeps one decimal: a Fuel of 0.456 becomes 45.6, which a Speed slot shows
        ' as "Speed: 45.6mph".
        Speed = FormatNumber(Data.Fuel * 100, 1)
        Dim characterpreviously As Object = character
        character = Data.Car
        speedoutput1 = Data.Time
        ' When the car changes, the old slot strings are pushed once before the rebuild below
        ' pushes again. An unchanged car takes the empty Then branch.
        If characterpreviously = character Then
        Else
            Call update_output(speedoutput2, speedoutput3, speedoutput4, speedoutput5, speedoutput6, speedoutput7, speedoutput8)
        End If
        Select Case combobox1.SelectedIndex
            Case 0
                speedoutput2 = String.Empty
            Case 1
                speedoutput2 = "Character: " & character
            Case 2
                speedoutput2 = "Track: " & trackName
            Case 3
                speedoutput2 = "Host: " & hostName
            Case 4
                speedoutput2 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput2 = "Laps: " & Lap
            Case 6
                speedoutput2 = "Laps Done: " & laps
            Case 7
                speedoutput2 = "Time: " & LapTime
            Case 8
                speedoutput2 = "Fastest Lap: " & FastestLap
        End Select

        Select Case combobox2.SelectedIndex
            Case 0
                speedoutput3 = String.Empty
            Case 1
                speedoutput3 = "Character: " & character
            Case 2
                speedoutput3 = "Track: " & trackName
            Case 3
                speedoutput3 = "Host: " & hostName
            Case 4
                speedoutput3 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput3 = "Laps: " & Lap
            Case 6
                speedoutput3 = "Laps Done: " & laps
            Case 7
                speedoutput3 = "Time: " & LapTime
            Case 8
                speedoutput3 = "Fastest Lap: " & FastestLap
        End Select

        Select Case combobox3.SelectedIndex
            Case 0
                speedoutput4 = String.Empty
            Case 1
                speedoutput4 = "Character: " & character
            Case 2
                speedoutput4 = "Track: " & trackName
            Case 3
                speedoutput4 = "Host: " & hostName
            Case 4
                speedoutput4 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput4 = "Laps: " & Lap
            Case 6
                speedoutput4 = "Laps Done: " & laps
            Case 7
                speedoutput4 = "Time: " & LapTime
            Case 8
                speedoutput4 = "Fastest Lap: " & FastestLap
        End Select

        Select Case combobox4.SelectedIndex
            Case 0
                speedoutput5 = String.Empty
            Case 1
                speedoutput5 = "Character: " & character
            Case 2
                speedoutput5 = "Track: " & trackName
            Case 3
                speedoutput5 = "Host: " & hostName
            Case 4
                speedoutput5 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput5 = "Laps: " & Lap
            Case 6
                speedoutput5 = "Laps Done: " & laps
            Case 7
                speedoutput5 = "Time: " & LapTime
            Case 8
                speedoutput5 = "Fastest Lap: " & FastestLap
        End Select

        Select Case combobox5.SelectedIndex
            Case 0
                speedoutput6 = String.Empty
            Case 1
                speedoutput6 = "Character: " & character
            Case 2
                speedoutput6 = "Track: " & trackName
            Case 3
                speedoutput6 = "Host: " & hostName
            Case 4
                speedoutput6 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput6 = "Laps: " & Lap
            Case 6
                speedoutput6 = "Laps Done: " & laps
            Case 7
                speedoutput6 = "Time: " & LapTime
            Case 8
                speedoutput6 = "Fastest Lap: " & FastestLap
        End Select

        Select Case combobox6.SelectedIndex
            Case 0
                speedoutput7 = String.Empty
            Case 1
                speedoutput7 = "Character: " & character
            Case 2
                speedoutput7 = "Track: " & trackName
            Case 3
                speedoutput7 = "Host: " & hostName
            Case 4
                speedoutput7 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput7 = "Laps: " & Lap
            Case 6
                speedoutput7 = "Laps Done: " & laps
            Case 7
                speedoutput7 = "Time: " & LapTime
            Case 8
                speedoutput7 = "Fastest Lap: " & FastestLap
        End Select

        Select Case combobox7.SelectedIndex
            Case 0
                speedoutput8 = String.Empty
            Case 1
                speedoutput8 = "Character: " & character
            Case 2
                speedoutput8 = "Track: " & trackName
            Case 3
                speedoutput8 = "Host: " & hostName
            Case 4
                speedoutput8 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput8 = "Laps: " & Lap
            Case 6
                speedoutput8 = "Laps Done: " & laps
            Case 7
                speedoutput8 = "Time: " & LapTime
            Case 8
                speedoutput8 = "Fastest Lap: " & FastestLap
        End Select
        ' Pushes on every OutGauge packet, so the status follows the packet rate, not any timer.
        Call update_output(speedoutput2, speedoutput3, speedoutput4, speedoutput5, speedoutput6, speedoutput7, speedoutput8)

    End Sub

    ''' <summary>
    ''' Joins the seven slot strings with no separator, so "Character: A" followed by "Track: B"
    ''' becomes "Character: ATrack: B". Empty slots add nothing.
    ''' </summary>
    Sub update_output(ByVal text1 As String, ByVal text2 As String, ByVal text3 As String, ByVal text4 As String, ByVal text5 As String, _
                      ByVal text6 As String, ByVal text7 As String)
        Try
            ' Uses the Shadows InvokeRequired below. Exceptions from the marshaled call are
            ' swallowed, so a failed push is silent.
            If Me.InvokeRequired() Then
                Me.Invoke(New OutputUpdateHandler(AddressOf update_output), _
                          New Object() {text1, text2, text3, text4, text5, text6, text7})
                Return
            End If
        Catch ex As Exception
            Return
        End Try
        ' When LFS is not running, only the label changes and no status call is made, so the last
        ' pushed status stays as it was.
        If lfsRunning = True Then
            Call WindowApi.SetMessengerStatus("!carinfo", "" & text1 & text2 & text3 & text4 & text5 & text6 & text7, String.Empty, String.Empty, Nothing, "!carinfo", True)

            lbloutput.Text = "" & text1 & text2 & text3 & text4 & text5 & text6 & text7
        Else
            lbloutput.Text = "LFS not detected."
        End If

    End Sub

    ''' <summary>
    ''' Decides from the first control in Me.Controls only: the loop returns True or exits after one
    ''' item. A form with no controls returns False.
    ''' </summary>
    Private Shadows Function InvokeRequired() As Boolean
        For Each ctl As Control In Me.Controls
            If ctl.InvokeRequired Then
                Return True
            Else
                Exit For
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Timer1 ticks every 1000 ms, so lfsRunning follows LFS starting or exiting within about a
    ''' second.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Only refreshes lfsRunning. The next update_output call uses the new value to choose
        ' between pushing the status and showing "LFS not detected.".
        Call LFSCheck()
    End Sub

    ''' <summary>
    ''' Rebuilds only this combo box's slot; the other six keep their last text. It then requests
    ''' ISM info and pushes all seven.
    ''' </summary>
    Private Sub Combobox1Updater(ByVal sender As Object, ByVal e As System.EventArgs) Handles combobox1.SelectedIndexChanged
        Select Case combobox1.SelectedIndex
            Case 0
                speedoutput2 = String.Empty
            Case 1
                speedoutput2 = "Character: " & character
            Case 2
                speedoutput2 = "Track: " & trackName
            Case 3
                speedoutput2 = "Host: " & hostName
            Case 4
                speedoutput2 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput2 = "Laps: " & Lap
            Case 6
                speedoutput2 = "Laps Done: " & laps
            Case 7
                speedoutput2 = "Time: " & LapTime
            Case 8
                speedoutput2 = "Fastest Lap: " & FastestLap
        End Select
        Me._InSim.Request_ISM_MutliplayerInfo()
        Call update_output(speedoutput2, speedoutput3, speedoutput4, speedoutput5, speedoutput6, speedoutput7, speedoutput8)
    End Sub

    ''' <summary>
    ''' VB names are case-insensitive, so ComboBox2 in the Handles clause and combobox2 in the body
    ''' are the same control.
    ''' </summary>
    Private Sub Combobox2Updater(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox2.SelectedIndexChanged
        Select Case combobox2.SelectedIndex
            Case 0
                speedoutput3 = String.Empty
            Case 1
                speedoutput3 = "Character: " & character
            Case 2
                speedoutput3 = "Track: " & trackName
            Case 3
                speedoutput3 = "Host: " & hostName
            Case 4
                speedoutput3 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput3 = "Laps: " & Lap
            Case 6
                speedoutput3 = "Laps Done: " & laps
            Case 7
                speedoutput3 = "Time: " & LapTime
            Case 8
                speedoutput3 = "Fastest Lap: " & FastestLap
        End Select
        Me._InSim.Request_ISM_MutliplayerInfo()
        Call update_output(speedoutput2, speedoutput3, speedoutput4, speedoutput5, speedoutput6, speedoutput7, speedoutput8)
    End Sub

    Private Sub Combobox3Updater(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox3.SelectedIndexChanged
        Select Case combobox3.SelectedIndex
            Case 0
                speedoutput4 = String.Empty
            Case 1
                speedoutput4 = "Character: " & character
            Case 2
                speedoutput4 = "Track: " & trackName
            Case 3
                speedoutput4 = "Host: " & hostName
            Case 4
                speedoutput4 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput4 = "Laps: " & Lap
            Case 6
                speedoutput4 = "Laps Done: " & laps
            Case 7
                speedoutput4 = "Time: " & LapTime
            Case 8
                speedoutput4 = "Fastest Lap: " & FastestLap
        End Select
        Me._InSim.Request_ISM_MutliplayerInfo()
        Call update_output(speedoutput2, speedoutput3, speedoutput4, speedoutput5, speedoutput6, speedoutput7, speedoutput8)
    End Sub

    Private Sub Combobox4Updater(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox4.SelectedIndexChanged
        Select Case combobox4.SelectedIndex
            Case 0
                speedoutput5 = String.Empty
            Case 1
                speedoutput5 = "Character: " & character
            Case 2
                speedoutput5 = "Track: " & trackName
            Case 3
                speedoutput5 = "Host: " & hostName
            Case 4
                speedoutput5 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput5 = "Laps: " & Lap
            Case 6
                speedoutput5 = "Laps Done: " & laps
            Case 7
                speedoutput5 = "Time: " & LapTime
            Case 8
                speedoutput5 = "Fastest Lap: " & FastestLap
        End Select
        Me._InSim.Request_ISM_MutliplayerInfo()
        Call update_output(speedoutput2, speedoutput3, speedoutput4, speedoutput5, speedoutput6, speedoutput7, speedoutput8)

    End Sub

    Private Sub Combobox5Updater(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox5.SelectedIndexChanged
        Select Case combobox5.SelectedIndex
            Case 0
                speedoutput6 = String.Empty
            Case 1
                speedoutput6 = "Character: " & character
            Case 2
                speedoutput6 = "Track: " & trackName
            Case 3
                speedoutput6 = "Host: " & hostName
            Case 4
                speedoutput6 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput6 = "Laps: " & Lap
            Case 6
                speedoutput6 = "Laps Done: " & laps
            Case 7
                speedoutput6 = "Time: " & LapTime
            Case 8
                speedoutput6 = "Fastest Lap: " & FastestLap
        End Select
        Me._InSim.Request_ISM_MutliplayerInfo()
        Call update_output(speedoutput2, speedoutput3, speedoutput4, speedoutput5, speedoutput6, speedoutput7, speedoutput8)

    End Sub

    Private Sub Combobox6Updater(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox6.SelectedIndexChanged
        Select Case combobox6.SelectedIndex
            Case 0
                speedoutput7 = String.Empty
            Case 1
                speedoutput7 = "Character: " & character
            Case 2
                speedoutput7 = "Track: " & trackName
            Case 3
                speedoutput7 = "Host: " & hostName
            Case 4
                speedoutput7 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput7 = "Laps: " & Lap
            Case 6
                speedoutput7 = "Laps Done: " & laps
            Case 7
                speedoutput7 = "Time: " & LapTime
            Case 8
                speedoutput7 = "Fastest Lap: " & FastestLap
        End Select
        Me._InSim.Request_ISM_MutliplayerInfo()
        Call update_output(speedoutput2, speedoutput3, speedoutput4, speedoutput5, speedoutput6, speedoutput7, speedoutput8)
    End Sub

    Private Sub Combobox7Updater(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox7.SelectedIndexChanged
        Select Case combobox7.SelectedIndex
            Case 0
                speedoutput8 = String.Empty
            Case 1
                speedoutput8 = "Character: " & character
            Case 2
                speedoutput8 = "Track: " & trackName
            Case 3
                speedoutput8 = "Host: " & hostName
            Case 4
                speedoutput8 = "Speed: " & Speed & "mph"
            Case 5
                speedoutput8 = "Laps: " & Lap
            Case 6
                speedoutput8 = "Laps Done: " & laps
            Case 7
                speedoutput8 = "Time: " & LapTime
            Case 8
                speedoutput8 = "Fastest Lap: " & FastestLap
        End Select
        Me._InSim.Request_ISM_MutliplayerInfo()
        Call update_output(speedoutput2, speedoutput3, speedoutput4, speedoutput5, speedoutput6, speedoutput7, speedoutput8)
    End Sub

    ''' <summary>
    ''' Reads the whole settings file into line, splits line(0) on commas and applies the first
    ''' seven values to the combo boxes in order. It then asks InSim for a race start packet so
    ''' trackName gets filled.
    ''' </summary>
    Public Function GetFileContents(ByVal FullPath As String) As String

        Dim i As Integer = -1
        Dim indices As Object
        Dim strLine As String
        Dim objReader As System.IO.StreamReader

        objReader = System.IO.File.OpenText(FullPath)
        strLine = objReader.ReadLine
        ' Each line goes into the next index. The file must have at most 51 lines, because a 52nd
        ' would index past line(50).
        Do Until strLine Is Nothing
            i = i + 1
            line(i) = strLine
            strLine = objReader.ReadLine
        Loop
        objReader.Close()

        ' Passing "," as the separator relies on Option Strict Off to turn it into a Char. Fewer
        ' than seven values, or a value outside a combo box's item range, makes the assignments
        ' below throw.
        indices = line(0).Split(",")

        ' indices is late-bound, so each string element is converted to Integer on assignment. This
        ' relies on Option Strict Off.
        combobox1.SelectedIndex = indices(0)
        combobox2.SelectedIndex = indices(1)
        combobox3.SelectedIndex = indices(2)
        combobox4.SelectedIndex = indices(3)
        combobox5.SelectedIndex = indices(4)
        combobox6.SelectedIndex = indices(5)
        combobox7.SelectedIndex = indices(6)
        ' The RST reply runs IS_RST, which sets trackName and rebuilds every slot.
        Me._InSim.Request_RST_RaceStart()
        ' The function is declared As String, so True comes back as the text "True"; Form1_Load
        ' ignores the result.
        Return True
    End Function

    ''' <summary>
    ''' Overwrites the file with one line of seven comma-separated indices. A combo box with no
    ''' selection writes -1, and GetFileContents accepts -1 when it reads the file back.
    ''' </summary>
    Function SaveTextToFile(ByVal FullPath As String) As Boolean
        SaveTextToFile = False

        'write the selected fields
        Dim objWriter As New System.IO.StreamWriter(FullPath)

        With objWriter

            ' Example: the default selections write the line "1,2,4,5,6,7,8".
            .WriteLine(combobox1.SelectedIndex() & "," & combobox2.SelectedIndex() & "," & combobox3.SelectedIndex() & _
                "," & combobox4.SelectedIndex() & "," & combobox5.SelectedIndex() & "," & combobox6.SelectedIndex() & "," & combobox7.SelectedIndex())
        End With

        objWriter.Close()
        ' True is returned only after Close finishes. If the write throws, the exception
        ' propagates instead of returning False.
        SaveTextToFile = True
    End Function

    ''' <summary>
    ''' Saves the current selections to the same file that FormClosing writes and Form1_Load reads.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Call SaveTextToFile(Application.StartupPath & "\MSN_Settings.txt")
        MsgBox("Settings saved, type !restart in game to begin.")
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        ' Hands the fixed string to Process.Start, so the system's default handler opens it.
        Process.Start("www.racetools.example")
    End Sub

    ''' <summary>
    ''' Delegate types whose signatures match the handlers above, so Invoke can call each handler
    ''' again on the UI thread with the same arguments.
    ''' </summary>
    Private Delegate Sub OutSimHandler(ByVal packet As Packets.OutSimPack)
    Private Delegate Sub OutGaugeHandler(ByVal packet As Packets.OutGaugePack)
    Private Delegate Sub MsoHandler(ByVal packet As Packets.IS_MSO)
    Private Delegate Sub SpxHandler(ByVal packet As Packets.IS_SPX)
    Private Delegate Sub LblScreen2Handler(ByVal text As String)
    Private Delegate Sub LblScreen3Handler(ByVal text As String)
    Private Delegate Sub LapHandler(ByVal packet As Packets.IS_LAP)
    Private Delegate Sub LblScreen4Handler(ByVal text As String)
    Private Delegate Sub LblScreen1Handler(ByVal text As String)
    Private Delegate Sub OutputUpdateHandler(ByVal text1 As String, ByVal text2 As String, ByVal text3 As String, ByVal text4 As String, _
                                             ByVal text5 As String, ByVal text6 As String, ByVal text7 As String)
    Private Delegate Sub RstHandler(ByVal packet As Packets.IS_RST)
    Private Delegate Sub OutputUpdateRelay(ByVal text1 As String, ByVal text2 As String, ByVal text3 As String, ByVal value4 As Integer, _
                                           ByVal value5 As Integer, ByVal text6 As String, ByVal text7 As String)
End Class
End Namespace
