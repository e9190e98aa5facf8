' Handles Enter presses for the script's nested menus: main menu, car list, race list, race
' options and race editor. It also builds the player's race car and starts a race. Each press is
' routed by checking which menu is visible, in a fixed order. From the car list, createDRCar
' builds the player's car, places it on a starting grid and gives every driver in raceDrivers a
' route over the race points for the set number of laps. The menus and race start share
' RE_editRace (the race being edited or run), playerDRCar, DRCarsList and raceDrivers. Small
' shared helpers toggle vehicle extras, look up protected objects and race cars, and throttle
' camera submode polling.
Imports GTA
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Media

Partial Public Class DeathRace
    Inherits GTA.Script

#Region "menu handling"

    ''' <summary>
    ''' Only one menu acts per press, checked in the order editor, race options, race list, main
    ''' menu, car list, so if two are visible the earlier one wins. The editor picks its action by
    ''' item name and the other menus by index.
    ''' </summary>
    Private Sub enterPressed()
        If mEditRace.bMenuON Then
            If mEditRace.actualItem().name = "test" Then
                Me.TestRace()
            ElseIf mEditRace.actualItem().name = "save" Then
                Me.SaveRace()
            ElseIf mEditRace.actualItem().name = "cops" Then
                ' Each toggle flips the race setting and then refreshes the item's extra
                ' description with the new value, so the menu shows the current state.
                RE_editRace.wantedLevel = Not RE_editRace.wantedLevel
                mEditRace.updateAdditionalDescription("", RE_editRace.wantedLevel)
            ElseIf mEditRace.actualItem().name = "checkpoint" Then
                Me.RE_addCheckpoint()
            ElseIf mEditRace.actualItem().name = "ramp" Then
                Me.RE_addRamp()
            ElseIf mEditRace.actualItem().name = "del" Then
                Me.RE_removeActualItem()
            ElseIf mEditRace.actualItem().name = "done" Then
                ' Leaving the editor removes what editing put into the world: blips of the loaded
                ' race points and spawned ramps. Without this they would stay after the editor
                ' closes.
                If Exists(RE_editRace) Then
                    'remove blips'
                    For Each p As TRace.TRacePoint In RE_editRace.LoadedRacePoints
                        If Exists(p.blipPos) Then
                            p.blipPos.Delete()
                        End If
                    Next
                    'remove ramps'
                    For Each ramp As TRace.TRamp In RE_editRace.ramps
                        ' Each ramp is moved to a random spot within 50 units of the world origin
                        ' before it is released, which takes it off the track even if the game
                        ' keeps it for a while. Errors are swallowed per ramp so one failure does
                        ' not stop the loop.
                        Try
                            ramp.ramp.Position = Vector3.Zero.Around(50)
                            myNative.NoLongerNeededSafely(ramp.ramp)
                        Catch
                        End Try
                    Next
                End If
                mEditRace.Hide()
                Me.mRaces.Show()
            ElseIf mEditRace.actualItem().name = "guns" Then
                RE_editRace.gunsEnabled = Not RE_editRace.gunsEnabled
                mEditRace.updateAdditionalDescription("", RE_editRace.gunsEnabled)
            ElseIf mEditRace.actualItem().name = "directroute" Then
                RE_editRace.directRoute = Not RE_editRace.directRoute
                mEditRace.updateAdditionalDescription("", RE_editRace.directRoute)
            End If
        ElseIf mRaceOptions.bMenuON Then
            ' Race option indices are 0 start, 1 edit, 2 remove and 3 back. mRaces.index still
            ' points at the race chosen in the race list.
            If mRaceOptions.index = 0 Then
                'start'
                RE_editRace = DirectCast(mRaces.items(mRaces.index).oVariable, TRace)
                'assure RE_editRace is not testing mode
                RE_editRace.bTesting = False
                ' bTesting is cleared first so that a race object last run through the editor's
                ' "test" item starts as a normal race.
                startupRace(RE_editRace)
                mRaceOptions.Hide()
            ElseIf mRaceOptions.index = 1 Then
                'edit '
                RE_LastCamPos = Vector3.Zero
                RE_editRace = DirectCast(mRaces.items(mRaces.index).oVariable, TRace)
                'assure RE_editRace is not new race
                RE_editRace.bNewRace = False
                'load race cfgs on menuz'
                mEditRace.findItem("name").descriptionAdd = RE_editRace.name
                ' The editor items show the stored values of the chosen race; the new race branch
                ' below fills the same items from a fresh TRace.
                mEditRace.findItem("laps").descriptionAdd = RE_editRace.laps
                mEditRace.findItem("drivers").descriptionAdd = RE_editRace.num_players
                mEditRace.findItem("traffic").descriptionAdd = RE_editRace.trafficDensity
                mEditRace.findItem("cops").descriptionAdd = RE_editRace.wantedLevel
                mEditRace.findItem("guns").descriptionAdd = RE_editRace.gunsEnabled
                mEditRace.findItem("directroute").descriptionAdd = RE_editRace.directRoute
                'create ramps'
                For Each r As TRace.TRamp In RE_editRace.ramps
                    ' Spawns the stored ramps and race point blips again, so the editor shows the
                    ' existing layout; the "done" branch removes them.
                    Me.createRamp(r)
                Next
                'create blips'
                Me.createRaceBlips()
                mRaceOptions.Hide()
                mEditRace.Show()
                RE_CheckWaypoint(True)
            ElseIf mRaceOptions.index = 2 Then
                'remove'
                If Me.confirmCount = 1 Then
                    ' Removing needs two presses. The first raises confirmCount to 1 and asks for
                    ' confirmation; the second deletes the race from the list and its file from
                    ' disk, then rebuilds the list.
                    RE_editRace = DirectCast(mRaces.items(mRaces.index).oVariable, TRace)
                    confirmCount = 0
                    Me.races.Remove(RE_editRace)
                    System.IO.File.Delete(RE_editRace.fileName)
                    msg("Race deleted.", 5000)
                    RE_editRace = Nothing
                    mRaceOptions.Hide()
                    mRaces.remove("")
                    ' The index is set to the last entry before loadRaces refills the menu.
                    ' Afterwards RE_editRace points at the first listed race, if there is one.
                    mRaces.index = mRaces.count - 1
                    Me.loadRaces()
                    If mRaces.count > 0 Then
                        RE_editRace = DirectCast(mRaces.items(0).oVariable, TRace)
                    End If
                    mRaces.Show()
                Else
                    confirmCount += 1
                    msg("Are you sure?", 15000)
                End If
            ElseIf mRaceOptions.index = 3 Then
                'back'
                mRaceOptions.Hide()
                mRaces.Show()
            End If
        ElseIf mRaces.bMenuON Then
            ' A negative index, or one greater than the item count, is reset to 0 before the item
            ' is chosen.
            If mRaces.index < 0 Then
                mRaces.index = 0
            End If
            If mRaces.index > mRaces.items.Count Then
                mRaces.index = 0
            End If
            ' The list ends with two fixed entries: second to last is "new race" and last is
            ' "back". With three races, Count is 5, index 3 creates a race, index 4 goes back and
            ' indices 0 to 2 open that race's options.
            If mRaces.index = mRaces.items.Count - 2 Then
                'new race'
                RE_editRace = New TRace()
                ' A new race shows a blank name; every other item shows the defaults of a fresh
                ' TRace.
                mEditRace.findItem("name").descriptionAdd = ""
                mEditRace.findItem("laps").descriptionAdd = RE_editRace.laps
                mEditRace.findItem("drivers").descriptionAdd = RE_editRace.num_players
                mEditRace.findItem("traffic").descriptionAdd = RE_editRace.trafficDensity
                mEditRace.findItem("cops").descriptionAdd = RE_editRace.wantedLevel
                mEditRace.findItem("guns").descriptionAdd = RE_editRace.gunsEnabled
                mEditRace.findItem("directroute").descriptionAdd = RE_editRace.directRoute
                Me.mRaces.Hide()
                Me.mEditRace.Show()
            ElseIf mRaces.index = mRaces.items.Count - 1 Then
                'back'
                RE_editRace = Nothing
                Me.mRaces.Hide()
                Me.mMenu.Show()
            Else
                'selected a race, start start-race options'
                RE_editRace = DirectCast(mRaces.items(mRaces.index).oVariable, TRace)
                Me.mRaces.Hide()
                Me.mRaceOptions.Show()
            End If
        ElseIf mMenu.bMenuON Then
            ' Main menu indices are 0 car list, 1 model switch, 2 spawn enemy and 3 race list. The
            ' menu is hidden after the choice unless enemy spawning times out, because that path
            ' exits early.
            If mMenu.index = 0 Then
                'deathrace car'
                Me.mMenu.Hide()
                Me.mCarsList.Show()
            ElseIf mMenu.index = 1 Then
                'switch player model'
                Me.switchPlayerModel()
            ElseIf mMenu.index = 2 Then
                'create enemy car
                Dim myEnemy As New DR_Vehicle()
                ' The enemy is built in stages: driver, a random car type's configuration, then
                ' its items. If any stage fails, the partly built enemy is freed.
                If myEnemy.createDriver() Then
                    myEnemy.CopyCfg(carTypes(TRandom.Next(0, carTypes.Count)))
                    If myEnemy.createItens() Then
                        myEnemy.driver.Task.ClearAllImmediately()
                        myEnemy.driver.Task.WarpIntoVehicle(myEnemy.Car, GTA.VehicleSeat.Driver)
                        ' Polls every 10 ms for up to 2000 ms until the driver sits in the car,
                        ' and stops early if the driver dies.
                        Dim spawnTime As DateTime = Now
                        While Now.Subtract(spawnTime).TotalMilliseconds < 2000 AndAlso Not myEnemy.driver.isSittingInVehicle AndAlso myEnemy.driver.Health > 0
                            Wait(10)
                        End While
                        ' A timeout or a dead driver counts as failure; Exit Sub skips hiding the
                        ' main menu.
                        If Now.Subtract(spawnTime).TotalMilliseconds >= 2000 OrElse myEnemy.driver.Health <= 0 Then
                            msg("Error creating enemy.", 3000)
                            myEnemy.free()
                            Exit Sub
                        Else
                            myEnemy.setTargetPed(Player.Character)
                            ' The car is moved to the next street position near a random point
                            ' within 300 units of the player; the body parts are attached after
                            ' the move.
                            myEnemy.Car.Position = GTA.World.GetNextPositionOnStreet(Player.Character.Position.Around(300))
                            myEnemy.attachBackPart()
                            myEnemy.attachRoof()
                            myEnemy.attachSeatD()
                            myEnemy.attachSeatP()
                            DRCarsList.Add(myEnemy)
                            msg("Enemy created.", 3000)
                        End If
                    Else
                        msg("Error creating enemy.", 3000)
                        myEnemy.free()
                    End If
                Else
                    msg("Error creating enemy.", 3000)
                    myEnemy.free()
                End If
            ElseIf mMenu.index = 3 Then
                Me.mRaces.Hide()
                Me.mRaces.Show()
            End If
            Me.mMenu.Hide()
        ElseIf mCarsList.bMenuON Then
            ' Any Enter here builds the player's car; the race only starts if a race is selected
            ' in RE_editRace. playerDRCar is cleared first so createDRCar starts from a new
            ' object.
            Me.mCarsList.Hide()
            Try
                msg("Creating your Death Race car...", 3000)
                clearActualDRCar()
                playerDRCar = Nothing
                createDRCar(Player.Character.CurrentVehicle, True)
                If Exists(playerDRCar) AndAlso Exists(RE_editRace) Then
                    'start race'
                    msg("Starting race...", 3000)
                    playerDRCar.bPlayerCar = True
                    Try
                        'set pos and head'
                        Player.Character.Heading = Helper.DirectionToHeading(Vector3.Normalize(RE_editRace.LoadedRacePoints(1).pos - RE_editRace.LoadedRacePoints(0).pos))
                        ' The grid slot is offset from the player, who now faces the race
                        ' direction, by raceStartPosLeft to the right and raceStartPosBack behind,
                        ' at the height of the first race point. Each use moves the left offset by
                        ' car width plus 1 (3 if the dimensions fail). Once it passes 3 it resets
                        ' to -3 and the row moves back by car length plus 2 (4 on failure). With
                        ' width 2 from -3: -3, 0, 3, then 6 starts a new row.
                        Me.raceStartPos = Player.Character.GetOffsetPosition(Vector3.RelativeRight * Me.raceStartPosLeft + Vector3.RelativeBack * Me.raceStartPosBack)
                        raceStartPos.Z = RE_editRace.LoadedRacePoints(0).pos.Z
                        Try
                            Me.raceStartPosLeft += (playerDRCar.Car.Model.GetDimensions.X + 1)
                        Catch ex As Exception
                            Me.raceStartPosLeft += 3
                        End Try
                        If Me.raceStartPosLeft > 3 Then
                            Me.raceStartPosLeft = -3
                            Try
                                Me.raceStartPosBack += (playerDRCar.Car.Model.GetDimensions.Y + 2)
                            Catch ex As Exception
                                Me.raceStartPosBack += 4
                            End Try
                        End If
                        playerDRCar.Car.Position = raceStartPos
                        ' Settles the car on its slot: grounded, nudged upward and with speed set
                        ' to zero.
                        playerDRCar.Car.PlaceOnGroundProperly()
                        playerDRCar.Car.ApplyForce(Vector3.WorldUp)
                        playerDRCar.Car.Speed = 0
                        playerDRCar.Car.Heading = Helper.DirectionToHeading(Vector3.Normalize(RE_editRace.LoadedRacePoints(1).pos - RE_editRace.LoadedRacePoints(0).pos))
                        'start area protection'
                        For Each vv As GTA.Vehicle In World.GetVehicles(RE_editRace.LoadedRacePoints(0).pos, 45)
                            Try
                                ' Vehicles within 45 units of the start that are not race cars are
                                ' moved to a street position near a random point within 55 units,
                                ' clearing the grid; errors per vehicle are ignored.
                                If Exists(vv) AndAlso Not findDRCar(vv) Then
                                    vv.Position = World.GetNextPositionOnStreet(vv.Position.Around(55))
                                End If
                            Catch
                            End Try
                        Next
                        'add the player car to the race'
                        If Not DRCarsList.Contains(playerDRCar) Then
                            ' The player car is added to both lists at most once, so pressing
                            ' start again does not duplicate it.
                            DRCarsList.Add(playerDRCar)
                        End If
                        If Not Me.raceDrivers.Contains(playerDRCar) Then
                            Me.raceDrivers.Add(playerDRCar)
                        End If
                        Player.Character.Visible = True
                        myNative.setPedCollision(Player.Character, True)
                        Player.Character.Position = Player.Character.Position.ToGround + Vector3.WorldUp
                        Player.Character.FreezePosition = False
                        If Player.Character.CurrentVehicle <> playerDRCar.Car Then
                            Player.Character.Task.ClearAllImmediately()
                            Player.Character.Task.WarpIntoVehicle(playerDRCar.Car, GTA.VehicleSeat.Driver)
                        End If
                        ' Waits one second for the warp before freezing the car, which stays
                        ' frozen until the start effect finishes.
                        Wait(1000)
                        'freeze player car'
                        playerDRCar.Car.FreezePosition = True
                    Catch ex As Exception
                        ' On any failure the player is made visible, collidable and unfrozen
                        ' again, and the race is finished; errors from RE_finishRace itself are
                        ' ignored.
                        msg("Error starting race...", 5000)
                        Player.Character.Visible = True
                        myNative.setPedCollision(Player.Character, True)
                        Player.Character.Position = Player.Character.Position.ToGround + Vector3.WorldUp
                        Player.Character.FreezePosition = False
                        Try
                            Me.RE_FinishRace()
                        Catch
                        End Try
                        Exit Sub
                    End Try
                    raceStartFX()
                    'unfreeze car'
                    playerDRCar.Car.FreezePosition = False
                    'create raceRoutes for drivers in raceDrivers'
                    Dim playerLocation As Vector3 = Vector3.Zero
                    ' Each driver's route is rebuilt from scratch: the race points repeated once
                    ' per lap.
                    For Each myDriver As DR_Vehicle In Me.raceDrivers
                        myDriver.resetRoute()
                        myDriver.actualRacePoints.Clear()
                        For ii As Short = 1 To RE_editRace.laps
                            For Each rp As TRace.TRacePoint In RE_editRace.LoadedRacePoints
                                ' AI drivers get every point. The player route skips points within
                                ' 50 units of the last point added for the player, but always
                                ' keeps each lap's final point. playerLocation starts at zero.
                                ' With A(100,0,0), B(130,0,0) and C(200,0,0) as the last point, A
                                ' is added (100 from zero), B is skipped (30 from A) and C is
                                ' added.
                                If (myDriver.bPlayerCar AndAlso (rp.pos.DistanceTo(playerLocation) > 50 OrElse RE_editRace.LoadedRacePoints.IndexOf(rp) = RE_editRace.LoadedRacePoints.Count - 1)) OrElse Not myDriver.bPlayerCar Then
                                    If myDriver.bPlayerCar Then
                                        playerLocation = rp.pos
                                    End If
                                    myDriver.addRoutePoint(rp)
                                End If
                            Next
                        Next
                        If RE_editRace.laps > 1 Then
                            ' With more than one lap, the first point is added again at the end,
                            ' so the route closes at the start line.
                            myDriver.addRoutePoint(RE_editRace.LoadedRacePoints(0))
                        End If
                        myDriver.Car.FreezePosition = False
                        myDriver.startRoute()
                        ' timeStuck is set 2 seconds ahead of the start time.
                        myDriver.timeStuck = Now.Add(New TimeSpan(0, 0, 2))
                    Next
                    playerDRCar.raceRankName = "Player"
                    'setup racelaps'
                    For Each myDriver As DR_Vehicle In Me.raceDrivers
                        myDriver.actualLap = 1
                    Next
                    'start race flag'
                    RE_editRace.InRace = True
                    Player.Character.Visible = True
                    myNative.setPedCollision(Player.Character, True)
                    Player.Character.FreezePosition = False
                End If
            Catch ex As Exception
                ' The outer catch restores the player's visibility, collision, ground position and
                ' freeze state and logs the message to the game console.
                msg("Error (2) creating race :(", 3000)
                Game.Console.Print("Error (2) creating race: " & ex.Message)
                Player.Character.Visible = True
                myNative.setPedCollision(Player.Character, True)
                Player.Character.Position = Player.Character.Position.ToGround + Vector3.WorldUp
                Player.Character.FreezePosition = False
            End Try
        End If
    End Sub

    Private Sub switchPlayerModel()
        ' Toggles by comparing model hashes; changing back to the player model also resets the
        ' character's default component variation.
        If Player.Model.Hash = Me.driverModel.Hash Then
            Player.Model = Me.playerModel
            Native.Function.Call("SET_CHAR_DEFAULT_COMPONENT_VARIATION", Player.Character, True)
        Else
            Player.Model = Me.driverModel
        End If
    End Sub

    ''' <summary>
    ''' Builds playerDRCar and reports whether its car exists. From the menu, the current vehicle is
    ''' kept only if its model matches a configured car type and also the car selected in mCarsList.
    ''' Otherwise the selected configuration is copied and useThisCar is cleared. Outside the menu,
    ''' the first type matching the vehicle's model is copied; if none matches, no configuration is
    ''' copied.
    ''' </summary>
    Private Function createDRCar(ByVal useThisCar As Vehicle, ByVal bMenuOn As Boolean) As Boolean
        Me.playerDRCar = New DR_Vehicle
        If bMenuOn Then
            If Not useThisCar Is Nothing Then
                Dim myCar As DR_Vehicle = Nothing
                Dim mySelectedCar As DR_Vehicle = DirectCast(mCarsList.items(mCarsList.index).oVariable, DR_Vehicle)
                'search 4 carmodel'
                For Each c As DR_Vehicle In Me.carTypes
                    ' Example: if the player drives model X but Y is selected, no type passes both
                    ' tests, Y's configuration is used and the current car is not reused.
                    If c.moModel.Hash = useThisCar.Model.Hash AndAlso mySelectedCar.moModel.Hash = useThisCar.Model.Hash Then
                        myCar = c
                        Exit For
                    End If
                Next
                If myCar Is Nothing Then
                    'vehicle model not found on carcfg, create player car with preselected mCarlist selection'
                    Me.playerDRCar.CopyCfg(DirectCast(mCarsList.items(mCarsList.index).oVariable, DR_Vehicle))
                    useThisCar = Nothing
                Else
                    'vehicle model found on carcfg, create player car with this model'
                    Me.playerDRCar.CopyCfg(myCar)
                End If
            Else
                'use selected mCarList car'
                Me.playerDRCar.CopyCfg(DirectCast(mCarsList.items(mCarsList.index).oVariable, DR_Vehicle))
            End If
        Else
            If Not useThisCar Is Nothing Then
                'search 4 carmodel'
                For Each c As DR_Vehicle In Me.carTypes
                    If c.moModel.Hash = useThisCar.Model.Hash Then
                        Me.playerDRCar.CopyCfg(c)
                        Exit For
                    End If
                Next
            End If
        End If
        Me.playerDRCar.bPlayerCar = True
        Me.playerDRCar.driver = Player.Character
        Me.playerDRCar.Car = useThisCar
        Me.playerDRCar.createItens()
        ' The player is added to protectedPedsList only once, however many times a car is built.
        If Not protectedPedsList.Contains(Player.Character) Then
            protectedPedsList.Add(Player.Character)
        End If
        Player.Character.WillFlyThroughWindscreen = False
        If Exists(Me.playerDRCar.Car) Then
            ' When useThisCar was cleared, the car found after createItens is positioned. During a
            ' race it goes 35 units behind along the camera direction; otherwise it goes 3 units
            ' ahead, and the screen fades out and back only in that case.
            If useThisCar Is Nothing Then
                If Not Exists(RE_editRace) Then
                    SomeNativeCalls.fadeScreenToBlack(500)
                End If
                Try
                    If Exists(RE_editRace) Then
                        Me.playerDRCar.Car.Position = (Player.Character.Position - (Game.CurrentCamera.Direction * 35)).ToGround
                    Else
                        Me.playerDRCar.Car.Position = (Player.Character.Position + (Game.CurrentCamera.Direction * 3)).ToGround
                    End If
                Catch
                    If Not Exists(RE_editRace) Then
                        msg("Error positioning car, warping to vehicle...", 5000)
                        Try
                            Player.Character.Task.WarpIntoVehicle(Me.playerDRCar.Car, GTA.VehicleSeat.Driver)
                        Catch
                        End Try
                    End If
                End Try
                If Not Exists(RE_editRace) Then
                    SomeNativeCalls.fadeScreenBackToNormal(500)
                End If
            End If
            'remove already created vehicle'
            If Not DRCarsList.Contains(playerDRCar) AndAlso findDRCar(playerDRCar.Car) Then
                For Each myDRvehicle As DR_Vehicle In DRCarsList
                    If myDRvehicle.Car = Me.playerDRCar.Car Then
                        DRCarsList.Remove(myDRvehicle)
                        Exit For
                    End If
                Next
            End If
            If Not findDRCar(Me.playerDRCar.Car) Then
                DRCarsList.Add(Me.playerDRCar)
            End If
            Me.playerDRCar.attachBackPart()
            Me.playerDRCar.attachRoof()
            Me.playerDRCar.attachSeatD()
            Me.playerDRCar.attachSeatP()
            If useThisCar Is Nothing Then
                msg("Death Race car created.", 3000)
            End If
            Return True
        Else
            msg("Error creating car.", 3000)
            Return False
        End If
    End Function

