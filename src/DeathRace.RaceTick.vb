' Runs the per-tick race logic of the DeathRace script: clearing configured car models off the
' streets, handling race-editor keys, handing out sound IDs, advancing AI and player cars through
' checkpoints, finishing drivers and moving the editor camera to the map waypoint. The core is
' raceTick, which handles hold-to-cancel and hold-to-reset, drops drivers whose ped or car is
' gone, then once a second does the heavier work (wanted level, pushing traffic, teleporting
' lagging AI, choosing gun targets) before advancing checkpoints. The shared state is raceDrivers,
' DRCarsList, raceRank, the track blips on RE_editRace and the timestamp fields that throttle or
' time key holds. reachFinalPoint moves a finishing driver from raceDrivers into raceRank; drivers
' dropped for a dead ped or an undriveable car leave without being ranked.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports System.Drawing

Partial Public Class DeathRace
    Inherits Script

    'Misc



    Private Sub clearStreetsTick()

        ' Throttled to once per second by comparing against timeClearStreets, which is reset as
        ' soon as the check passes.
        If Now.Subtract(timeClearStreets).TotalMilliseconds > 1000 Then
            timeClearStreets = Now
            For Each carType As DR_Vehicle In carTypes
                If carType.Config.bRemoveFromStreets Then
                    ' A street car of a model flagged bRemoveFromStreets is removed only if it is
                    ' not the player's current car, not a race car, not in protectedCarsList and
                    ' more than 10 units from the player.
                    For Each streetCar As Vehicle In World.GetAllVehicles(carType.Config.sModelName)

                        ' The empty Catch keeps one invalid vehicle handle from aborting the scan
                        ' of the remaining cars.
                        Try
                            If Exists(streetCar) AndAlso streetCar <> Player.Character.CurrentVehicle AndAlso Not findDRCar(streetCar) AndAlso Not protectedCarsList.Contains(streetCar) AndAlso streetCar.Position.DistanceTo(Player.Character.Position) > 10 Then
                                ' The car is moved to the world origin before it is released with
                                ' NoLongerNeededSafely.
                                streetCar.Position = Vector3.Zero
                                myNative.NoLongerNeededSafely(streetCar)
                            End If
                        Catch : End Try

                    Next
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Editor key handler, active only while the edit menu is open.
    ''' </summary>
    Private Sub createEditRaceKeyDown(ByVal key As Keys)
        If Not mEditRace.bMenuON Then Exit Sub

        If key = Keys.S AndAlso Game.isKeyPressed(Keys.ControlKey) Then
            SaveRace()
        End If
        If key = Keys.X Then
            ' Looks for the first loaded point whose position exactly equals RE_currentCheckpoint.
            Dim duplicatePoint As TRace.TRacePoint = Nothing
            For Each racePoint As TRace.TRacePoint In RE_editRace.LoadedRacePoints
                If racePoint.pos = RE_currentCheckpoint Then
                    duplicatePoint = racePoint
                    Exit For
                End If
            Next

            ' The copy is placed at a random spot within 5 units of the original, gets its own
            ' icon-less blip and is inserted right after it, so the order of the route is kept.
            If Exists(duplicatePoint) Then
                Dim coord As Vector3 = duplicatePoint.pos.Around(5)
                Dim index As Int16 = RE_editRace.LoadedRacePoints.IndexOf(duplicatePoint)
                duplicatePoint = New TRace.TRacePoint()
                duplicatePoint.pos = coord
                duplicatePoint.blipPos = myNative.attachBlipToCoord(duplicatePoint.pos)
                duplicatePoint.blipPos.Icon = BlipIcon.None
                RE_editRace.LoadedRacePoints.Insert(index + 1, duplicatePoint)
            End If
        End If

        ' The focused menu item decides which race field the key edits; its typed text in
        ' descriptionAdd is re-parsed on every keypress. The parser's second argument is 1 for
        ' laps and 0 for drivers and traffic.
        If mEditRace.actualItem().name = "name" Then
            mEditRace.getKeyInput(key)
            RE_editRace.name = mEditRace.items(mEditRace.index).descriptionAdd
        ElseIf mEditRace.actualItem().name = "laps" Then
            mEditRace.getKeyInputInteger(key, True)
            RE_editRace.laps = SomeNativeCalls.stringToInt32(mEditRace.items(mEditRace.index).descriptionAdd, 1)
        ElseIf mEditRace.actualItem().name = "drivers" Then
            mEditRace.getKeyInputInteger(key, True)
            RE_editRace.num_players = SomeNativeCalls.stringToInt32(mEditRace.items(mEditRace.index).descriptionAdd, 0)
        ElseIf mEditRace.actualItem().name = "traffic" Then
            mEditRace.getKeyInputDouble(key)
            RE_editRace.trafficDensity = SomeNativeCalls.stringToDouble(mEditRace.items(mEditRace.index).descriptionAdd, 0)
            ' Negative traffic density is clamped to 0.
            If RE_editRace.trafficDensity < 0 Then RE_editRace.trafficDensity = 0

        End If
        ' Delete, C and R are checked whatever item is focused, so the same key has already been
        ' passed to the field input above.
        If key = Keys.Delete Then
            RE_removeActualItem()
        End If

        If key = Keys.C Then
            RE_addCheckpoint()
        End If
        If key = Keys.R Then
            RE_addRamp()
        End If

    End Sub

    ''' <summary>
    ''' Reuses an ID from soundIDList that no car holds as its machine-gun spin sound or as a rocket
    ''' flight sound; otherwise it asks for a new one and records it, or returns -1 if none was
    ''' obtained. Example: list {3, 7} with one car spinning on 3 returns 7.
    ''' </summary>
    Public Shared Function getSoundID() As Integer
        For Each soundID As Integer In soundIDList
            Dim free As Boolean = True
            For Each DRCar As DR_Vehicle In DRCarsList
                If DRCar.MGSpinSoundID = soundID Then free = False : Exit For
                For Each rocket As DR_Vehicle.TCarConfig.TRocketsCfg In DRCar.Config.rocketsCfg
                    ' This Exit For leaves only the rocket loop; the car loop keeps scanning, but
                    ' free cannot become True again.
                    If rocket.control.flightSoundID = soundID Then free = False : Exit For
                Next
            Next
            If free Then
                Return soundID
            End If
        Next
        Dim newSoundID As Integer = SomeNativeCalls.getSoundID()
        If newSoundID > -1 Then
            soundIDList.Add(newSoundID)
            Return newSoundID
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Does nothing unless RE_editRace exists and is in a race; the outer Try swallows any
    ''' exception, so a failing tick is silently skipped.
    ''' </summary>
    Private Sub raceTick() 'do driving tasks

        Try


            If Not Exists(RE_editRace) OrElse Not RE_editRace.InRace Then
                Exit Sub
            End If

            If RE_editRace.bTesting Then
                RE_LastCamPos = Game.CurrentCamera.Position
            End If

            ' timeCancelDown is reset on every tick the key is up, so only a continuous hold
            ' counts; after 3000 ms the race ends. Held 1.2 s, the countdown shows Round(1.8) = 2.
            If Game.isKeyPressed(hkCancelRace) Then
                If Now.Subtract(timeCancelDown).TotalMilliseconds > 3000 Then
                    RE_FinishRace()
                    msg("Race canceled.", 3000)
                    Exit Sub
                Else
                    msg("Canceling race in " & Math.Round(3 - (Now.Subtract(timeCancelDown).TotalMilliseconds / 1000)) & "...", 100)
                End If
            Else
                timeCancelDown = Now
                If RE_editRace.bTesting Then
                    msg("Hold " & hkCancelRace.ToString & " to cancel the test", 100)
                End If
            End If

            ' Same hold pattern for resetting the car; after a reset the timer restarts, so
            ' keeping the key down resets again every 3 seconds.
            If Game.isKeyPressed(hkResetCar) Then
                If Exists(playerDRCar) AndAlso Exists(playerDRCar.Car) AndAlso Now.Subtract(timeResetCarDown).TotalMilliseconds > 3000 Then
                    msg("Reseting car...", 1000)
                    playerDRCar.Car.Repair()
                    If playerDRCar.lastRacePoint IsNot Nothing Then
                        ' The car is repaired and lifted 3 units above the last passed race point,
                        ' or above the nearest street position if none has been passed yet.
                        playerDRCar.Car.Position = playerDRCar.lastRacePoint.pos + (Vector3.WorldUp * 3)
                    Else
                        playerDRCar.Car.Position = World.GetNextPositionOnStreet(playerDRCar.Car.Position) + (Vector3.WorldUp * 3)
                    End If
                    playerDRCar.Car.PlaceOnGroundProperly()
                    timeResetCarDown = Now
                Else
                    msg("Reseting car in " & Math.Round(3 - (Now.Subtract(timeResetCarDown).TotalMilliseconds / 1000)) & "...", 100)
                End If
            Else
                timeResetCarDown = Now
            End If
            ' Walks backwards so RemoveAt does not skip entries. A driver with a missing ped,
            ' health below 0, a missing car or an undriveable car is removed with its blip, and
            ' the tick ends at once; the rest of the list is handled on later ticks.
            For i As Int16 = raceDrivers.Count - 1 To 0 Step -1
                Try
                    If Not raceDrivers(i).actualRacePoints.Count > 0 Then
                        reachFinalPoint(raceDrivers(i))
                        Continue For
                    ElseIf raceDrivers(i).driver Is Nothing OrElse raceDrivers(i).driver.Health < 0 OrElse raceDrivers(i).Car Is Nothing OrElse Not Native.Function.Call(Of Boolean)("is_veh_driveable", raceDrivers(i).Car) Then
                        If Not raceDrivers(i).driverBlip Is Nothing Then raceDrivers(i).driverBlip.Delete()
                        raceDrivers.RemoveAt(i)
                        Exit Sub
                    End If
                Catch : End Try
            Next

            ' Everything in this block runs at most once per second.
            If Now.Subtract(timeScarePeds).TotalMilliseconds > 1000 Then
                timeScarePeds = Now
                If Not RE_editRace.wantedLevel Then
                    If myNative.getWantedLevel() > 0 Then
                        myNative.changeWantedLevel(0, False)
                    End If

                End If


                For Each d As DR_Vehicle In raceDrivers
                    If Not d.bPlayerCar Then
                        ' Non-race vehicles touching an AI car within 20 units of a point 3 units
                        ' ahead of it are shoved along its heading with a force of a quarter of
                        ' its speed, and the AI car gets a push of 6; at speed 20 the shove is 5.
                        For Each v As Vehicle In World.GetVehicles(d.Car.Position + (d.Car.Direction * 3), 20)
                            If Exists(v) AndAlso Not findDRCar(v) AndAlso v.isTouching(d.Car) Then
                                v.ApplyForce(d.Car.Direction * d.Car.Speed * 0.25)
                                d.Car.ApplyForce(d.Car.Direction * 6)
                            End If
                        Next
                        If d.actualRacePoints.Count > 0 Then
                            ' Catch-up: an AI car with more points left than the player, off
                            ' screen, over 200 units from the player and with its next point over
                            ' 100 units from the player is teleported onto that point, keeping at
                            ' least speed 20, and its route is reloaded.
                            If d.actualRacePoints.Count > playerDRCar.actualRacePoints.Count AndAlso Not d.Car.isOnScreen AndAlso d.Car.Position.DistanceTo2D(Game.LocalPlayer.Character.Position) > 200 AndAlso d.actualRacePoints(0).pos.DistanceTo2D(Game.LocalPlayer.Character.Position) > 100 Then
                                Dim speed As Double = d.Car.Speed
                                If speed < 20 Then speed = 20
                                d.Car.Position = d.actualRacePoints(0).pos + (Vector3.WorldUp * TRandom.Next(1, 5))
                                d.Car.Speed = speed
                                d.reloadRoute()
                            End If
                        End If
                    End If

                    ' Peds are scared around every driver's car, the player's included.
                    myNative.scarePedsAux(d.Car.Position, 30, vehicleType.Car, d.driver)

                    If Not d.bPlayerCar Then
                        ' With guns on, the target is the first other driver in DRCarsList within
                        ' 100 units of a point 100 units ahead of the car; the previous target
                        ' stays if none is found, and guns off clears it.
                        If RE_editRace.gunsEnabled Then
                            Dim target As Ped = Nothing
                            For Each drc As DR_Vehicle In DRCarsList
                                Try
                                    If drc.driver <> d.driver AndAlso d.driver.Health > 0 Then
                                        If drc.driver.Position.DistanceTo(d.Car.GetOffsetPosition(Vector3.RelativeFront * 100)) < 100 Then
                                            target = drc.driver
                                            Exit For
                                        End If
                                    End If
                                Catch : End Try
                            Next
                            If Exists(target) Then d.targetPedSecondary = target
                        Else
                            d.targetPedSecondary = Nothing
                        End If

                        ' Far from the player (over 150 units 2D) and off screen, an AI car clears
                        ' non-race, non-mission vehicles within 100 units by moving them near the
                        ' origin and releasing them.
                        If d.Car.Position.DistanceTo2D(Player.Character.Position) > 150 AndAlso Not d.Car.isOnScreen Then
                            For Each v As Vehicle In World.GetVehicles(d.Car.Position, 100)
                                If Exists(v) AndAlso Not findDRCar(v) AndAlso Not v.isRequiredForMission Then
                                    Try
                                        v.Position = Vector3.Zero.Around(100)
                                        myNative.NoLongerNeededSafely(v)
                                    Catch : End Try
                                End If
                            Next
                        End If
                    End If

                Next

            End If

            ' Radius within which a checkpoint counts as reached, measured in 2D.
            Dim raceNearPoint As Double = 10
            ' The Exit For after any driver reaches a point means at most one checkpoint is
            ' consumed per tick across all drivers.
            For i As Int16 = raceDrivers.Count - 1 To 0 Step -1
                Try
                    Dim n As TRace.TRacePoint
                    If raceDrivers(i).actualRacePoints.Count > 0 Then
                        n = raceDrivers(i).actualRacePoints(0)

                        If raceDrivers(i).bPlayerCar OrElse RE_editRace.bTesting Then
                            SomeNativeCalls.drawCheckpoint(n.pos, 5, 255, 200, 0, 100)
                        End If

                    Else
                        ' Drivers with no points left are normally finalized by the first loop;
                        ' here they are removed without ranking and the tick ends.
                        raceDrivers.RemoveAt(i)
                        Exit Sub
                    End If

                    If raceDrivers(i).bPlayerCar Then
                        raceNearPoint = 10
                    Else
                        ' Stuck checks and steering help apply only to AI cars.
                        raceDrivers(i).checkCarStuck()
                        raceDrivers(i).steeringHelper()
                    End If

                    If raceDrivers(i).Car.Position.DistanceTo2D(n.pos) < raceNearPoint Then
                        raceDrivers(i).actualRacePoints.Remove(n)
                        ' Reaching the last point finalizes the driver, which removes it from
                        ' raceDrivers, so the loop stops before the index is used again.
                        If raceDrivers(i).actualRacePoints.Count = 0 Then
                            reachFinalPoint(raceDrivers(i))
                            Exit For
                        End If
                        raceDrivers(i).lastRacePoint = n

                        raceDrivers(i).reloadRoute()
                        If raceDrivers(i).actualRacePoints.Count > 0 Then
                            ' DistToNextPoint is passed to TASK_CAR_MISSION_COORS_TARGET in the
                            ' direct-route branch and never drops below 20; a next point 12 units
                            ' away gives 20, one 80 away gives 80.
                            raceDrivers(i).DistToNextPoint = raceDrivers(i).Car.Position.DistanceTo(raceDrivers(i).actualRacePoints(0).pos)
                        Else
                            raceDrivers(i).DistToNextPoint = 100
                        End If
                        If raceDrivers(i).DistToNextPoint < 20 Then raceDrivers(i).DistToNextPoint = 20

                        If raceDrivers(i).bPlayerCar OrElse RE_editRace.bTesting Then

                            ' Old blips are deleted first so only two track blips exist: the next
                            ' point at full size and the one after it at 0.65 scale.
                            If Not RE_editRace.trackBlip Is Nothing Then RE_editRace.trackBlip.Delete()
                            If Not RE_editRace.trackBlip2 Is Nothing Then RE_editRace.trackBlip2.Delete()

                            If raceDrivers(i).actualRacePoints.Count > 0 Then
                                RE_editRace.trackBlip = myNative.attachBlipToCoord(raceDrivers(i).actualRacePoints(0).pos)
                                RE_editRace.trackBlip.Icon = BlipIcon.None
                            End If
                            If raceDrivers(i).actualRacePoints.Count > 1 Then
                                RE_editRace.trackBlip2 = myNative.attachBlipToCoord(raceDrivers(i).actualRacePoints(1).pos)
                                RE_editRace.trackBlip2.Icon = BlipIcon.None
                                RE_editRace.trackBlip2.Scale = 0.65
                            End If

                            Native.Function.Call("PLAY_AUDIO_EVENT", "FRONTEND_OTHER_RACE_GO")
                        End If

                        Exit For
                    End If


                    ' Nudges a slow AI car (speed under 40) on all wheels and over 65 units from
                    ' its next point forward by 0.2 each tick, but only while its heading is
                    ' within 5 degrees of the direction to that point.
                    If Not raceDrivers(i).bPlayerCar AndAlso raceDrivers(i).Car.isOnAllWheels AndAlso raceDrivers(i).Car.Position.DistanceTo(raceDrivers(i).actualRacePoints(0).pos) > 65 AndAlso raceDrivers(i).Car.Speed < 40 Then
                        Dim heading As Double = Helper.DirectionToHeading(Vector3.Normalize(raceDrivers(i).actualRacePoints(0).pos - raceDrivers(i).Car.Position))
                        If SomeNativeCalls.headingDiff(raceDrivers(i).Car.Heading, heading) < 5 Then 'MAGIC!!!
                            raceDrivers(i).Car.ApplyForce(raceDrivers(i).Car.Direction * 0.2)
                        End If
                    End If
                    If Not raceDrivers(i).bPlayerCar Then
                        ' Large X rotation with little Y rotation is treated as flipped: tasks are
                        ' cleared once, latched by bResetRaceTasks, and the temp action is
                        ' reissued every tick until the car rights itself, after which the route
                        ' is reloaded once.
                        If Math.Abs(raceDrivers(i).Car.Rotation.X) > 50 AndAlso Math.Abs(raceDrivers(i).Car.Rotation.Y) < 5 Then
                            If Not raceDrivers(i).bResetRaceTasks Then
                                raceDrivers(i).driver.Task.ClearAll()
                            End If
                            raceDrivers(i).bResetRaceTasks = True
                            Native.Function.Call("TASK_CAR_TEMP_ACTION", raceDrivers(i).driver, raceDrivers(i).Car, 9, 2000)
                            If raceDrivers(i).Car.isOnAllWheels Then
                                raceDrivers(i).Car.ApplyForce(raceDrivers(i).Car.Direction)
                            End If
                        ElseIf raceDrivers(i).bResetRaceTasks Then
                            raceDrivers(i).bResetRaceTasks = False
                            raceDrivers(i).reloadRoute()


                        ElseIf RE_editRace.directRoute Then
                            Dim normalDir As Vector3
                            If raceDrivers(i).actualRacePoints.Count > 0 Then
                                normalDir = Vector3.Normalize(raceDrivers(i).actualRacePoints(0).pos - raceDrivers(i).Car.Position)
                            Else
                                normalDir = raceDrivers(i).Car.Direction
                            End If
                            Dim aimPos As Vector3 = raceDrivers(i).Car.Position + (normalDir * 15)
                            Native.Function.Call("TASK_CAR_MISSION_COORS_TARGET", raceDrivers(i).driver, raceDrivers(i).Car, aimPos.X, aimPos.Y, aimPos.Z, 4, raceDrivers(i).DistToNextPoint, 2, 0, 9999999)
                        End If
                    End If


                Catch : End Try
            Next
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' AI drivers are finished, have their weapons stopped and leave DRCarsList; for the player
    ''' only the track blips are removed and a sound plays. raceRank is appended once per driver, so
    ''' its order is the finishing order.
    ''' </summary>
    Private Sub reachFinalPoint(ByVal d As DR_Vehicle)
        If Not d.bPlayerCar Then
            finishRaceForDriver(d)
            If DRCarsList.Contains(d) Then
                d.stopMG()
                d.stopRockets()
                DRCarsList.Remove(d)
            End If
        Else
            If Not RE_editRace.trackBlip Is Nothing Then RE_editRace.trackBlip.Delete()
            If Not RE_editRace.trackBlip2 Is Nothing Then RE_editRace.trackBlip2.Delete()
            Native.Function.Call("PLAY_AUDIO_EVENT", "FRONTEND_OTHER_RACE_GO")
        End If
        If Not raceRank.Contains(d) Then raceRank.Add(d)
        d.resetRoute()
        If raceDrivers.Contains(d) Then
            raceDrivers.Remove(d)
        End If
    End Sub

    ''' <summary>
    ''' When the map waypoint changes it is recorded; unless bIgnore is set, the edit camera jumps
    ''' to a random spot within 7 units of the ground there, raised 7 units. bIgnore lets a caller
    ''' absorb the current waypoint without moving the camera.
    ''' </summary>
    Private Sub RE_CheckWaypoint(ByVal bIgnore As Boolean)
        If Exists(Game.GetWaypoint) AndAlso Game.GetWaypoint.Position <> RE_LastWaypoint Then
            RE_LastWaypoint = Game.GetWaypoint.Position
            If Not bIgnore Then
                RE_camEdit.Position = World.GetGroundPosition(RE_LastWaypoint, GroundType.Closest).Around(7) + (Vector3.WorldUp * 7)
            End If
        End If
    End Sub

End Class
