''' <summary>
''' Plays the race side of DeathRace through the test host: the race editor, saving and numbering
''' race files, fallback values, the test drive, a full race to the results, the reset and cancel
''' holds, catch-up, removing races and respawns. Race files are either written ahead with
''' WriteRace, with StartGame told to keep them, or made by the editor and read back from the race
''' folder. Ring's three points lie 60 apart along Y and LongWay's lie 400 apart. MovePlayer can
''' therefore put the player straight onto each checkpoint, or keep a racer far from its next one.
''' </summary>
Public Class RaceTests
    Inherits Play

    Private Shared ReadOnly Ring As Vector3() = {New Vector3(0, 0, 0), New Vector3(0, 60, 0), New Vector3(0, 120, 0)}
    Private Shared ReadOnly LongWay As Vector3() = {New Vector3(0, 0, 0), New Vector3(0, 400, 0), New Vector3(0, 800, 0)}

    ''' <summary>
    ''' Positions are compared within 0.01 rather than exactly, because they come back from race
    ''' files written as text.
    ''' </summary>
    Private Shared Function Near(a As Vector3, b As Vector3) As Boolean
        Return a.DistanceTo(b) < 0.01
    End Function

    ''' <summary>
    ''' The menu is first moved to Cops; C, a one-second forward hold and C again then give two
    ''' checkpoints some way apart.
    ''' </summary>
    Private Shared Sub AddTwoCheckpoints()
        SelectItem("Cops")
        Keys("C")
        Host.Hold("Forward", 1000)
        Keys("C")
    End Sub

    <Fact>
    Public Sub EditorSavesARaceThatIsListedAgainAfterARestart()
        StartGame()
        NewRaceEditor()
        ' Dune goes into the first item; Down moves to Laps, and Back clears its text before 2 is
        ' typed, which later reads "Laps: 2".
        Host.TypeText("Dune")
        Keys("Down", "Back")
        Host.TypeText("2")
        SelectItem("Cops")
        ' Saving before any checkpoint exists must be refused with a message.
        Keys("ControlKey+S")
        Assert.Contains("You need to add at least two checkpoints.", Screen)
        AddTwoCheckpoints()
        Host.Hold("Forward", 500)
        Keys("R")
        ' The second R moves the same ramp rather than adding one, because Single finds only one
        ' ramp and its position has changed.
        Dim placed = Objects("cj_boat_ramp").Single().Position
        Host.Hold("Forward", 30)
        Keys("R")
        Dim points = Host.Blips.Select(Function(b) b.Position).ToArray()
        Dim ramp = Objects("cj_boat_ramp").Single().Position
        Assert.NotEqual(placed, ramp)
        Keys("ControlKey+S")
        Assert.Contains("Race saved!", Screen)
        ' The second save is followed by Done and Create Race; a new race named Dune again must be
        ' refused, leaving only one race file.
        Keys("ControlKey+S")
        SelectItem("Done")
        Keys("Enter")
        SelectItem("Create Race")
        Keys("Enter")
        SelectItem("Name")
        Host.TypeText("Dune")
        AddTwoCheckpoints()
        Keys("ControlKey+S")
        Assert.Contains("This race name already exists, choose another one.", Screen)
        Assert.Single(Directory.GetFiles(Folder, "race_*.ini"))

        ' After a restart that keeps the files, editing Dune must bring back its name, its laps, a
        ' blip at both saved checkpoints and the moved ramp.
        StartGame(keepRaces:=True)
        RaceOption("Dune", "Edit")
        Assert.Contains("Name: Dune", Screen)
        Assert.Contains("Laps: 2", Screen)
        Assert.Equal(2, points.Length)
        Assert.All(points, Sub(p) Assert.Contains(Host.Blips, Function(b) Near(b.Position, p)))
        Assert.True(Near(ramp, Objects("cj_boat_ramp").Single().Position))
    End Sub

    <Fact>
    Public Sub ANewRaceIsSavedUnderAFreeFileNumber()
        ' race_2.ini is already taken, so the new race must go to another number and leave Keep's
        ' file as it was, two files in all.
        WriteRace("race_2.ini", "Keep", 1, 2, Ring)
        StartGame(keepRaces:=True)
        NewRaceEditor()
        Host.TypeText("Dune")
        AddTwoCheckpoints()
        Keys("ControlKey+S")
        Assert.Contains("name=Keep", File.ReadAllLines(Path.Combine(Folder, "race_2.ini")))
        Assert.Equal(2, Directory.GetFiles(Folder, "race_*.ini").Length)
    End Sub

    <Fact>
    Public Sub EditorTogglesDuplicatesDeletesDragsRotatesAndFollowsTheWaypoint()
        StartGame()
        NewRaceEditor()
        ' Enter toggles each item, so the expected values show that Cops and Guns start True and
        ' Direct route starts False.
        For Each item In {"Cops", "Guns", "Direct route"}
            SelectItem(item)
            Keys("Enter")
        Next
        Assert.Contains("Cops: False", Screen)
        Assert.Contains("Guns: False", Screen)
        Assert.Contains("Direct route: True", Screen)
        ' Looking level, the marker stands 100 ahead and moves with the camera.
        Host.MoveMouse(0, -50)
        Host.RunFrame()
        ' C adds a checkpoint and X duplicates it; the copy is expected between 4.9 and 5.1 away.
        Keys("C", "X")
        Assert.Equal(2, Host.Blips.Count)
        Assert.InRange(Host.Blips(0).Position.DistanceTo(Host.Blips(1).Position), 4.9, 5.1)
        Dim before = Host.Blips(0).Position
        ' Holding the left mouse button while moving forward drags one checkpoint; that checkpoint
        ' is the blip now more than 8 from where the first one was.
        Host.KeysDown.Add(Windows.Forms.Keys.LButton)
        Host.Hold("Forward", 500)
        Host.KeysDown.Remove(Windows.Forms.Keys.LButton)
        Dim dragged = Host.Blips.Single(Function(b) b.Position.DistanceTo(before) > 8).Position
        Host.RunFrame()
        ' Delete removes the dragged checkpoint, leaving a single blip.
        Keys("Delete")
        Assert.Contains("Checkpoint removed...", Screen)
        Assert.DoesNotContain(Host.Blips, Function(b) Near(b.Position, dragged))
        Assert.Single(Host.Blips)
        Host.Hold("Forward", 500)
        Keys("R")
        Assert.Contains("Ramp created.", Screen)
        ' Holding Left turns the new ramp, so its Z rotation must be above 0.
        Host.Hold("Left", 300)
        Assert.True(Objects("cj_boat_ramp").Single().Rotation.Z > 0)
        ' Once a waypoint is set, the editor camera must be about 7 from the point 7 above it.
        Host.SetWaypoint(New Vector3(500, 500, 0))
        Host.RunFrame()
        Assert.InRange(Host.ActiveCamera.Position.DistanceTo(New Vector3(500, 500, 7)), 6.9, 7.1)
    End Sub

    <Fact>
    Public Sub UnreadableLapsDriversAndTrafficFallBack()
        StartGame()
        NewRaceEditor()
        ' Laps, Drivers and Traffic are emptied, and Traffic then gets only a dot; the saved file
        ' must fall back to laps=1, num_players=0 and trafficDensity=0.
        SelectItem("Laps")
        Keys("Back")
        SelectItem("Drivers")
        Keys("Back")
        SelectItem("Traffic")
        Keys("Back")
        Host.TypeText(".")
        AddTwoCheckpoints()
        Keys("ControlKey+S")
        Dim saved = File.ReadAllLines(Path.Combine(Folder, "race_1.ini"))
        Assert.Contains("laps=1", saved)
        Assert.Contains("num_players=0", saved)
        Assert.Contains("trafficDensity=0", saved)
    End Sub

    <Fact>
    Public Sub TestRaceDrivesYouAsPassengerUntilTheCancelKeyIsHeld()
        WriteRace("race_1.ini", "Long", 1, 2, LongWay)
        StartGame(keepRaces:=True)
        RaceOption("Long", "Edit")
        Host.RunFor(100)
        SelectItem("Test")
        Keys("Enter")
        ' In a test drive the player sits in the right front seat, with an m_y_prison driver who
        ' must pass Y 10 within half a second.
        Dim car = Host.Player.Character.CurrentVehicle
        Assert.Same(Host.Player.Character, car.GetPedOnSeat(VehicleSeat.RightFront))
        Assert.Equal("m_y_prison", car.GetPedOnSeat(VehicleSeat.Driver).Model.Name)
        Host.RunFor(500)
        Assert.True(car.Position.Y > 10)
        Dim performed = Host.Calls.Where(Function(c) c.StartsWith("TASK_PERFORM_SEQUENCE(")).ToArray()
        Assert.NotEmpty(performed)
        Assert.DoesNotContain(performed, Function(c) c.EndsWith(", 0)"))
        ' A one-second hold of G is not enough to cancel, but a 3.3-second hold takes the player
        ' out of the car and back to the race editor.
        Host.Hold("G", 1000)
        Assert.Same(car, Host.Player.Character.CurrentVehicle)
        Host.Hold("G", 3300)
        Assert.Null(Host.Player.Character.CurrentVehicle)
        Assert.Contains("Race editor", Screen)
    End Sub

    <Fact>
    Public Sub RaceGoesFromTheGridThroughEveryLapToTheResults()
        WriteRace("race_1.ini", "Ring", 2, 3, Ring)
        StartGame(keepRaces:=True)
        RaceOption("Ring", "Start")
        ' This race has 3 drivers, so two computer cars are expected on the grid at X -3 and 0,
        ' with the player's car at X 3.
        Assert.Contains("Interceptor", Screen)
        Dim grid = Peds("m_y_prison").Select(Function(p) p.CurrentVehicle.Position.X).OrderBy(Function(x) x).ToArray()
        Assert.Equal({-3.0F, 0.0F}, grid)
        Keys("Enter")
        Assert.Contains("[print] GO", String.Join(" ", Host.Calls.Where(Function(c) c.StartsWith("PRINT_BIG"))).Replace("PRINT_BIG(", "[print] "))
        Dim mine = Host.Player.Character.CurrentVehicle
        Assert.Equal(3.0F, mine.Position.X)
        Host.MovePlayer(Ring(1))
        Host.RunFor(100)
        ' After the player passes Ring(1), the next checkpoint's blip is full size and the one
        ' after it is smaller.
        Assert.Contains(Host.Blips, Function(b) Near(b.Position, Ring(2)) AndAlso b.Scale = 1)
        Assert.Contains(Host.Blips, Function(b) Near(b.Position, Ring(0)) AndAlso b.Scale < 1)
        ' Together with Ring(1) before and Ring(0) after, this passes 1, 2, 0, 1, 2, 0: two laps
        ' of three points.
        For Each p In {Ring(2), Ring(0), Ring(1), Ring(2)}
            Host.MovePlayer(p)
            Host.RunFor(100)
        Next
        Assert.DoesNotContain("Player", Screen)
        Host.MovePlayer(Ring(0))
        Host.RunFor(100)
        Assert.Contains("1 - Player", Screen)
        ' Ten more seconds must bring the results up to a third place taken by a Racer_ entry,
        ' with the close prompt shown.
        Host.RunFor(10000)
        Assert.Contains("3 - Racer_", Screen)
        Assert.Contains("Press Enter to close rank.", Screen)
        ' Enter closes the results, and the main menu can be opened again.
        Keys("Enter")
        Assert.DoesNotContain("Race results:", Screen)
        Console("driv")
        Assert.Contains("> ", Screen)
    End Sub

    <Fact>
    Public Sub HoldingResetPutsTheCarBackAndHoldingCancelEndsTheRace()
        WriteRace("race_1.ini", "Long", 1, 2, LongWay)
        StartGame(keepRaces:=True)
        RaceOption("Long", "Start")
        Keys("Enter")
        Dim mine = Host.Player.Character.CurrentVehicle
        Host.MovePlayer(LongWay(1))
        Host.RunFor(100)
        ' Off course at (50, 450), holding H for one second leaves the car where it is; a
        ' 3.3-second hold puts it back on LongWay(1), the last checkpoint passed.
        Host.MovePlayer(New Vector3(50, 450, 0))
        Host.Hold("H", 1000)
        Assert.Equal(New Vector3(50, 450, 0), mine.Position)
        Host.Hold("H", 3300)
        Assert.True(Near(LongWay(1), mine.Position))
        Dim racer = Peds("m_y_prison").Single()
        ' Cancelling with G also needs the long hold; only then is the racer released and the
        ' cancel message shown.
        Host.Hold("G", 1000)
        Assert.False(racer.NoLongerNeededFlag)
        Host.Hold("G", 3300)
        Assert.True(racer.NoLongerNeededFlag)
        Assert.Contains("Race canceled.", Screen)
    End Sub

    <Fact>
    Public Sub CatchUpPutsAComputerDriverFarBehindOnItsNextCheckpoint()
        WriteRace("race_1.ini", "Far", 1, 2, New Vector3(0, 0, 0), New Vector3(0, 300, 0), New Vector3(0, 600, 0), New Vector3(0, 900, 0))
        StartGame(keepRaces:=True)
        RaceOption("Far", "Start")
        Keys("Enter")
        Dim racer = Peds("m_y_prison").Single().CurrentVehicle
        Host.MovePlayer(New Vector3(0, 300, 0))
        Host.RunFrame()
        Host.MovePlayer(New Vector3(0, 600, 0))
        ' The racer starts far behind the player, who has passed the checkpoints at 300 and 600;
        ' within 1.5 seconds it must be past Y 290, near its next checkpoint at 300.
        Host.RunFor(1500)
        ' Driving alone it would be about 90 along by now.
        Assert.True(racer.Position.Y > 290)
    End Sub

    <Fact>
    Public Sub RemoveAsksTwiceThenDeletesTheRaceFile()
        WriteRace("race_1.ini", "Old", 1, 2, Ring)
        WriteRace("race_2.ini", "Keep", 1, 2, Ring)
        StartGame(keepRaces:=True)
        ' Remove first asks for confirmation with the file still in place; only Enter deletes it,
        ' and then the list shows Keep without Old.
        RaceOption("Old", "Remove")
        Assert.Contains("Are you sure?", Screen)
        Assert.True(File.Exists(Path.Combine(Folder, "race_1.ini")))
        Keys("Enter")
        Assert.False(File.Exists(Path.Combine(Folder, "race_1.ini")))
        Assert.Contains("Keep", Screen)
        Assert.DoesNotContain("Old", Screen)
    End Sub

    <Fact>
    Public Sub RespawnEndsTheRaceAndFreesTheCars()
        WriteRace("race_1.ini", "Long", 1, 2, LongWay)
        StartGame(keepRaces:=True)
        RaceOption("Long", "Start")
        Keys("Enter")
        Dim racer = Peds("m_y_prison").Single()
        ' Health -1 on one frame and 100 on the next stands for death and respawn; the race must
        ' end, the racer and its car must be released, and the main menu must open again.
        Host.Player.Character.Health = -1
        Host.RunFrame()
        Host.Player.Character.Health = 100
        Host.RunFrame()
        Assert.True(racer.NoLongerNeededFlag)
        Assert.True(racer.CurrentVehicle.NoLongerNeededFlag)
        Console("driv")
        Assert.StartsWith("Death Race", Screen)
    End Sub

    <Fact>
    Public Sub RespawnInTheEditorLeavesItForNormalPlay()
        WriteRace("race_1.ini", "Long", 1, 2, LongWay)
        StartGame(keepRaces:=True)
        RaceOption("Long", "Edit")
        Host.RunFor(100)
        ' A respawn in the editor must not log any "Error in" line; it must close the editor,
        ' leave the player visible and allow the main menu to open again.
        Host.Player.Character.Health = -1
        Host.RunFor(100)
        Host.Player.Character.Health = 100
        Host.RunFor(200)
        Assert.DoesNotContain(Host.ConsoleLines, Function(l) l.StartsWith("Error in"))
        Assert.DoesNotContain("Race editor", Screen)
        Assert.True(Host.Player.Character.Visible)
        Console("driv")
        Assert.StartsWith("Death Race", Screen)
    End Sub
End Class
