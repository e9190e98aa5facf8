' Sets up, runs and tears down a race built from RE_editRace. startupRace sets traffic density,
' hides and freezes the player over the first race point, loads the area, places ramps and spawns
' AI racers on a grid, then opens the car list. In test mode it instead seats the player beside
' raceDrivers(0) and starts that car on the route. keyDown sends keys to the editor and menus,
' backs out of menus, and handles in-race actions on the player's car. RE_FinishRace and
' RE_FinishTest restore traffic and release entities through finishRaceForDriver, sharing
' RE_editRace, raceDrivers, raceRank and DRCarsList.
Imports System.Math
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native

Partial Public Class DeathRace
    Inherits Script

    ''' <summary>
    ''' Shared across instances; used here to switch the player's collision and to release ramps,
    ''' parts, cars and drivers.
    ''' </summary>
    Private Shared myNative As SomeNativeCalls
    Private Shared OH As ObjectsHandler

    ''' <summary>
    ''' Needs at least two loaded race points, because index 1 gives the track heading. In test mode
    ''' it also needs raceDrivers(0) from an earlier setup, because that path spawns nothing.
    ''' </summary>
    Private Sub startupRace(ByVal r As TRace)

        ' Grid offsets are in the player's local frame. The first car goes 3 units to the player's
        ' left in the front row.
        raceStartPosLeft = -3
        raceStartPosBack = 0

        msg("Initializing...", 3000)

        Dim startPoint As Vector3 = RE_editRace.LoadedRacePoints(0).pos

        ' All three density multipliers take the race's traffic setting; RE_FinishRace and
        ' RE_FinishTest put them back to 1.0.
        Native.Function.Call("SET_CAR_DENSITY_MULTIPLIER", RE_editRace.trafficDensity)
        Native.Function.Call("SET_PARKED_CAR_DENSITY_MULTIPLIER", RE_editRace.trafficDensity)
        Native.Function.Call("SET_RANDOM_CAR_DENSITY_MULTIPLIER", RE_editRace.trafficDensity)

        Native.Function.Call("CLEAR_AREA_OF_CARS", startPoint.X, startPoint.Y, startPoint.Z, 200.0)
        ' The vehicle model budget is reduced only when the race density is zero or below.
        Native.Function.Call("SET_REDUCE_VEHICLE_MODEL_BUDGET", RE_editRace.trafficDensity <= 0)


        If Not RE_editRace.bTesting Then

            Try
                ' The catch block below and Back in the car list both undo this hidden, frozen,
                ' collision-free state.
                Player.Character.FreezePosition = True
                Player.Character.Task.ClearAllImmediately()
                Player.Character.Visible = False
                myNative.setPedCollision(Player.Character, False)

                ' The player hovers 6 units above the first point, facing the second, and becomes
                ' the origin of the start grid.
                Player.Character.Position = RE_editRace.LoadedRacePoints(0).pos + Vector3.WorldUp * 6
                Player.Character.Heading = Helper.DirectionToHeading(Vector3.Normalize(RE_editRace.LoadedRacePoints(1).pos - RE_editRace.LoadedRacePoints(0).pos))
                SomeNativeCalls.waitEx(1000)

                msg("Loading environment, please wait...", 5000)
                SomeNativeCalls.waitEx(100)
                World.LoadEnvironmentNow(startPoint)
                SomeNativeCalls.waitEx(1000)

                msg("Creating ramps...", 3000)
                ' Ramps get collision here; RE_FinishTest turns it off again when a test ends.
                For Each ramp In RE_editRace.ramps
                    createRamp(ramp)
                    If Exists(ramp.ramp) Then ramp.ramp.Collision = True
                Next
                msg("Clearing area...", 3000)

                raceDrivers.Clear()
                raceRank.Clear()

                ' Vehicles within 25 units of the start that are not race cars are moved to a
                ' street position near a point 55 units away. A failure on one car is swallowed so
                ' the rest still move.
                For Each c In World.GetVehicles(RE_editRace.LoadedRacePoints(0).pos, 25)
                    Try
                        If Exists(c) AndAlso Not findDRCar(c) Then c.Position = World.GetNextPositionOnStreet(c.Position.Around(55))
                    Catch
                    End Try
                Next

                msg("Creating racers...", 3000)

                ' Tries num_players - 1 racers, e.g. 4 gives three. Values below 2 give none.
                For x As Short = 2 To RE_editRace.num_players

                    Dim racer As New DR_Vehicle
                    ' The number comes from raceDrivers.Count before the add, so a racer that
                    ' fails to spawn does not use up a name.
                    racer.raceRankName = "Racer_" & raceDrivers.Count + 1

                    If racer.createDriver Then

                        ' Two values are drawn and thrown away before the car type is picked,
                        ' which advances the shared generator.
                        TRandom.Next()
                        TRandom.Next()

                        racer.CopyCfg(carTypes(TRandom.Next(0, carTypes.Count)))

                        If racer.createItens Then
                            racer.driver.Task.ClearAllImmediately()
                            racer.driver.Task.WarpIntoVehicle(racer.Car, VehicleSeat.Driver)

                            Dim spawnTime As DateTime = Now
                            ' Polls every 10 ms for up to 2 seconds until the driver is seated,
                            ' and stops early if the driver's health drops to zero.
                            Do While (Now.Subtract(spawnTime).TotalMilliseconds < 2000 AndAlso Not racer.driver.isSittingInVehicle AndAlso racer.driver.Health > 0)
                                Wait(10)
                            Loop
                            ' On timeout or death the racer is freed and never added to either
                            ' list, so the grid does not advance for it.
                            If Now.Subtract(spawnTime).TotalMilliseconds >= 2000 OrElse racer.driver.Health <= 0 Then
                                msg("Error creating driver.", 3000)
                                Game.Console.Print("Error creating driver.")
                                racer.free()
                            Else

                                ' The heading is reset before every offset so GetOffsetPosition
                                ' measures along the track direction from point 0 to point 1.
                                Player.Character.Heading = Helper.DirectionToHeading(Vector3.Normalize(RE_editRace.LoadedRacePoints(1).pos - RE_editRace.LoadedRacePoints(0).pos))
                                raceStartPos = Player.Character.GetOffsetPosition(Vector3.RelativeRight * raceStartPosLeft + Vector3.RelativeBack * raceStartPosBack)
                                ' Z is taken from the start point because the player hovers 6
                                ' units above it.
                                raceStartPos.Z = RE_editRace.LoadedRacePoints(0).pos.Z

                                Try
                                    ' The offset for the next car is this car's width plus 1 (3 if
                                    ' dimensions fail). With width 2: -3, 0 and 3, then 6 passes
                                    ' 3, so the fourth car starts a new row at -3.
                                    raceStartPosLeft += racer.Car.Model.GetDimensions.X + 1
                                Catch ex As Exception
                                    raceStartPosLeft += 3
                                End Try

                                If raceStartPosLeft > 3 Then
                                    raceStartPosLeft = -3
                                    Try
                                        ' The row moves back by this car's length plus 2 (4 on
                                        ' failure).
                                        raceStartPosBack += racer.Car.Model.GetDimensions.Y + 2
                                    Catch ex As Exception
                                        raceStartPosBack += 4
                                    End Try
                                End If
                                racer.Car.Position = raceStartPos
                                racer.Car.ApplyForce(Vector3.WorldUp)
                                racer.Car.Heading = Helper.DirectionToHeading(Vector3.Normalize(RE_editRace.LoadedRacePoints(1).pos - RE_editRace.LoadedRacePoints(0).pos))


                                ' These are the same four attachments that the reset-parts hotkey
                                ' repeats during a race.
                                racer.attachBackPart()
                                racer.attachRoof()
                                racer.attachSeatD()
                                racer.attachSeatP()

                                ' A racer goes into both lists. finishRaceForDriver later removes
                                ' non-player cars from DRCarsList only.
                                DRCarsList.Add(racer)
                                raceDrivers.Add(racer)

                            End If

                        Else
                            msg("Error creating driver.", 3000)
                            racer.free()
                        End If

                    End If
                Next
            Catch ex As Exception
                ' This undoes the hide, freeze and no-collision setup, ends the race (traffic back,
                ' drivers already created released) and leaves before the car list opens.
                msg("Error (1) creating race :(", 3000)
                Game.Console.Print("Error (1) creating race: " & ex.Message)

                Player.Character.Visible = True
                myNative.setPedCollision(Player.Character, True)
                Player.Character.Position = Player.Character.Position.ToGround + Vector3.WorldUp
                Player.Character.FreezePosition = False
                RE_FinishRace()
                Exit Sub
            End Try
        Else

            ' The test path skips the hide and freeze, so it only restores collision and sets the
            ' player 0.5 above ground.
            myNative.setPedCollision(Player.Character, True)
            Player.Character.FreezePosition = False
            Player.Character.Position = Player.Character.Position.ToGround + Vector3.WorldUp * 0.5
            Player.Character.Visible = True

        End If
        Player.Character.WillFlyThroughWindscreen = False

        If RE_editRace.bTesting Then
            ' The player rides as front passenger while raceDrivers(0), marked as not the player's
            ' car, drives the rebuilt route.
            Player.Character.Task.WarpIntoVehicle(raceDrivers(0).Car, VehicleSeat.RightFront)
            RE_camEdit.Deactivate()

            raceDrivers(0).Car.Position = RE_editRace.LoadedRacePoints(0).pos
            raceDrivers(0).Car.Heading = Helper.DirectionToHeading(Vector3.Normalize(RE_editRace.LoadedRacePoints(1).pos - RE_editRace.LoadedRacePoints(0).pos))
            raceDrivers(0).resetRoute()
            raceDrivers(0).actualRacePoints.Clear()
            raceDrivers(0).bPlayerCar = False

            ' The route gets every point once per lap, plus a return to point 0 when laps exceed
            ' 1. For example, 5 points and 3 laps give 16 route points; 1 lap gives 5.
            For l As Short = 1 To RE_editRace.laps
                For Each c As TRace.TRacePoint In RE_editRace.LoadedRacePoints
                    raceDrivers(0).addRoutePoint(c)
                Next
            Next
            If RE_editRace.laps > 1 Then raceDrivers(0).addRoutePoint(RE_editRace.LoadedRacePoints(0))
            raceDrivers(0).startRoute()

            RE_editRace.InRace = True
        Else
            timeClearStreets = Now.Subtract(New TimeSpan(1, 1, 1))
            clearStreetsTick()

            ' The race waits on the car list from here; Back in that list undoes the setup and
            ' ends the race.
            mCarsList.Show()

            msg("Choose your vehicle...", 5000)

        End If
    End Sub

    ''' <summary>
    ''' Counts 3, 2, 1 one second apart with the same audio cue, then shows GO. It blocks for about
    ''' three seconds in waitEx.
    ''' </summary>
    Private Sub raceStartFX()

        Native.Function.Call("PRINT_WITH_NUMBER_BIG", "NUMBER", 3, 1100, 1)
        Native.Function.Call("PLAY_AUDIO_EVENT", "FRONTEND_OTHER_RACE_321")
        SomeNativeCalls.waitEx(1000)
        Native.Function.Call("PRINT_WITH_NUMBER_BIG", "NUMBER", 2, 1100, 1)
        Native.Function.Call("PLAY_AUDIO_EVENT", "FRONTEND_OTHER_RACE_321")
        SomeNativeCalls.waitEx(1000)
        Native.Function.Call("PRINT_WITH_NUMBER_BIG", "NUMBER", 1, 1100, 1)
        Native.Function.Call("PLAY_AUDIO_EVENT", "FRONTEND_OTHER_RACE_321")
        SomeNativeCalls.waitEx(1000)
        Native.Function.Call("PRINT_BIG", "GO", 1500, 1)

    End Sub

    ''' <summary>
    ''' Refused while a race is running. Otherwise it deletes point blips, hides every submenu,
    ''' shows the main menu and drops the race and both driver lists.
    ''' </summary>
    Private Sub showMenu()

        If Exists(RE_editRace) AndAlso RE_editRace.InRace Then
            msg("Cancel the race first, hold G to cancel the race...", 3000)
        Else

            If Exists(RE_editRace) Then
                For Each r In RE_editRace.LoadedRacePoints
                    If Exists(r.blipPos) Then r.blipPos.Delete()
                Next
            End If

            mEditRace.Hide()
            mRaces.Hide()
            mRaceOptions.Hide()
            mCarsList.Hide()
            mMenu.Show()

            raceDrivers.Clear()
            raceRank.Clear()
            RE_editRace = Nothing
        End If

    End Sub


    ''' <summary>
    ''' Order matters: menu hotkey, then editor keys, then menus. OrElse stops at the first menu
    ''' that takes the key, and enterPressed runs only outside a race.
    ''' </summary>
    Private Sub keyDown(ByVal sender As System.Object, ByVal e As GTA.KeyEventArgs)

        ' Keys are ignored until bModOK is set, or while the player's health is below zero.
        If Not bModOK OrElse Player.Character.Health < 0 Then Exit Sub

        If e.Key = hkShowMenu Then showMenu()

        createEditRaceKeyDown(e.Key)

        If mMenu.keydown(e.Key) OrElse mRaces.keydown(e.Key) OrElse mRaceOptions.keydown(e.Key) OrElse mEditRace.keydown(e.Key) OrElse mCarsList.keydown(e.Key) Then

            If Not Exists(RE_editRace) OrElse Not RE_editRace.InRace Then
                enterPressed()
            End If

        ElseIf e.Key = Keys.Back Then
            ' Back closes the first open menu in this order. Race options and edit race return to
            ' the race list, and the race list returns to the main menu.
            If mMenu.bMenuON Then
                mMenu.Hide()
            ElseIf mRaceOptions.bMenuON Then
                mRaceOptions.Hide()
                mRaces.Show()
            ElseIf mRaces.bMenuON Then
                mRaces.Hide()
                mMenu.Show()
            ElseIf mEditRace.bMenuON Then
                ' Back is ignored while the selected item takes text input.
                If Not mEditRace.actualItem().bTextImput Then
                    If Exists(RE_editRace) Then
                        For Each r In RE_editRace.LoadedRacePoints
                            If Exists(r.blipPos) Then r.blipPos.Delete()
                        Next

                        ' Ramps are moved near the origin and released, as RE_FinishRace does.
                        For Each ramp In RE_editRace.ramps
                            Try
                                ramp.ramp.Position = Vector3.Zero.Around(50)
                                myNative.NoLongerNeededSafely(ramp.ramp)
                            Catch
                            End Try
                        Next
                    End If
                    mEditRace.Hide()
                    mRaces.Show()
                End If
            ElseIf mCarsList.bMenuON Then
                ' Leaving the car list before choosing a car restores the player from the
                ' startupRace setup and ends the race or the test.
                If Exists(RE_editRace) Then
                    Player.Character.Visible = True
                    myNative.setPedCollision(Player.Character, True)
                    Player.Character.Position = Player.Character.Position.ToGround + Vector3.WorldUp
                    Player.Character.FreezePosition = False

                    If Not RE_editRace.bTesting Then
                        RE_FinishRace()
                    Else
                        RE_FinishTest()
                    End If

                End If
                mCarsList.Hide()
                mMenu.Show()
            End If
        End If

        ' In-race hotkeys work only while the player is seated in their own race car.
        If Exists(playerDRCar) AndAlso Exists(playerDRCar.Car) AndAlso Player.Character.CurrentVehicle = playerDRCar.Car AndAlso Player.Character.isSittingInVehicle Then
            If e.Key = hkReleaseBackPart Then
                playerDRCar.DetachBackPart()
            ElseIf e.Key = hkEjectSeatPassenger Then
                playerDRCar.ejectSeat(playerDRCar.SeatP)
            ElseIf e.Key = hkEjectSeatDriver Then
                playerDRCar.ejectSeat(playerDRCar.SeatD)
            ElseIf e.Key = hkResetCarParts Then
                ' 15-second cooldown. After 6.2 s the message shows Round(15 - 6.2) = 9 seconds;
                ' Math.Round rounds exact halves to even.
                If Now.Subtract(timeSinceLastPartsReset).TotalMilliseconds > 15000 Then
                    timeSinceLastPartsReset = Now
                    playerDRCar.attachBackPart()
                    playerDRCar.attachRoof()
                    playerDRCar.attachSeatD()
                    playerDRCar.attachSeatP()
                    msg("Reseting car parts...", 3000)
                Else
                    msg("You need to wait for more " & Math.Round(15 - Now.Subtract(timeSinceLastPartsReset).TotalMilliseconds / 1000) & " second(s) to reset your car parts", 5000)
                End If
            ElseIf e.Key = hkSwitchGunMode Then
                ' gunMode toggles between 0 (minigun) and 1 (rockets), and the aux camera is
                ' turned off on every switch.
                gunMode += 1
                If Exists(camAux) AndAlso camAux.isActive Then camAux.Deactivate()
                If gunMode > 1 Then gunMode = 0
                If gunMode = 0 Then
                    msg("Minigun mode", 2000)
                ElseIf gunMode = 1 Then
                    msg("Rockets mode", 2000)
                End If
            End If
        End If

    End Sub

    Private Sub keyUp(ByVal sender As System.Object, ByVal e As GTA.KeyEventArgs)

        If Not bModOK Then Exit Sub

    End Sub

    ''' <summary>
    ''' For every driver it stops both weapons, sets the lap back to 1 and deletes the blip. Only AI
    ''' cars also have their parts and weapon objects hidden and released, the driver sent cruising
    ''' at 80, and the car and driver released. One outer Try means any failure silently skips the
    ''' rest for that driver.
    ''' </summary>
    Private Sub finishRaceForDriver(ByVal r As DR_Vehicle)
        Try
            r.actualLap = 1
            r.stopMG()
            r.stopRockets()
            If Not r.driverBlip Is Nothing Then r.driverBlip.Delete()

            If Not r.bPlayerCar Then
                If Exists(r.BackPart) Then OH.hideObject(r.BackPart, True)
                If Exists(r.SeatD) Then OH.hideObject(r.SeatD, True)
                If Exists(r.SeatP) Then OH.hideObject(r.SeatP, True)
                If Exists(r.Roof) Then OH.hideObject(r.Roof, True)
                myNative.NoLongerNeededSafely(r.BackPart)
                myNative.NoLongerNeededSafely(r.SeatD)
                myNative.NoLongerNeededSafely(r.SeatP)
                myNative.NoLongerNeededSafely(r.Roof)
                For Each m In r.Config.minigunsCfg
                    If Exists(m.Base) Then OH.hideObject(m.Base, True)
                    If Exists(m.Barrel) Then OH.hideObject(m.Barrel, True)
                    myNative.NoLongerNeededSafely(m.Base)
                    myNative.NoLongerNeededSafely(m.Barrel)
                Next
                For Each m In r.Config.rocketsCfg
                    If Exists(m.RocketObj) Then OH.hideObject(m.RocketObj, True)
                Next
                ' The inner Try lets a failed task call still go on to release the car and driver.
                Try
                    r.driver.Task.ClearAll()
                    r.driver.Task.CruiseWithVehicle(r.Car, 80, False)
                Catch
                End Try
                myNative.NoLongerNeededSafely(r.Car)
                myNative.NoLongerNeededSafely(r.driver)
                If DRCarsList.Contains(r) Then DRCarsList.Remove(r)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Sets traffic back to defaults and clears blips. A test is handed to RE_FinishTest. A race
    ''' releases every raceDrivers entry and each raceRank entry that still has a driver, then the
    ''' ramps, and sets RE_editRace to Nothing. raceDrivers itself is left filled; showMenu clears
    ''' it.
    ''' </summary>
    Private Sub RE_FinishRace()

        Native.Function.Call("SET_CAR_DENSITY_MULTIPLIER", 1.0)
        Native.Function.Call("SET_PARKED_CAR_DENSITY_MULTIPLIER", 1.0)
        Native.Function.Call("SET_RANDOM_CAR_DENSITY_MULTIPLIER", 1.0)
        Native.Function.Call("SET_REDUCE_VEHICLE_MODEL_BUDGET", 0)

        clearRaceBlips()

        If RE_editRace.bTesting Then
            RE_FinishTest()
        Else
            RE_editRace.InRace = False
            If Exists(RE_editRace.trackBlip) Then RE_editRace.trackBlip.Delete()
            If Exists(RE_editRace.trackBlip2) Then RE_editRace.trackBlip2.Delete()

            For Each r In raceDrivers
                finishRaceForDriver(r)
            Next
            For Each r In raceRank
                Try
                    If Not r.driver Is Nothing Then finishRaceForDriver(r)
                Catch
                End Try
            Next

            For Each ramp In RE_editRace.ramps
                Try
                    ramp.ramp.Position = Vector3.Zero.Around(50)
                    myNative.NoLongerNeededSafely(ramp.ramp)
                Catch
                End Try
            Next

            RE_editRace = Nothing
            raceRank.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Keeps RE_editRace and raceDrivers, because the next test run in startupRace reuses
    ''' raceDrivers(0). It turns off ramp collision, rebuilds the point blips and returns to the
    ''' edit menu.
    ''' </summary>
    Private Sub RE_FinishTest()
        RE_editRace.bTesting = False

        Native.Function.Call("SET_CAR_DENSITY_MULTIPLIER", 1.0)
        Native.Function.Call("SET_PARKED_CAR_DENSITY_MULTIPLIER", 1.0)
        Native.Function.Call("SET_RANDOM_CAR_DENSITY_MULTIPLIER", 1.0)
        Native.Function.Call("SET_REDUCE_VEHICLE_MODEL_BUDGET", 0)

        If Exists(RE_editRace.trackBlip) Then RE_editRace.trackBlip.Delete()
        If Exists(RE_editRace.trackBlip2) Then RE_editRace.trackBlip2.Delete()
        RE_editRace.InRace = False
        mEditRace.updateDescription("test", "Test")

        Player.Character.Task.ClearAllImmediately()
        For Each r In RE_editRace.ramps
            If Exists(r.ramp) Then r.ramp.Collision = False
        Next
        createRaceBlips()
        mEditRace.Show()
    End Sub
End Class
