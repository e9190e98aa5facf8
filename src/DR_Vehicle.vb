' Runs one combat vehicle in a death-race mode. It claims or spawns a car, a driver and attachable
' part objects, then steers the driver toward a target ped or coordinate, turns the minigun toward
' the enemy, and fires guns and rockets when the enemy lies ahead. tick is the entry point: it
' runs seat ejection, the released back part's ram effect and taskTick, then ticks every rocket
' control. createItens reports success only once createDriver has set driver, and Car and driver
' are expected before tick runs. Timestamps such as timeReTask, timeShooting and
' timeAimingAtTarget throttle work to windows of 500 ms or longer.
Imports System.Drawing
Imports GTA
Imports GTA.Native

Partial Public Class DeathRace
    Inherits Script

    Partial Private Class DR_Vehicle
        Public moModel As Model
        Public Car As Vehicle
        Public Config As TCarConfig
        ''' <summary>
        ''' Optional part objects built by createItens from the config model names; each stays
        ''' Nothing while its model name is empty.
        ''' </summary>
        Public BackPart As [Object]
        Public Roof As [Object]
        Public SeatD As [Object]
        Public SeatP As [Object]
        Public driver As Ped
        ''' <summary>
        ''' Crosshair position as fractions of the screen (0 to 1), set by aimAt only for the
        ''' player's car; crossHairPos3D is the world point 50 units along the gun's aim.
        ''' </summary>
        Public crossHairPos As Vector2
        Public crossHairPos3D As Vector3

        ''' <summary>
        ''' Seat passed to ejectSeat, kept together with timeToEjectSeat for the later seat-eject
        ''' handling.
        ''' </summary>
        Private seatToEject As [Object]

        ''' <summary>
        ''' mgBarrelRotation.Z holds the gun yaw in radians relative to the car, and its Y is
        ''' advanced on each aim call to spin the barrel; mgBaseRotation copies yaw and X from it;
        ''' mgAimRotation is the world rotation in degrees used for the crosshair.
        ''' </summary>
        Private mgBarrelRotation As Vector3
        Private mgBaseRotation As Vector3
        Private mgAimRotation As Vector3

        ''' <summary>
        ''' targetPed is the primary target and is the only one that drives re-tasking;
        ''' targetPedSecondary is aimed and fired at only when there is no primary.
        ''' </summary>
        Private targetPed As Ped
        Public targetPedSecondary As Ped

        Public driverBlip As Blip

        ''' <summary>
        ''' Runs the driver's combat and navigation. It picks the enemy, keeps aiming and firing
        ''' inside one-second windows opened by the once-per-second block below, and re-issues
        ''' driving tasks. Any exception is swallowed, so one failed call ends only the current
        ''' pass.
        ''' </summary>
        Public Sub taskTick()
            If Car Is Nothing OrElse driver Is Nothing Then Return

            ' Stops when no one sits in the driver seat or the driver's health has fallen below
            ' zero.
            If Car.GetPedOnSeat(VehicleSeat.Driver) Is Nothing OrElse driver.Health < 0 Then Return
            Try
                Dim minigunObj As [Object]
                Dim startPos, targetMGPos As Vector3
                Dim startMGDist As Double
                Dim targetDist As Double
                ' targetDist comes from the first of primary ped, secondary ped or coordinate that
                ' is set, and stays 0 when none is.
                If targetPed IsNot Nothing Then
                    targetDist = targetPed.Position.DistanceTo(Car.Position)
                ElseIf targetPedSecondary IsNot Nothing Then
                    targetDist = targetPedSecondary.Position.DistanceTo(Car.Position)
                ElseIf targetCoord <> Vector3.Zero Then
                    targetDist = targetCoord.DistanceTo(Car.Position)
                End If

                Dim targetEnemy As Ped = Nothing
                If targetPed IsNot Nothing Then targetEnemy = targetPed
                If targetEnemy Is Nothing AndAlso targetPedSecondary IsNot Nothing Then targetEnemy = targetPedSecondary

                ' Aiming lasts 1000 ms after the re-task block set timeAimingAtTarget, then
                ' switches off until that block sees the enemy ahead again.
                If bAimAtTarget AndAlso targetEnemy IsNot Nothing Then
                    If Now.Subtract(timeAimingAtTarget).TotalMilliseconds > 1000 Then
                        bAimAtTarget = False
                    Else
                        aimAt(targetEnemy.Position)
                    End If
                End If

                If bShooting AndAlso targetEnemy IsNot Nothing Then
                    If Now.Subtract(timeShooting).TotalMilliseconds > 1000 Then
                        bShooting = False
                    Else
                        ' Fires only when the first gun's forward ray, taken targetDist out, lands
                        ' within 3 units of the enemy. The ray keeps the gun's horizontal
                        ' direction but takes the car's pitch, and the shot goes to a point 100
                        ' units along it; e.g. targetDist 40 places the test point 40 units from
                        ' the gun base.
                        If Config.minigunsCfg.Count > 0 Then
                            minigunObj = Config.minigunsCfg(0).Base
                            startPos = minigunObj.Direction
                            targetMGPos = minigunObj.Position
                            startPos.Z = Helper.RotationToDirection(Car.Rotation).Z
                            targetMGPos += startPos * 100.0F
                            startMGDist = targetEnemy.Position.DistanceTo(minigunObj.Position)
                            startPos = minigunObj.Position + startPos * targetDist

                            If startPos.DistanceTo(targetEnemy.Position) < 3.0F Then shootAt(targetMGPos)
                        End If
                    End If
                End If

                ' Stuck recovery and steering help apply only to AI cars that have a ped or
                ' coordinate to chase.
                If targetPed IsNot Nothing OrElse targetCoord <> Vector3.Zero Then
                    If Not bPlayerCar Then
                        checkCarStuck()
                        steeringHelper()
                    End If
                End If

                ' Everything below runs at most once per second.
                If Now.Subtract(timeReTask).TotalMilliseconds > 1000 Then
                    timeReTask = Now

                    If Not bPlayerCar Then
                        ' Non-death-race vehicles in a 20-unit radius centred 3 units ahead that
                        ' touch this car are pushed along its heading by a quarter of its speed,
                        ' while the car gets its own forward push, letting the AI car shove
                        ' traffic aside.
                        For Each veh In World.GetVehicles(Car.Position + Car.Direction * 3.0F, 20.0F)
                            If veh IsNot Nothing AndAlso Not findDRCar(veh) AndAlso veh.isTouching(Car) Then
                                veh.ApplyForce(Car.Direction * Car.Speed * 0.25F)
                                Car.ApplyForce(Car.Direction * 6.0F)
                            End If
                        Next
                    End If

                    If targetEnemy IsNot Nothing Then
                        Dim inFrontOfCar As Boolean = isInFrontOffCar(targetEnemy)
                        ' Opens the aim window whenever the enemy is in front and under 200 away.
                        ' It also opens the shooting window when projecting the car's heading out
                        ' by targetDist lands within 25 units of the enemy; e.g. an enemy 100 away
                        ' and 20 off that projected point starts firing.
                        If inFrontOfCar AndAlso targetDist < 200 Then
                            Dim directionCheck, estimatedEnemyPos As Vector3
                            directionCheck = Car.Direction
                            directionCheck.Z = Helper.RotationToDirection(Car.Rotation).Z
                            estimatedEnemyPos = Car.Position + directionCheck * targetDist
                            timeAimingAtTarget = Now
                            bAimAtTarget = True
                            If estimatedEnemyPos.DistanceTo(targetEnemy.Position) < 25.0F Then
                                timeShooting = Now
                                bShooting = True
                                myNative.scarePedsAux(Car.Position, 50.0, vehicleType.Car, driver)
                            End If
                        End If

                        ' Rockets fire only between 20 and 100 units away, within 300 units (2D)
                        ' of the game camera, and at most once every 5000 ms.
                        If targetDist < 100 AndAlso targetDist > 20 AndAlso Car.Position.DistanceTo2D(Game.CurrentCamera.Position) < 300.0F Then
                            If Now.Subtract(timeSinceLastRocketLaunch).TotalMilliseconds > 5000 AndAlso isInFrontOffCar(targetEnemy) Then
                                For Each r As TCarConfig.TRocketsCfg In Config.rocketsCfg
                                    ' Launchers are tried in order, skipping the one that fired
                                    ' last so launches alternate; shoot gets a unit direction
                                    ' toward a random point near the enemy, and the first launcher
                                    ' that accepts ends the loop.
                                    If actualRocket <> Config.rocketsCfg.IndexOf(r) AndAlso r.control.shoot(Vector3.Normalize(targetEnemy.Position.Around(5.0F) - Car.Position)) Then
                                        timeSinceLastRocketLaunch = Now
                                        actualRocket = Config.rocketsCfg.IndexOf(r)
                                        myNative.scarePedsAux(Car.Position, 50.0, vehicleType.Car, driver)
                                        Exit For
                                    End If

                                    ' When the last index fired previously, the marker is cleared
                                    ' after a failed try, so the last launcher can be tried again
                                    ' in the same pass; e.g. with two launchers, 1 fired last,
                                    ' index 0 fails, the marker becomes -1 and index 1 is tried.
                                    If actualRocket >= Config.rocketsCfg.Count - 1 Then actualRocket = -1
                                Next
                            End If
                        End If

                        ' Re-tasking below applies only to the primary target; a secondary-only
                        ' enemy is aimed and fired at but not chased here.
                        If targetEnemy <> targetPed Then Return

                        ' The chase task is refreshed when the target has moved over 5 units since
                        ' the last task or the car runs faster than 40.
                        If targetPed.Position.DistanceTo(lastTargetCoord) > 5.0F OrElse Car.Speed > 40.0F Then
                            lastTargetCoord = targetPed.Position
                            setTargetPed(targetPed)
                        End If

                        ' Inside 20 units (2D) the flag is set, so each later check beyond that
                        ' range re-issues the chase while the flag stays set.
                        If targetPed.Position.DistanceTo2D(Car.Position) < 20.0F Then
                            resetTaskTargetPed = True
                        ElseIf resetTaskTargetPed Then
                            setTargetPed(targetPed)
                        End If

                        ' A dead primary target is dropped, so later passes fall back to the
                        ' secondary target or the coordinate.
                        If targetPed.Health < 0 Then targetPed = Nothing
                    ElseIf targetCoord <> Vector3.Zero Then
                        ' Coordinate driving re-issues the mission only when the coordinate has
                        ' moved more than 2 units since it was last issued. Within 20 units the
                        ' coordinate counts as reached: both coordinates are cleared and the
                        ' driver gets a 5000 ms temporary car action.
                        If Car.Position.DistanceTo2D(targetCoord) > 20.0F Then
                            If targetCoord.DistanceTo2D(lastTargetCoord) > 2.0F Then
                                lastTargetCoord = targetCoord
                                Game.LoadAllPathNodes = True
                                [Function].Call("TASK_CAR_MISSION_COORS_TARGET", driver, Car, targetCoord.X, targetCoord.Y, targetCoord.Z, 4, 80.0, 3, 0, 9999999)
                            End If
                        Else
                            lastTargetCoord = Vector3.Zero
                            targetCoord = Vector3.Zero
                            driver.Task.ClearAll()
                            [Function].Call("TASK_CAR_TEMP_ACTION", driver, Car, 6, 5000)
                        End If
                    End If
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Stops the effects of every rocket launcher; tick calls it once the car or driver is
        ''' lost.
        ''' </summary>
        Public Sub stopRockets()
            For Each r In Config.rocketsCfg
                r.control.stopFX()
            Next
        End Sub

        ''' <summary>
        ''' Stops the spin sound and re-arms bPlayMGSpinSound, so the next aimAt starts it again;
        ''' while the flag is already set, a call does nothing.
        ''' </summary>
        Public Sub stopMG()
            If Not bPlayMGSpinSound Then
                bPlayMGSpinSound = True
                If MGSpinSoundID > -1 Then stopSound(MGSpinSoundID)
            End If
        End Sub

        ''' <summary>
        ''' Turns all configured guns toward pos. The yaw is the heading difference between the car
        ''' and the direction to pos, clamped to the largest angle_limit of all guns; e.g. a target
        ''' 50 degrees off with a largest limit of 30 clamps to 30 degrees, in radians. Returns
        ''' without a first gun base.
        ''' </summary>
        Public Sub aimAt(pos As Vector3)
            If Car Is Nothing OrElse Config.minigunsCfg.Count = 0 OrElse Config.minigunsCfg(0).Base Is Nothing Then Return

            Dim direction As Vector3 = Vector3.Normalize(pos - Car.Position)
            Dim heading As Double = Car.Heading
            Dim direc As Double = Helper.DirectionToHeading(direction)
            Dim headingOffset As Double = headingDiff(direc, heading)
            Dim radValue As Double = Helper.DegreeToRadian(headingOffset)
            Dim angleLimit As Double = 0
            For Each mg In Config.minigunsCfg
                If mg.angle_limit > angleLimit Then angleLimit = mg.angle_limit
            Next

            angleLimit = Helper.DegreeToRadian(angleLimit)
            If radValue > angleLimit Then
                radValue = angleLimit
            ElseIf radValue < angleLimit * -1 Then
                radValue = angleLimit * -1
            End If

            mgBarrelRotation.Z = radValue
            Dim radValuePitch As Double = Helper.DegreeToRadian(direction.X - Car.Rotation.X + 15.0F)
            If radValuePitch < -0.16 Then
                radValuePitch = -0.16
            ElseIf radValuePitch > 0.3 Then
                radValuePitch = 0.3
            End If

            ' World yaw in degrees for the aim: the relative yaw plus the car's own Z rotation.
            mgAimRotation.Z = Helper.RadianToDegree(mgBarrelRotation.Z) + Car.Rotation.Z
            ' For the player's car the aim pitch follows the camera plus 5 degrees, clamped to
            ' -10..26. The crosshair is drawn only if the point 50 units along the aim is visible,
            ' and its screen position is divided by the resolution; e.g. x 960 on a 1920-wide
            ' screen gives 0.5.
            If bPlayerCar Then
                mgAimRotation.X = Game.CurrentCamera.Rotation.X + 5.0F
                If mgAimRotation.X < -10.0F Then
                    mgAimRotation.X = -10.0F
                ElseIf mgAimRotation.X > 26.0F Then
                    mgAimRotation.X = 26.0F
                End If

                crossHairPos3D = Config.minigunsCfg(0).Base.Position + Helper.RotationToDirection(mgAimRotation) * 50.0F
                If myNative.isCoordVisible(crossHairPos3D, 1.0) Then
                    crossHairPos = myNative.CoordToScreen(crossHairPos3D)
                    crossHairPos.X = crossHairPos.X / Game.Resolution.Width
                    crossHairPos.Y = crossHairPos.Y / Game.Resolution.Height
                    bDrawCrosshair = True
                Else
                    bDrawCrosshair = False
                End If
            End If

            mgBaseRotation.Z = mgBarrelRotation.Z
            mgBaseRotation.X = mgBarrelRotation.X
            ' Advances the barrel's Y rotation by 10 per call and wraps it to 1 past 360, which
            ' produces the spin.
            mgBarrelRotation.Y += 10.0F
            If mgBarrelRotation.Y > 360.0F Then mgBarrelRotation.Y = 1

            For Each mg In Config.minigunsCfg
                mg.updateAttach(mgBaseRotation, mgBarrelRotation)
            Next

            ' Starting the spin sound takes two calls. The first only reserves a sound id; a later
            ' call plays it from the first gun base and clears bPlayMGSpinSound, so the sound is
            ' not restarted until stopMG re-arms it.
            If bPlayMGSpinSound AndAlso Config.minigunsCfg(0).spinSound <> "" Then
                If MGSpinSoundID = -1 Then
                    MGSpinSoundID = getSoundID()
                Else
                    playSoundFromObject(Config.minigunsCfg(0).spinSound, Config.minigunsCfg(0).Base, MGSpinSoundID)
                    bPlayMGSpinSound = False
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reuses a living, off-screen, non-player, non-mission ped with PedType above 2 within 200
        ''' units of the player. Otherwise it spawns one on pavement 25 units behind the camera, out
        ''' of view. Returns whether a driver exists.
        ''' </summary>
        Public Function createDriver() As Boolean
            If driver Is Nothing Then
                For Each p As Ped In World.GetPeds(Game.LocalPlayer.Character.Position, 200.0F)
                    If p IsNot Nothing AndAlso p.Health > 0 AndAlso Not p.isOnScreen AndAlso p.GetControllingPlayer Is Nothing AndAlso Not p.isRequiredForMission AndAlso p.PedType > 2 Then
                        driver = p
                        p.isRequiredForMission = True
                        Exit For
                    End If
                Next

                If driver Is Nothing Then driver = World.CreatePed("m_y_prison", World.GetNextPositionOnPavement(Game.CurrentCamera.Position - Game.CurrentCamera.Direction * 25.0F))
            End If

            ' The driver is marked mission-required, gets an enemy blip, and is added once to
            ' protectedPedsList.
            If driver IsNot Nothing Then
                driver.isRequiredForMission = True
                driverBlip = driver.AttachBlip()
                If driverBlip IsNot Nothing Then
                    driverBlip.Name = "Enemy"
                    driverBlip.Color = CType(9, BlipColor)
                    driverBlip.Scale = 0.9F
                    driverBlip.Display = CType(2, BlipDisplay)
                End If

                ' Bike riders get 5000 health and max health, other drivers 1000.
                If moModel.isBike Then
                    driver.MaxHealth = 5000
                    driver.Health = 5000
                Else
                    driver.MaxHealth = 1000
                    driver.Health = 1000
                End If

                driver.WillFlyThroughWindscreen = False
                [Function].Call("SET_CHAR_SUFFERS_CRITICAL_HITS", driver, False)

                If Not protectedPedsList.Contains(driver) Then protectedPedsList.Add(driver)
            End If

            Return (driver IsNot Nothing)
        End Function

        ''' <summary>
        ''' Claims a driveable, unclaimed car of the configured model whose driver is absent or
        ''' unprotected; otherwise it spawns one 35 units behind the camera. It then hardens the
        ''' car, builds the parts, guns and rockets, and attaches the parts unless the player
        ''' drives. Each candidate is checked in its own Try, so one failing vehicle is skipped.
        ''' </summary>
        Public Function createItens() As Boolean
            If Car Is Nothing Then
                For Each v As Vehicle In World.GetAllVehicles(Config.sModelName)
                    Try
                        If v IsNot Nothing AndAlso Not findDRCar(v) AndAlso [Function].Call(Of Boolean)("is_veh_driveable", v) Then
                            Dim d As Ped = v.GetPedOnSeat(VehicleSeat.Driver)
                            If d Is Nothing OrElse Not protectedPedsList.Contains(d) Then
                                ' An unprotected ped in the driver seat has its tasks cleared at
                                ' once before the car is taken over.
                                If d IsNot Nothing Then d.Task.ClearAllImmediately()
                                v.isRequiredForMission = True
                                Car = v
                                Car.Repair()
                                Exit For
                            End If
                        End If
                    Catch
                    End Try
                Next
            End If

            If Car Is Nothing Then Car = World.CreateVehicle(Config.sModelName, Game.CurrentCamera.Position - Game.CurrentCamera.Direction * 35.0F)
            If Car IsNot Nothing Then
                Car.isRequiredForMission = True
                Car.Visible = True
                myNative.setCarCollision(Car, True)
                If Not protectedCarsList.Contains(Car) Then protectedCarsList.Add(Car)

                For Each e In extraToDisableList
                    safeToggleExtraOff(Car, e, True)
                Next

                Car.PlaceOnGroundProperly()
                Car.CanTiresBurst = False
                [Function].Call("SET_CAR_ONLY_DAMAGED_BY_RELATIONSHIP_GROUP", Car, 0)
                [Function].Call("SET_CAR_STRONG", Car, 1)
                [Function].Call("SET_VEH_HAS_STRONG_AXLES", Car, 1)
                ' Body, petrol tank and engine all start at the configured health amount.
                Car.Health = Config.healthAmount
                Car.PetrolTankHealth = Config.healthAmount
                Car.EngineHealth = Config.healthAmount

                ' A part is created only if its model name is set and it does not exist yet, so
                ' repeat calls keep the earlier objects.
                If Config.backPartModel <> "" AndAlso BackPart Is Nothing Then BackPart = createObject(Config.backPartModel)
                If Config.roofModel <> "" AndAlso Roof Is Nothing Then Roof = createObject(Config.roofModel)
                If Config.seatDriverModel <> "" AndAlso SeatD Is Nothing Then SeatD = createObject(Config.seatDriverModel)
                If Config.seatPassengerModel <> "" AndAlso SeatP Is Nothing Then SeatP = createObject(Config.seatPassengerModel)

                For Each mg In Config.minigunsCfg
                    mg.createModels(Car)
                Next

                For Each r In Config.rocketsCfg
                    r.createModels(Car)
                    ' Each rocket control gets its own flight sound id.
                    r.control.flightSoundID = getSoundID()
                Next

                If driver <> Game.LocalPlayer.Character Then
                    attachSeatD()
                    attachSeatP()
                    attachRoof()
                    attachBackPart()
                End If

                ' Seeds the gun rotations and attachments by aiming 10 units straight ahead.
                aimAt(Car.Position + Car.Direction * 10.0F)
                safeToggleExtraOff(Car, extraRoof, False)
                safeToggleExtraOff(Car, extraBackPart, False)
                safeToggleExtraOff(Car, extraSeatD, False)
                safeToggleExtraOff(Car, extraSeatP, False)
            End If

            ' Success needs both a driver and a car, so createDriver has to run first.
            Return (driver IsNot Nothing AndAlso Car IsNot Nothing)
        End Function

        ''' <summary>
        ''' Reuses a world object of the model that findObject does not match and that is not
        ''' attached, resetting it to unfrozen, colliding and visible; otherwise spawns one 25 units
        ''' behind the camera. Any object returned is added to protectedObjects.
        ''' </summary>
        Public Shared Function createObject(sModel As String) As [Object]
            Dim newObj As [Object] = Nothing

            For Each objInWorld In World.GetAllObjects(sModel)
                Try
                    If objInWorld IsNot Nothing AndAlso Not findObject(objInWorld) AndAlso Not objInWorld.isAttachedSomewhere Then
                        objInWorld.Detach()
                        objInWorld.FreezePosition = False
                        objInWorld.Collision = True
                        objInWorld.Visible = True
                        newObj = objInWorld
                        Exit For
                    End If
                Catch
                End Try
            Next

            If newObj Is Nothing Then newObj = World.CreateObject(sModel, Game.CurrentCamera.Position - Game.CurrentCamera.Direction * 25.0F)
            If newObj IsNot Nothing Then protectedObjects.Add(newObj)

            Return newObj
        End Function

        ''' <summary>
        ''' Detaches a still-attached roof, pushes it up and backward with an offset force, plays a
        ''' clang from it and stamps timeSinceLastPartsReset. It then records the seat and time for
        ''' the ejection.
        ''' </summary>
        Public Sub ejectSeat(s As [Object])
            If Roof IsNot Nothing AndAlso Roof.isAttachedSomewhere Then
                safeToggleExtraOff(Car, extraRoof, True)
                timeSinceLastPartsReset = Now
                Roof.Detach()
                Roof.ApplyForce(Vector3.WorldUp * 5.0F - Car.Direction * 3.5F, Vector3.WorldNorth * 50.0F)
                Roof.Visible = True
                playSoundFromObject("ambient_clangs_and_drops_other_heavy", Roof, -1)
            End If

            timeToEjectSeat = Now
            seatToEject = s
        End Sub

        ''' <summary>
        ''' When the driver is gone or dead, or the car is not driveable, it removes the blip and
        ''' stops guns and rockets. For an AI car with auto-eject still set, it ejects the driver
        ''' seat and constructs a TCarToExplode for the car. It then runs the seat, back-part and
        ''' task ticks and each rocket control's tick.
        ''' </summary>
        Public Sub tick()
            If driver Is Nothing OrElse driver.Health < 0 OrElse Car Is Nothing OrElse Not [Function].Call(Of Boolean)("is_veh_driveable", Car) Then
                If driverBlip IsNot Nothing Then driverBlip.Delete()

                Try
                    stopMG()
                    stopRockets()
                Catch ex As Exception
                End Try

                If Not bPlayerCar AndAlso bAutoEject AndAlso Car IsNot Nothing AndAlso driver IsNot Nothing Then
                    ' Cleared first, so ejection and the TCarToExplode construction happen only
                    ' once per car.
                    bAutoEject = False
                    ejectSeat(SeatD)
                    Dim c As New TCarToExplode(Car)
                End If
            End If

            driver.WillFlyThroughWindscreen = False
            driver.WillUseCarsInCombat = True
            seatEjectTick()
            backPartTick()
            taskTick()

            For Each r In Config.rocketsCfg
                r.control.tick()
            Next
        End Sub

        ''' <summary>
        ''' While the back part is released, every 500 ms it rebuilds the list of vehicles within
        ''' 200 units and clears the already-hit set. In between, each listed vehicle above speed 5
        ''' touching the part is hit once, with the force offset along world north scaled by its
        ''' speed capped at 35; e.g. speed 50 uses 35.
        ''' </summary>
        Private Sub backPartTick()
            If backPartReleased Then
                If Now.Subtract(timeCheckBackpart).TotalMilliseconds > 500 Then
                    timeCheckBackpart = Now
                    backPartAffectedVehicles.Clear()
                    backPartAlreadyAffectedVehicles.Clear()

                    For Each v In World.GetVehicles(BackPart.Position, 200.0F)
                        If v IsNot Nothing Then backPartAffectedVehicles.Add(v)
                    Next
                End If

                For Each v In backPartAffectedVehicles
                    Try
                        If v IsNot Nothing AndAlso Not backPartAlreadyAffectedVehicles.Contains(v) AndAlso v.Speed > 5.0F AndAlso [Function].Call(Of Boolean)("IS_VEHICLE_TOUCHING_OBJECT", v, BackPart) Then
                            Dim carSpeed As Double = v.Speed
                            If carSpeed < 5 Then
                                carSpeed = 5
                            ElseIf carSpeed > 35 Then
                                carSpeed = 35
                            End If

                            v.ApplyForce(Vector3.WorldUp, Vector3.WorldNorth * carSpeed * -1.0F)
                            backPartAlreadyAffectedVehicles.Add(v)
                        End If
                    Catch
                    End Try
                Next
            End If
        End Sub
    End Class
End Class
