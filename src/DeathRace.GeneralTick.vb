' Runs the mod's recurring game logic and its on-screen drawing for armed race cars and races.
' general_tick finishes a delayed parachute launch, advances race and editor logic, closes
' finished races, drives the menus, and resets all race state when the player comes back to life.
' It compares lastCar with actualCar to notice when the player changes vehicle, and builds or
' clears playerDRCar when a configured model is entered. It then routes the attack and aim keys to
' rocket fire or minigun fire according to gunMode, and ticks or prunes every entry of DRCarsList.
' TRace holds a race's points, ramps, minigun and rocket positions and settings, and
' GraphicsEventHandler draws menus, results and point numbers from the same shared fields.
Imports GTA
Imports GTA.Native

Partial Public Class DeathRace
    Inherits Script

    ''' <summary>
    ''' A race definition together with its runtime flags; InRace, bTesting and gunsEnabled are read
    ''' by general_tick and GraphicsEventHandler through RE_editRace.
    ''' </summary>
    Private Class TRace
        Public name As String
        Public LoadedRacePoints As List(Of TRacePoint)
        Public ramps As List(Of TRamp)
        Public miniguns As List(Of Vector3)
        Public rockets As List(Of Vector3)
        Public num_players As Short
        Public fileName As String
        Public bTesting As Boolean
        Public bNewRace As Boolean
        Public InRace As Boolean
        Public laps As Short
        Public trackBlip As Blip
        Public trackBlip2 As Blip
        Public trafficDensity As Double
        Public wantedLevel As Boolean
        Public gunsEnabled As Boolean
        Public directRoute As Boolean

        ''' <summary>
        ''' pos2D and bDrawNumber are only read by GraphicsEventHandler, which draws the point's
        ''' list position plus one rather than its id.
        ''' </summary>
        Public Class TRacePoint
            Public pos As Vector3
            Public id As Short
            Public blipPos As Blip
            Public bDrawNumber As Boolean
            Public pos2D As Vector2

            Public Sub New()
                bDrawNumber = False
            End Sub
        End Class

        Public Class TRamp
            Public pos As Vector3
            Public rotation As Vector3
            Public ramp As GTA.Object

            Public Sub New()
                ramp = Nothing
            End Sub
        End Class

        ''' <summary>
        ''' The lists start empty rather than Nothing, so callers can Add and Count without null
        ''' checks; a new race defaults to four players, one lap, traffic density 1, and wanted
        ''' level and guns on.
        ''' </summary>
        Public Sub New()
            LoadedRacePoints = New List(Of TRacePoint)
            ramps = New List(Of TRamp)
            miniguns = New List(Of Vector3)
            rockets = New List(Of Vector3)
            num_players = 4
            bTesting = False
            bNewRace = True
            InRace = False
            laps = 1
            trackBlip = Nothing
            trackBlip2 = Nothing
            trafficDensity = 1
            wantedLevel = True
            gunsEnabled = True
            directRoute = False
        End Sub

        ''' <summary>
        ''' The id is taken from Count before the Add, so ids are 1-based; for example the third
        ''' point added gets id 3. Ids are not renumbered here.
        ''' </summary>
        Public Sub addRacePoint(ByVal pos As Vector3)
            Dim re_point As New TRacePoint
            re_point.pos = pos
            re_point.id = LoadedRacePoints.Count + 1
            LoadedRacePoints.Add(re_point)
        End Sub
    End Class

    ''' <summary>
    ''' Nothing runs until bModOK is set.
    ''' </summary>
    Private Sub general_tick(ByVal sender As Object, ByVal e As System.EventArgs)
        If bModOK = False Then Return

        ' The parachute is opened only once more than 1500 ms have passed since
        ' timeWaitTriggerParachute. The character is then stood up and turned to face away from
        ' the camera heading, pushed 2 units up and 2 forward, and given one parachute round.
        If bTriggerParachute Then
            If Now.Subtract(timeWaitTriggerParachute).TotalMilliseconds > 1500 Then
                Player.Character.isRagdoll = False
                Player.Character.Heading = Game.CurrentCamera.Heading - 180
                Player.Character.Velocity = (Vector3.WorldUp * 2) + (Player.Character.Direction * 2)
                bTriggerParachute = False
                SendScriptCommand("10e852a1-7405-4b87-b818-18752a71907b", "instant_parachute")
                Player.Character.Weapons(Weapon.Parachute).Ammo = 1
                Dim tStart As Date = Now
                ' The loop holds this handler for about two seconds, re-aiming the heading every
                ' 50 ms; during that time none of the logic below runs.
                Do While Now.Subtract(tStart).TotalMilliseconds < 2000
                    Player.Character.Heading = Game.CurrentCamera.Heading - 180
                    Wait(50)
                Loop
            End If
        End If

        raceTick()
        createEditRaceModeTick()

        If Exists(RE_editRace) Then
            If RE_editRace.InRace Then
                ' An empty raceDrivers list during a race means the race is over. A test run
                ' clears the ranking and finishes at once, returning so that nothing else runs
                ' this tick; a real race keeps showing the prompt until Enter is held.
                If raceDrivers.Count = 0 Then
                    If RE_editRace.bTesting Then
                        raceRank.Clear()
                        RE_FinishTest()
                        Return
                    Else
                        msg("Press Enter to close rank.", 100)
                        If Game.isKeyPressed(System.Windows.Forms.Keys.Enter) Then RE_FinishRace()
                    End If
                End If
            End If
        End If

        ' Iterating from the end keeps the loop valid if an entry is removed from carsToExplode
        ' during its own tick.
        For x = carsToExplode.Count - 1 To 0 Step -1
            carsToExplode(x).tick()
        Next

        ' confirmCount is reset whenever the options menu is closed or its selection moves, so a
        ' count built up on one option never carries over to another.
        If mRaceOptions.bMenuON Then
            If mRaceOptions.index <> lastRaceOptionsIndex Then
                lastRaceOptionsIndex = mRaceOptions.index
                confirmCount = 0
            End If
        Else
            confirmCount = 0
        End If
        clearStreetsTick()
        ' OrElse short-circuits, so the first menu whose main_tick returns True stops the later
        ' menus' main_tick for this tick, and enterPressed runs at most once.
        If mMenu.main_tick() OrElse _
            mRaces.main_tick() OrElse _
            mRaceOptions.main_tick() OrElse _
           mEditRace.main_tick() OrElse _
           mCarsList.main_tick() Then enterPressed()

        playerHealth = Player.Character.Health

        ' A tick with positive health after a tick with bWasAlive False means the player has come
        ' back. The open race is ended, and every car is freed from the end of the list with any
        ' errors ignored.
        If Not bWasAlive AndAlso playerHealth > 0 Then
            Try
                If Exists(RE_editRace) Then
                    If RE_editRace.InRace Then
                        If RE_editRace.bTesting Then
                            RE_FinishTest()
                        Else
                            RE_FinishRace()
                        End If
                    End If
                End If

                For x = DRCarsList.Count - 1 To 0 Step -1
                    DRCarsList(x).free()
                Next
            Catch
            End Try
            ' This reset sits after the Try, so lists, references and the edit menu are cleared
            ' even when ending the race or freeing a car throws.
            DRCarsList.Clear()
            playerDRCar = Nothing
            RE_editRace = Nothing
            mEditRace.Hide()
            raceDrivers.Clear()
            raceRank.Clear()
            Player.Character.Task.ClearAllImmediately()
        End If
        ' Example: health -1 sets bWasAlive False; the next tick that reads health 200 triggers
        ' the reset above.
        bWasAlive = (playerHealth >= 0)

        Dim bInCar As Boolean = Player.Character.isSittingInVehicle
        Dim bShoot As Boolean = Game.isGameKeyPressed(GameKey.Attack)

        If Exists(RE_editRace) Then
            If RE_editRace.InRace Then
                ' With guns disabled in a race, the attack key is ignored, and it also stops
                ' counting toward bAimDown below.
                If RE_editRace.gunsEnabled = False Then bShoot = False
            End If
        End If

        bAimDown = Game.isGameKeyPressed(GameKey.Aim) OrElse bShoot
        actualCar = Player.Character.CurrentVehicle

        ' When a different configured model is entered, any previous playerDRCar is cleared, but
        ' createDRCar is skipped for models with customConfig. lastCar is only updated once the
        ' player is seated in playerDRCar's car, when leaving to no car, or when no playerDRCar
        ' exists, so this block repeats each tick until the player is seated.
        If lastCar <> actualCar Then
            If Exists(actualCar) AndAlso (Not Exists(playerDRCar) OrElse playerDRCar.Car <> actualCar) AndAlso isDRModel(actualCar.Model.Hash) Then
                Dim bCreateVehicle As Boolean = True
                For Each dr_vehicle In carTypes
                    If (dr_vehicle.moModel.Hash = actualCar.Model.Hash) AndAlso dr_vehicle.customConfig Then
                        bCreateVehicle = False
                        Exit For
                    End If
                Next
                clearActualDRCar()
                If bCreateVehicle Then createDRCar(actualCar, False)
            End If

            If Exists(playerDRCar) AndAlso Exists(playerDRCar.Car) Then
                If playerDRCar.Car = actualCar AndAlso bInCar Then

                    ' Initialize makes the part attachment one-shot: it runs on the first tick the
                    ' player is seated in the car.
                    If playerDRCar.Initialize Then
                        playerDRCar.Initialize = False
                        playerDRCar.attachBackPart()
                        playerDRCar.attachRoof()
                        playerDRCar.attachSeatD()
                        playerDRCar.attachSeatP()
                    End If

                    lastCar = actualCar
                ElseIf Exists(lastCar) AndAlso Not Exists(actualCar) Then
                    lastCar = actualCar
                End If
            Else
                lastCar = actualCar
            End If
        End If

        If Exists(playerDRCar) Then
            If Exists(actualCar) AndAlso (actualCar = playerDRCar.Car) AndAlso bInCar Then

                If bWasAlive Then
                    Dim bVDown As Boolean = Game.isGameKeyPressed(GameKey.VehicleFlyThrottleDown)

                    ' gunMode 1 fires rockets toward the camera; gunMode 0 drives the miniguns.
                    If gunMode = 1 Then

                        If bShoot Then
                            If bVDown = False Then
                                If playerDRCar.Car.Model.isCar Then
                                    ' The shooting animation is only restarted when it is not
                                    ' already playing, and it is jumped to 80 percent.
                                    If Player.Character.Animation.isPlaying(animSetShoot, "sit_pass") = False Then
                                        myNative.securePlayAnim(Player.Character, animSetShoot, "sit_pass", 8, AnimationFlags.None)
                                        myNative.setAnimPercent(Player.Character, animSetShoot.Name, "sit_pass", 0.8)

                                    End If
                                End If
                            End If

                            ' Launches are spaced at least 500 ms apart. Each pass tries the
                            ' launchers in order, skipping the one in actualRocket, and the first
                            ' whose shoot returns True is recorded, so the same launcher does not
                            ' fire twice in a row while another can; with two launchers, 0 and 1
                            ' alternate.
                            If Now.Subtract(playerDRCar.timeSinceLastRocketLaunch).TotalMilliseconds > 500 Then
                                For Each rocket In playerDRCar.Config.rocketsCfg
                                    ' Rockets follow the camera, or the car itself while
                                    ' VehicleFlyThrottleDown is held, pitched up 5 degrees.
                                    Dim rocketRot As Vector3 = Game.CurrentCamera.Rotation
                                    If bVDown Then rocketRot = playerDRCar.Car.Rotation
                                    rocketRot.X += 5
                                    If (playerDRCar.actualRocket <> playerDRCar.Config.rocketsCfg.IndexOf(rocket)) AndAlso rocket.control.shoot(Helper.RotationToDirection(rocketRot)) Then
                                        playerDRCar.timeSinceLastRocketLaunch = Now
                                        playerDRCar.actualRocket = playerDRCar.Config.rocketsCfg.IndexOf(rocket)
                                        myNative.scarePeds(playerDRCar.Car.Position, 50, 3)
                                        Exit For
                                    End If

                                    ' When the last launcher was the one fired last time,
                                    ' actualRocket drops to -1 so that later candidates and the
                                    ' next pass can use every slot again.
                                    If playerDRCar.actualRocket >= playerDRCar.Config.rocketsCfg.Count - 1 Then
                                        playerDRCar.actualRocket = -1
                                    End If

                                Next
                            End If
                        End If

                        ' The crosshair is the point 100 units along the camera direction, pitched
                        ' up 5. It is projected to screen pixels and divided by the resolution to
                        ' get the 0–1 coordinates DRAW_SPRITE takes; for example, x 960 at width
                        ' 1920 gives 0.5.
                        aimingRot = Game.CurrentCamera.Rotation
                        aimingRot.X += 5

                        playerDRCar.crossHairPos3D = playerDRCar.Car.Position + Helper.RotationToDirection(aimingRot) * 100
                        playerDRCar.crossHairPos = myNative.CoordToScreen(playerDRCar.crossHairPos3D)
                        playerDRCar.crossHairPos.X /= Game.Resolution.Width
                        playerDRCar.crossHairPos.Y /= Game.Resolution.Height

                        ' The sprite is drawn only when that point is visible and aimTexture has
                        ' been loaded (greater than zero).
                        If myNative.isCoordVisible(playerDRCar.crossHairPos3D, 1) Then
                            If aimTexture > 0 Then Native.Function.Call("DRAW_SPRITE", aimTexture, playerDRCar.crossHairPos.X, playerDRCar.crossHairPos.Y, 0.015, 0.015 * screenCoef, 0.0, 255, 255, 255, 200)
                        End If


                    ElseIf gunMode = 0 Then

                        ' The miniguns only act while aim or attack is held, and only for cars
                        ' configured with at least one minigun.
                        If playerDRCar.Config.minigunsCfg.Count > 0 Then

                            If bAimDown OrElse bShoot Then

                                checkCamSubModeTick()

                                ' In turret mode the mouse moves aimingRot relative to the car.
                                ' Yaw is clamped to plus or minus the largest angle_limit of all
                                ' miniguns (limits 30 and 90 give ±90), and pitch to between -25
                                ' and 3.
                                If cameraSubMode = 4 Then 'left and right for turret
                                    aimingRot.Z += Game.Mouse.MovementPixel.X * -0.1
                                    aimingRot.X += Game.Mouse.MovementPixel.Y * -0.1
                                    Dim angleLimit As Double = 0
                                    For Each cfg In playerDRCar.Config.minigunsCfg
                                        If cfg.angle_limit > angleLimit Then angleLimit = cfg.angle_limit
                                    Next

                                    If aimingRot.Z > angleLimit Then
                                        aimingRot.Z = angleLimit
                                    ElseIf aimingRot.Z < angleLimit * -1 Then
                                        aimingRot.Z = angleLimit * -1
                                    End If

                                    If aimingRot.X > 3 Then
                                        aimingRot.X = 3
                                    ElseIf aimingRot.X < -25 Then
                                        aimingRot.X = -25
                                    End If


                                    ' The final yaw adds the car's own Z rotation. When the car is
                                    ' upside down, the first minigun base's rotation replaces the
                                    ' aim.
                                    aimingRotFinal.Z = actualCar.Rotation.Z + aimingRot.Z
                                    aimingRotFinal.X = aimingRot.X

                                    If actualCar.isUpsideDown Then
                                        aimingRotFinal = playerDRCar.Config.minigunsCfg(0).Base.Rotation
                                    End If
                                    playerDRCar.aimAt(actualCar.Position + Helper.RotationToDirection(aimingRotFinal) * 50)
                                Else
                                    ' Outside turret mode the guns aim 50 units along the game
                                    ' camera. While throttle-down is held or the car is upside
                                    ' down, they aim at a point 10 units ahead of the car and 0.1
                                    ' up in the car's own frame.
                                    If bVDown = False AndAlso Not actualCar.isUpsideDown Then
                                        playerDRCar.aimAt(actualCar.Position + (myNative.game_camera.Direction * 50))
                                    Else
                                        playerDRCar.aimAt(actualCar.GetOffsetPosition((Vector3.RelativeFront * 10) + (Vector3.RelativeTop * 0.1)))
                                    End If
                                End If

                                If playerDRCar.bDrawCrosshair Then
                                    If aimTexture > 0 Then Native.Function.Call("DRAW_SPRITE", aimTexture, playerDRCar.crossHairPos.X, playerDRCar.crossHairPos.Y, 0.015, 0.015 * screenCoef, 0.0, 255, 255, 255, 200)
                                End If


                                ' The turret camera is created and attached to the first minigun
                                ' base on one tick, and is only activated on a later tick.
                                ' Activation re-derives aimingRot from the camera rotation minus
                                ' the car's rotation, lowered by 20, so the turret starts near
                                ' where the player was looking.
                                If cameraSubMode = 4 Then
                                    If Not Exists(camAux) Then
                                        camAux = New Camera
                                        If Exists(camAux) Then
                                            Native.Function.Call("ATTACH_CAM_TO_OBJeCT", camAux, playerDRCar.Config.minigunsCfg(0).Base)
                                            Native.Function.Call("SET_CAM_ATTACH_OFFSET", camAux, 0, -0.5, 0.3)
                                            Native.Function.Call("SET_CAM_ATTACH_OFFSET_IS_RELATIVE", camAux, True)
                                            camAux.FOV = 50
                                        End If
                                    Else
                                        camAux.Direction = Helper.RotationToDirection(aimingRotFinal)
                                        If Not camAux.isActive Then
                                            aimingRot = Game.CurrentCamera.Rotation - actualCar.Rotation
                                            aimingRot.X -= 20
                                            camAux.Activate()
                                        End If
                                    End If
                                ElseIf Exists(camAux) AndAlso camAux.isActive Then
                                    camAux.Deactivate()
                                End If

                                ' Each tick with attack held plays the animation, scares peds
                                ' within 50 units, and fires toward crossHairPos3D.
                                If bShoot Then
                                    If bVDown = False Then
                                        If playerDRCar.Car.Model.isCar Then
                                            If Player.Character.Animation.isPlaying(animSetShoot, "sit_pass") = False Then
                                                myNative.securePlayAnim(Player.Character, animSetShoot, "sit_pass", 8, AnimationFlags.None)
                                                myNative.setAnimPercent(Player.Character, animSetShoot.Name, "sit_pass", 0.8)
                                            End If
                                        End If
                                    End If
                                    myNative.scarePeds(playerDRCar.Car.Position, 50, 3)
                                    playerDRCar.shootAt(playerDRCar.crossHairPos3D)
                                End If
                            Else
                                ' Releasing aim and attack stops the miniguns and returns from the
                                ' turret camera; leaving the car or dying below does the same.
                                playerDRCar.stopMG()
                                If Exists(camAux) AndAlso camAux.isActive Then camAux.Deactivate()
                            End If

                        End If

                    End If
                End If
            Else
                playerDRCar.stopMG()
                If Exists(camAux) AndAlso camAux.isActive Then camAux.Deactivate()
            End If
        End If

        ' Going backwards keeps RemoveAt from skipping entries. The outer Try means an error on
        ' one car only skips that car for this tick.
        For x = DRCarsList.Count - 1 To 0 Step -1
            Try
                ' A wrecked computer car still ticks: tick ejects its seat, hands it to TCarToExplode and
                ' drops it from the list once the seat is out.
                If Not Exists(DRCarsList(x).driver) OrElse Not Exists(DRCarsList(x).Car) OrElse (DRCarsList(x).bPlayerCar AndAlso (DRCarsList(x).driver.Health < 0 OrElse Native.Function.Call(Of Boolean)("is_veh_driveable", DRCarsList(x).Car) = False)) Then
                    ' Guns and rockets are stopped before removal, with errors ignored, so the
                    ' entry is always removed.
                    Try
                        Dim dr_vehicle = DRCarsList(x)
                        dr_vehicle.stopMG()
                        dr_vehicle.stopRockets()

                    Catch

                    End Try
                    DRCarsList.RemoveAt(x)
                Else
                    DRCarsList(x).tick()
                End If
            Catch
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Each attached part that is listed in protectedObjects is unlisted and then detached, for
    ''' both minigun objects, the rockets, the back part, the seats and the roof; parts not in the
    ''' list stay attached. playerDRCar is always set to Nothing afterwards.
    ''' </summary>
    Private Sub clearActualDRCar()
        If Exists(playerDRCar) Then
            For Each cfg In playerDRCar.Config.minigunsCfg
                If Exists(cfg.Barrel) AndAlso protectedObjects.Contains(cfg.Barrel) Then
                    protectedObjects.Remove(cfg.Barrel)
                    cfg.Barrel.Detach()
                End If
                If Exists(cfg.Base) AndAlso protectedObjects.Contains(cfg.Base) Then
                    protectedObjects.Remove(cfg.Base)
                    cfg.Base.Detach()
                End If

            Next

            For Each cfg In playerDRCar.Config.rocketsCfg
                If Exists(cfg.RocketObj) AndAlso protectedObjects.Contains(cfg.RocketObj) Then
                    protectedObjects.Remove(cfg.RocketObj)
                    cfg.RocketObj.Detach()
                End If
            Next

            If Exists(playerDRCar.BackPart) AndAlso protectedObjects.Contains(playerDRCar.BackPart) Then
                protectedObjects.Remove(playerDRCar.BackPart)
                playerDRCar.BackPart.Detach()
            End If

            If Exists(playerDRCar.SeatD) AndAlso protectedObjects.Contains(playerDRCar.SeatD) Then
                protectedObjects.Remove(playerDRCar.SeatD)
                playerDRCar.SeatD.Detach()
            End If

            If Exists(playerDRCar.SeatP) AndAlso protectedObjects.Contains(playerDRCar.SeatP) Then
                protectedObjects.Remove(playerDRCar.SeatP)
                playerDRCar.SeatP.Detach()
            End If

            If Exists(playerDRCar.Roof) AndAlso protectedObjects.Contains(playerDRCar.Roof) Then
                protectedObjects.Remove(playerDRCar.Roof)
                playerDRCar.Roof.Detach()
            End If

            playerDRCar = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A linear scan of carTypes that matches on model hash only, so customConfig entries also
    ''' count.
    ''' </summary>
    Private Function isDRModel(ByVal iHash As Integer) As Boolean
        For Each dr_vehicle In carTypes
            If dr_vehicle.moModel.Hash = iHash Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' This does nothing until bModOK is set; "?" prints the help line and "driv" opens the menu.
    ''' </summary>
    Private Sub console_CMD(ByVal sender As Object, ByVal e As GTA.ConsoleEventArgs)
        If Not bModOK Then Return
        If e.Command = "?" Then
            Game.Console.Print("driv - Show Death Race IV menu")
        ElseIf e.Command = "driv" Then
            showMenu()
        End If
    End Sub

    ''' <summary>
    ''' DisplayMessage ticks outside the Try blocks. Menus and results share one Try and the point
    ''' numbers have their own, so an error in one block does not stop the other from drawing.
    ''' </summary>
    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GTA.GraphicsEventArgs)
        DisplayMessage.Tick(e)
        Dim ty As Integer
        Dim dr_vehicle As DeathRace.DR_Vehicle
        Dim x As Short
        Try
            mMenu.Tick(e.Graphics)
            mRaceOptions.Tick(e.Graphics)
            mRaces.Tick(e.Graphics)
            mEditRace.Tick(e.Graphics)
            mCarsList.Tick(e.Graphics)

            If Exists(RE_editRace) Then
                If RE_editRace.InRace Then
                    If raceRank.Count > 0 Then
                        ' The results list starts at y 25, with a 35-pixel gap under the heading
                        ' and 25 pixels per row, so the third driver is drawn at y 110; ranks come
                        ' from IndexOf plus one.
                        ty = 25
                        e.Graphics.DrawText("Race results:", 10, ty)
                        ty = ty + 35
                        For Each dr_vehicle In raceRank
                            e.Graphics.DrawText(raceRank.IndexOf(dr_vehicle) + 1 & " - " & dr_vehicle.raceRankName, 10, ty)
                            ty = ty + 25
                        Next
                    End If
                End If

            End If

        Catch
        End Try
        Try
            If Exists(RE_editRace) AndAlso mEditRace.bMenuON Then
                ' Point numbers are drawn only while the edit menu is open, at each flagged
                ' point's pos2D, using the point's list position plus one.
                For x = 0 To RE_editRace.LoadedRacePoints.Count - 1
                    If RE_editRace.LoadedRacePoints(x).bDrawNumber Then
                        e.Graphics.DrawText(x + 1, RE_editRace.LoadedRacePoints(x).pos2D.X, RE_editRace.LoadedRacePoints(x).pos2D.Y)
                    End If
                Next
            End If
        Catch
        End Try
    End Sub

End Class