#End Region

    Public Shared Sub safeToggleExtraOff(ByVal v As Vehicle, ByVal extraID As Short, ByVal bOFF As Boolean)
        ' Extra IDs of zero or below are ignored.
        If extraID <= 0 Then
            Exit Sub
        End If
        ' Body, engine and petrol tank health are saved before the native toggle and restored
        ' after it, so toggling an extra leaves these three damage values as they were.
        Dim health As Integer = v.Health
        Dim engineHealth As Single = v.EngineHealth
        Dim petrolTankHealth As Single = v.PetrolTankHealth
        Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", v, CInt(extraID), bOFF)
        v.Health = health
        v.EngineHealth = engineHealth
        v.PetrolTankHealth = petrolTankHealth
    End Sub

    Public Shared Function findObject(ByVal o As GTA.Object) As Boolean
        ' Membership test on the shared protectedObjects collection.
        Return protectedObjects.Contains(o)
    End Function

    Public Shared Function findDRCar(ByVal v As Vehicle) As Boolean
        ' Linear scan that matches on the wrapped Car, not on the wrapper object, which lets
        ' createDRCar find an older wrapper for the same vehicle.
        For Each myDRCar As DR_Vehicle In DRCarsList
            If myDRCar.Car = v Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub checkCamSubModeTick()
        ' The native query runs only when more than 500 ms have passed since the last one; in
        ' between, cameraSubMode keeps its cached value.
        If Now.Subtract(Me.timerCheckCamSubMode).TotalMilliseconds > 500 Then
            Me.timerCheckCamSubMode = Now
            Me.cameraSubMode = Me.getCamSubMode()
        End If
    End Sub

    Private Function getCamSubMode() As Short
        Try
            ' Reads the follow-vehicle cam submode into a native pointer. If it is not 5 but a
            ' cinematic camera exists, 5 is reported instead, so 5 covers both cases.
            Dim subm As New Native.Pointer(GetType(Int32))
            Native.Function.Call("GET_FOLLOW_VEHICLE_CAM_SUBMODE", subm)
            If subm.Value <> 5 Then
                Dim cn As New Native.Pointer(GetType(Camera))
                Native.Function.Call("GET_CINEMATIC_CAM", cn)
                If Not cn.Value Is Nothing Then
                    subm.SetValue(5)
                End If
            End If
            Return CShort(subm.Value)
        Catch
        End Try
        ' Any exception from the native calls gives -1.
        Return -1
    End Function

End Class
