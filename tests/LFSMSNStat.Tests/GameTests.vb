''' <summary>Starting beside the game stand-in, picking slots, its packets, and the game going and coming back.</summary>
Public Class GameTests
    Inherits FormTest

    ''' <summary>
    ''' Reads Form1's private Connections list through Ui.Field and flattens it to "UNID U_Name
    ''' P_Name" entries joined by ";". That lets a whole list be compared as one string, for example
    ''' "3 ann Ann".
    ''' </summary>
    Private Function Connections() As String
        Dim list As List(Of ClientDetails) = CType(Ui.Field(Form, "Connections"), List(Of ClientDetails))
        Return String.Join(";", list.Select(Function(c) c.UNID & " " & c.U_Name & " " & c.P_Name))
    End Function

    ''' <summary>
    ''' Plate sits between PName and CName, so a player with no plate gives two spaces, as in "5 3
    ''' Ann  XRT".
    ''' </summary>
    Private Function Vehicles() As String
        Dim list As List(Of NewPlayerInfo) = CType(Ui.Field(Form, "Vehicles"), List(Of NewPlayerInfo))
        Return String.Join(";", list.Select(Function(v) v.PLID & " " & v.UNID & " " & v.PName & " " & v.Plate & " " & v.CName))
    End Function

    <Fact>
    Public Sub StartingBesideTheGameConnectsAsksAndPublishes()
        ' Connection 3, player 5 and track BL1 exist in Game before Form1 starts, so Form1 can
        ' only learn of them by asking.
        Game = New Game("ncn 3 ann Ann", "npl 5 3 Ann XRT", "rst BL1")
        Form = Ui.Open("2,0,0,0,0,0,0")
        Shows("Track: BL1")
        Assert.Contains("Messenger status: Track: BL1" & Environment.NewLine, Ui.Messenger.ToString())
        ' The IS_ISI flags must be 40, which is ISF_MCI (32) plus ISF_MSO_COLS (8).
        Assert.Equal(1, Game.Count("IS_ISI from MSNStat, prefix !, interval 500, flags 40"))
        ' Subtypes 13, 14 and 19 are the TINY requests for all connections, all players and the
        ' race start, and Game answers them with its stored NCN, NPL and RST.
        Assert.True(Ui.WaitFor(Function() Game.Count("IS_TINY request 13") > 0 AndAlso Game.Count("IS_TINY request 14") > 0 _
                                          AndAlso Game.Count("IS_TINY request 19") > 0))
        ' The lists fill only once Game's answers have been read and dispatched, so the check
        ' polls instead of asserting at once.
        Assert.True(Ui.WaitFor(Function() Connections() = "3 ann Ann" AndAlso Vehicles() = "5 3 Ann  XRT"))
    End Sub

    <Fact>
    Public Sub PickingASlotRebuildsItAsksForHostInfoAndRepublishes()
        Game = New Game("rst BL1")
        Form = Ui.Open("2,0,0,0,0,0,0")
        Shows("Track: BL1")
        ' The count is taken before the change, so the later wait proves that a new host-info
        ' request was sent rather than counting the one from startup.
        Dim asked As Integer = Game.Count("IS_TINY request 10")
        Ui.Run(Sub() Form.ComboBox3.SelectedIndex = 2)
        ' Slot texts are joined with no separator, and index 2 of the third box is Track, so BL1
        ' appears twice.
        Assert.Equal("Track: BL1Track: BL1", Form.lbloutput.Text)
        Assert.Contains("Messenger status: Track: BL1Track: BL1" & Environment.NewLine, Ui.Messenger.ToString())
        Assert.True(Ui.WaitFor(Function() Game.Count("IS_TINY request 10") > asked))
    End Sub

    <Fact>
    Public Sub CarDataFillsCharacterAndFuelAsSpeed()
        Game = New Game()
        Form = Ui.Open("1,4,0,0,0,0,0")
        ' Fuel 0.453 shows in the Speed slot as 45.3mph, which is the fraction times 100.
        Game.Send("gauge XRT 0.453 1000")
        Shows("Character: XRTSpeed: 45.3mph")
    End Sub

    <Fact>
    Public Sub ACompletedLapFillsTheLapSlots()
        Game = New Game()
        Form = Ui.Open("5,6,7,8,0,0,0")
        ' LTime 83456 ms is 1 min 23.456 s and is shown as 1:23:45, with the thousandths dropped.
        ' LapsDone 3 gives "Laps: 3" and "Laps Done: 4", while Time stays NA because a lap does
        ' not set it.
        Game.Send("lap 83456 3")
        Shows("Laps: 3Laps Done: 4Time: NAFastest Lap: 1:23:45")
    End Sub

    <Fact>
    Public Sub ASplitFillsTime()
        Game = New Game()
        Form = Ui.Open("7,0,0,0,0,0,0")
        ' STime 45120 ms is 0 min 45.12 s and is shown as 0:45:12.
        Game.Send("spx 45120")
        Shows("Time: 0:45:12")
    End Sub

    <Fact>
    Public Sub ARaceStartSetsTheTrackAndClearsTheLapSlots()
        Game = New Game()
        Form = Ui.Open("2,5,6,7,8,0,0")
        Game.Send("lap 83456 3")
        Shows("Track: Laps: 3Laps Done: 4Time: NAFastest Lap: 1:23:45")
        Game.Send("rst BL1")
        ' After the race start, the Laps, Time and Fastest Lap slots return to NA, and this pins
        ' the exact text that each cleared slot shows.
        Shows("Track: BL1Laps: NALaps Done: Fastest Lap:  Time: NAFastest Lap: NA")
    End Sub

    <Fact>
    Public Sub HostInfoLosesTheListedWordsAndShowsAtTheNextRebuild()
        Game = New Game()
        Form = Ui.Open("3,0,0,0,0,0,0")
        Assert.Equal("Host: ", Form.lbloutput.Text)
        ' The words "Track" and "Cars" are removed and their spaces are kept, giving "Ann   track"
        ' with three spaces. Lowercase "track" survives, so the match is case-sensitive.
        Game.Send("ism Ann Track Cars track")
        ' The split only makes Form1 rebuild its output, and Host stays empty until that rebuild.
        Game.Send("spx 45120")
        Shows("Host: Ann   track")
    End Sub

    <Fact>
    Public Sub EachOfTheNineItemsFillsItsSlot()
        Game = New Game("rst BL1")
        Form = Ui.Open("2,7,0,0,0,0,0")
        Shows("Track: BL1Time: NA")
        For Each line As String In {"gauge XRT 0.453 1000", "ism Ann", "lap 83456 3", "spx 45120"}
            Game.Send(line)
        Next
        Shows("Track: BL1Time: 0:45:12")
        Dim slots As String() = {"", "Character: XRT", "Track: BL1", "Host: Ann", "Speed: 45.3mph", "Laps: 3", "Laps Done: 4", _
                                 "Time: 0:45:12", "Fastest Lap: 1:23:45"}
        ' Emptying the second slot leaves only the first box's item in the output, so each index
        ' can be checked alone.
        Ui.Run(Sub() Form.ComboBox2.SelectedIndex = 0)
        ' Index i of the first box must show slots(i), and index 0 shows nothing.
        For item As Integer = 0 To 8
            Ui.Run(Sub() Form.ComboBox1.SelectedIndex = item)
            Shows(slots(item))
        Next
    End Sub

    <Fact>
    Public Sub TheListsFollowJoinsRenamesAndLeaves()
        Game = New Game()
        Form = Ui.Open("0,0,0,0,0,0,0")
        ' Connection 4 is renamed to Robert with plate RB1, which must change both its connection
        ' entry and its car 7. Car 2 and connection 9 then leave.
        For Each line As String In {"ncn 4 bob Bob", "ncn 9 carl Carl", "npl 2 9 Carl FXO", "npl 7 4 Bob XRT", "cpr 4 Robert RB1", _
                                    "pll 2", "cnl 9"}
            Game.Send(line)
        Next
        Assert.True(Ui.WaitFor(Function() Connections() = "4 bob Robert" AndAlso Vehicles() = "7 4 Robert RB1 XRT"))
    End Sub

    <Fact>
    Public Sub ARepeatedJoinIsIgnoredAndATakeOverMovesOnlyThatCar()
        Game = New Game()
        Form = Ui.Open("0,0,0,0,0,0,0")
        ' The second join of UCID 4 must not replace bob. Car 2 names connection 9, which never
        ' joined, yet it is still listed. The takeover moves car 9 from connection 4 to 3 and
        ' leaves car 2 alone.
        For Each line As String In {"ncn 4 bob Bob", "ncn 4 bobby Bobby", "npl 2 9 Carl FXO", "npl 9 4 Bob XRT", "toc 9 4 3"}
            Game.Send(line)
        Next
        Assert.True(Ui.WaitFor(Function() Connections() = "4 bob Bob" AndAlso Vehicles() = "2 9 Carl  FXO;9 3 Bob  XRT"))
    End Sub

    <Fact>
    Public Sub PublishingStopsWhenTheGameIsGoneAndResumesWhenItIsBack()
        Game = New Game("rst BL1")
        Form = Ui.Open("2,0,0,0,0,0,0")
        Shows("Track: BL1")
        ' Disposing Game takes the game away, and after the pause a rebuild prompted by the combo
        ' change must report it as not detected.
        Game.Dispose()
        Thread.Sleep(1500)
        Ui.Run(Sub() Form.ComboBox2.SelectedIndex = 1)
        Assert.Equal("LFS not detected.", Form.lbloutput.Text)
        Game = New Game()
        Thread.Sleep(1500)
        Ui.Run(Sub() Form.ComboBox2.SelectedIndex = 0)
        ' The new Game has no race, so "Track: BL1" can only come from the track Form1 kept from
        ' before the game went away.
        Assert.Equal("Track: BL1", Form.lbloutput.Text)
    End Sub

    <Fact>
    Public Sub ALostConnectionIsNoticedAndReconnected()
        Game = New Game()
        Form = Ui.Open("0,0,0,0,0,0,0")
        ' Dropping the TCP connection makes the InSim client raise ConnectionLost. The second wait
        ' needs the new Game listening before the reconnect attempts, made a second apart, run
        ' out.
        Game.Dispose()
        Assert.True(Ui.WaitFor(Function() Ui.Noticed("Connection to LFS InSim has been lost!")))
        Game = New Game()
        Assert.True(Ui.WaitFor(Function() Ui.Noticed("Reconnection to InSim was successful!")))
    End Sub
End Class
