' Drives an AI race car and handles its upkeep: it turns the car's stored race points into a
' native task sequence for the driver, nudges steering, recovers stuck, flipped or drowned cars,
' retargets the driver toward a ped, fires the miniguns and releases attached objects. Route
' building shares routeTaskID across calls, so the order must be resetRoute, then addRoute for
' each point, then startRoute. reloadRoute runs that whole cycle over actualRacePoints, and
' checkCarStuck calls it after moving the car back to the road.
Imports GTA

Partial Public Class DeathRace
    Inherits GTA.Script

    Partial Private Class DR_Vehicle
        Public bResetRaceTasks As Boolean = False
        Public DistToNextPoint As Double
        Public customConfig As Boolean = False
        ''' <summary>
        ''' This vehicle's own list of race points, each numbered by addRoutePoint; reloadRoute
        ''' replays them in list order.
        ''' </summary>
        Public actualRacePoints As List(Of TRace.TRacePoint) = New List(Of TRace.TRacePoint)
        ''' <summary>
        ''' Reset to Now on every steeringHelper call where the car is not on all wheels, so a
        ''' correction only happens after more than 500 ms of continuous wheel contact.
        ''' </summary>
        Public timeOnAllWheels As Date = Now
        Public raceRankName As String
        Public actualLap As Short = 1
        Public minigunBullets As Integer = 3000
        Public rocketsCount As Integer = 3
        Public timeSinceLastRocketLaunch As Date = Now
        Public actualRocket As Short = -1
        ''' <summary>
        ''' -666 marks that no heading has been sampled yet; like a zero lastCarPos, it makes
        ''' steeringHelper skip correction until one call has stored a sample.
        ''' </summary>
        Private lastHeading As Double = -666
        Private lastCarPos As Vector3 = Vector3.Zero
        Public passenger As Ped = Nothing
        ''' <summary>
        ''' Rebuilds the driving task from scratch: it clears the driver's tasks, queues every
        ''' stored point through addRoute, then closes and starts the sequence.
        ''' </summary>
        Public Sub reloadRoute()
            Me.resetRoute()
            For Each rp As TRace.TRacePoint In actualRacePoints
                Me.addRoute(rp.pos)
            Next
            Me.startRoute()
        End Sub

        ''' <summary>
        ''' Compares the current heading with the one stored on the previous call and pushes the car
        ''' sideways by a force proportional to that difference, which damps sudden heading changes.
        ''' </summary>
        Public Sub steeringHelper() 'correct steering only when needed
            Try
                If Not Config.bUseSteeringHelpForAIDrivers Then Exit Sub
                Dim ang As Double, diff As Double, head As Double
                Dim onAllWheels As Boolean = Car.isOnAllWheels
                If Not onAllWheels Then timeOnAllWheels = Now

                ' The car is closer to its last position than a point 0.1 ahead of it is only when
                ' that last position lies behind the car, so corrections apply only while moving
                ' forward at speed above 5.
                If Car.Speed > 5 AndAlso lastHeading <> -666 AndAlso lastCarPos <> Vector3.Zero _
                    AndAlso (Car.Position.DistanceTo2D(lastCarPos) < Car.GetOffsetPosition(Vector3.RelativeFront * 0.1).DistanceTo2D(lastCarPos) _
                        AndAlso (Now.Subtract(timeOnAllWheels).TotalMilliseconds > 500)) Then
                    head = Car.Heading
                    ang = lastHeading
                    diff = SomeNativeCalls.headingDiff(ang, head)
                    ' Small jitter (|diff| up to 0.25) and large deliberate turns (1.5 and above)
                    ' are ignored; for example diff 1.0 gives a force of 0.25 to the right, and
                    ' diff -1.0 gives 0.25 to the left.
                    If Math.Abs(diff) > 0.25 AndAlso Math.Abs(diff) < 1.5 Then Car.ApplyForceRelative(Vector3.RelativeRight * diff * 0.25)
                End If

                ' The sample is stored on every call that gets past the early exit, so the next
                ' call always compares against this tick.
                lastCarPos = Car.Position
                lastHeading = Car.Heading
            Catch : End Try
        End Sub

        ''' <summary>
        ''' Builds a fresh TCarConfig and copies the settings field by field, creating new minigun
        ''' and rocket entries so this vehicle never shares list entries with cfg; runtime objects
        ''' such as Base, Barrel, Minigun and RocketObj are not copied.
        ''' </summary>
        Public Sub CopyCfg(ByVal cfg As DR_Vehicle)
            Config = New TCarConfig(cfg.Config.name, cfg.Config.sModelName)
            Config.bRemoveFromStreets = cfg.Config.bRemoveFromStreets
            Config.bUseSteeringHelpForAIDrivers = cfg.Config.bUseSteeringHelpForAIDrivers
            Config.backPartModel = cfg.Config.backPartModel
            Config.backPartVisibleWhenIdle = cfg.Config.backPartVisibleWhenIdle
            Config.seatDriverModel = cfg.Config.seatDriverModel
            Config.seatPassengerModel = cfg.Config.seatPassengerModel
            Config.roofModel = cfg.Config.roofModel
            Config.backPartOffset = cfg.Config.backPartOffset
            Config.backPartRotation = cfg.Config.backPartRotation
            Config.seatDriverOffset = cfg.Config.seatDriverOffset
            Config.seatDriverRotation = cfg.Config.seatDriverRotation
            Config.seatPassengerOffset = cfg.Config.seatPassengerOffset
            Config.seatPassengerRotation = cfg.Config.seatPassengerRotation
            Config.roofOffset = cfg.Config.roofOffset
            Config.roofRotation = cfg.Config.roofRotation
            For Each aux As TCarConfig.TMinigunCFG In cfg.Config.minigunsCfg
                Dim a As New TCarConfig.TMinigunCFG
                a.offsetBase = aux.offsetBase
                a.offsetBarrel = aux.offsetBarrel
                a.sBaseModel = aux.sBaseModel
                a.sBarrelModel = aux.sBarrelModel
                a.damage = aux.damage
                a.showBarrel = aux.showBarrel
                a.showBase = aux.showBase
                a.spinSound = aux.spinSound
                a.shootSound = aux.shootSound
                a.timeBetweenShoots = aux.timeBetweenShoots
                a.angle_limit = aux.angle_limit
                Config.minigunsCfg.Add(a)
            Next
            For Each aux As TCarConfig.TRocketsCfg In cfg.Config.rocketsCfg
                Dim a As New TCarConfig.TRocketsCfg
                a.offset = aux.offset
                a.sModel = aux.sModel
                a.control.PTFXExplosion = aux.control.PTFXExplosion
                a.control.soundExplosion = aux.control.soundExplosion
                a.control.explosionForce = aux.control.explosionForce
                a.control.fakeExplosionRadius = aux.control.fakeExplosionRadius
                ' Rockets protect this vehicle's own protectedPedsList, not the source vehicle's.
                a.control.protectedPedsList = protectedPedsList
                a.control.visibleWhenFlying = aux.control.visibleWhenFlying
                a.control.visibleWhenIdle = aux.control.visibleWhenIdle
                Config.rocketsCfg.Add(a)
            Next
        End Sub
        ''' <summary>
        ''' -1 means no sequence is open; addRoute opens one on its first call after resetRoute.
        ''' </summary>
        Private routeTaskID As Integer = -1
        Public Sub resetRoute()
            Me.routeTaskID = -1
            Me.driver.Task.ClearAll()
        End Sub
        ''' <summary>
        ''' The first call after a reset opens a sequence and flushes the route; every call then
        ''' appends one point to that open sequence.
        ''' </summary>
        Public Sub addRoute(ByVal pos As Vector3)
            If Me.routeTaskID = -1 Then
                Dim sequenceID As New GTA.Native.Pointer(GetType(Integer))
                GTA.Native.Function.Call("OPEN_SEQUENCE_TASK", sequenceID)
                Me.routeTaskID = CInt(sequenceID.Value)
                GTA.Native.Function.Call("TASK_FLUSH_ROUTE")
            End If
            GTA.Native.Function.Call("TASK_EXTEND_ROUTE", pos.X, pos.Y, pos.Z)
        End Sub
        ''' <summary>
        ''' The new point's id is its 1-based position, so with 3 points stored it gets id 4.
        ''' lastRacePoint is cleared, so checkCarStuck uses the nearest street until a point is set
        ''' again. Player cars only record the point.
        ''' </summary>
        Public Sub addRoutePoint(ByVal point As TRace.TRacePoint)
            'create a new point avoiding to use the same point created in route editor
            Dim p As New TRace.TRacePoint
            p.pos = point.pos
            p.id = Me.actualRacePoints.Count + 1
            Me.actualRacePoints.Add(p)
            Me.lastRacePoint = Nothing
            If Me.bPlayerCar Then
            Else 'if is not a player car then add to route-list
                Me.addRoute(p.pos)
            End If
        End Sub
        Public Sub startRoute()
            If Not Me.bPlayerCar Then
                ' The drive task comes after the route points inside the same sequence, so the
                ' driver follows all queued points at speed 80.
                GTA.Native.Function.Call("TASK_DRIVE_POINT_ROUTE_ADVANCED", Me.driver, Me.Car, 80.0, 0, Me.Car.Model.Hash, 2) 'set speed to 80
                GTA.Native.Function.Call("CLOSE_SEQUENCE_TASK", Me.routeTaskID)
                GTA.Native.Function.Call("TASK_PERFORM_SEQUENCE", Me.driver, Me.routeTaskID)
                ' The sequence id is cleared once handed to the driver, and the driver keeps
                ' performing it.
                GTA.Native.Function.Call("CLEAR_SEQUENCE_TASK", Me.routeTaskID)
            End If
        End Sub
        Private lastCheckpoint As Vector3 = Vector3.Zero
        Private avgSpeed As Double = 0
        ''' <summary>
        ''' avgSpeed halves the old weight each call: from 10 with the car standing still it goes 5,
        ''' 2.5, 1.25, so the third still call counts as stuck. timeStuck works as a deadline that
        ''' is pushed 3 s ahead whenever the car is fine, so recovery needs the problem to last past
        ''' that deadline plus 2 s, about 5 s after the last normal call.
        ''' </summary>
        Public Sub checkCarStuck() 'here we do several jobs
            Try
                'check car average speed
                avgSpeed = (avgSpeed + Me.Car.Speed) / 2
                'check if car is NOT attack mode
                If targetPed IsNot Nothing Then
                    ' While chasing a ped within 100 m, or a coordinate within 20 m, stuck checks
                    ' are skipped for 15 s after timeStuck; avgSpeed is still updated.
                    If Now.Subtract(Me.timeStuck).TotalMilliseconds < 15000 AndAlso Me.targetPed.Position.DistanceTo(Me.Car.Position) < 100 Then Exit Sub
                End If
                If targetCoord <> Vector3.Zero Then
                    If Now.Subtract(Me.timeStuck).TotalMilliseconds < 15000 AndAlso targetCoord.DistanceTo(Me.Car.Position) < 20 Then Exit Sub
                End If
                Dim dToPaveTo As Double = Me.Car.Position.DistanceTo2D(World.GetNextPositionOnPavement(Me.Car.Position)),
                    dToStreet As Double = Me.Car.Position.DistanceTo2D(World.GetNextPositionOnStreet(Me.Car.Position)),
                    newHeading As Double
                'check if car is stuck or is upside down
                If (Me.Car.isUpsideDown AndAlso avgSpeed <= 5) OrElse _
                    (avgSpeed <= 2) OrElse GTA.Native.Function.Call(Of Boolean)("IS_CAR_IN_WATER", Me.Car) Then
                    If Now.Subtract(Me.timeStuck).TotalMilliseconds > 2000 Then
                        ' The heading is captured before the repair and move so the car faces the
                        ' same way afterwards.
                        newHeading = Me.Car.Heading
                        Me.Car.Repair()
                        Me.Car.PlaceOnGroundProperly()
                        ' During a race the car respawns 3 m above the last race point passed;
                        ' otherwise it goes 3 m above the nearest street position.
                        If RE_editRace IsNot Nothing AndAlso RE_editRace.InRace AndAlso Me.lastRacePoint IsNot Nothing Then
                            Me.Car.Position = Me.lastRacePoint.pos + Vector3.WorldUp * 3
                        Else
                            Me.Car.Position = World.GetNextPositionOnStreet(Me.Car.Position) + Vector3.WorldUp * 3
                        End If
                        Me.Car.Heading = newHeading
                        Me.Car.Speed = 1
                        ' The driver's tasks have to be rebuilt from the new position, so the
                        ' whole route is re-queued.
                        Me.reloadRoute()
                        Me.timeStuck = Now.Add(New TimeSpan(0, 0, 0, 0, 3000)) 'wait some sec before to check again
                    End If
                Else    'if we are normal then just update the time
                    Me.timeStuck = Now.Add(New TimeSpan(0, 0, 0, 0, 3000)) 'wait some sec before to check again
                End If
            Catch : End Try
        End Sub


        ''' <summary>
        ''' Hides every attached object and drops it from protectedObjects, releases the car and
        ''' driver, and deletes the blip. Errors from stopping the weapons are swallowed so the rest
        ''' of the release still happens.
        ''' </summary>
        Public Sub free()
            For Each c As TCarConfig.TMinigunCFG In Config.minigunsCfg
                OH.hideObject(c.Base, True)
                OH.hideObject(c.Barrel, True)
                If protectedObjects.Contains(c.Base) Then protectedObjects.Remove(c.Base)
                If protectedObjects.Contains(c.Barrel) Then protectedObjects.Remove(c.Barrel)
            Next
            For Each c As TCarConfig.TRocketsCfg In Config.rocketsCfg
                OH.hideObject(c.RocketObj, True)
                If protectedObjects.Contains(c.RocketObj) Then protectedObjects.Remove(c.RocketObj)
            Next
            OH.hideObject(Me.BackPart, True)
            OH.hideObject(Me.Roof, True)
            OH.hideObject(Me.SeatD, True)
            OH.hideObject(Me.SeatP, True)
            If protectedObjects.Contains(Me.BackPart) Then protectedObjects.Remove(Me.BackPart)
            If protectedObjects.Contains(Me.Roof) Then protectedObjects.Remove(Me.Roof)
            If protectedObjects.Contains(Me.SeatD) Then protectedObjects.Remove(Me.SeatD)
            If protectedObjects.Contains(Me.SeatP) Then protectedObjects.Remove(Me.SeatP)

            myNative.NoLongerNeededSafely(Me.Car)
            myNative.NoLongerNeededSafely(Me.driver)

            If Me.driverBlip IsNot Nothing Then Me.driverBlip.Delete()
            Try
                Me.stopMG()
                Me.stopRockets()
            Catch ex As Exception
            End Try
        End Sub
        Public resetTaskTargetPed As Boolean = True
        Public targetCoord As Vector3 = Vector3.Zero    'if is not Vector3.Zero then drive to that point
        Private lastTargetCoord As Vector3 = Vector3.Zero
        Private timeReTask As Date = Now
        ''' <summary>
        ''' Replaces the driver's task with a one-point route to the ped's position at call time, so
        ''' following a moving ped needs repeated calls. The speed is 80 unless the ped is within
        ''' 100 m and moving slower than 15; for example, 60 m away in a car at 10 gives 20, while
        ''' 150 m away always gives 80. This overwrites routeTaskID, so the race route must be
        ''' rebuilt with reloadRoute. Nothing happens when p is Nothing.
        ''' </summary>
        Public Sub setTargetPed(ByVal p As Ped)
            If p IsNot Nothing Then
                targetPed = p
                'calculate speed based on vehicle speed at the time of checking
                Dim dest As Vector3 = p.Position, dis As Double = dest.DistanceTo(Me.Car.Position),
                    speed As Double = 80
                If dis < 100 Then 'adjust vehicle speed when dist is less than 100
                    Dim s As Double
                    ' A ped in a vehicle is judged by the vehicle's speed; one on foot by the
                    ' length of its own velocity.
                    If p.CurrentVehicle IsNot Nothing Then
                        s = p.CurrentVehicle.Speed
                    Else
                        s = p.Velocity.Length
                    End If
                    If s < 15 Then speed = 20
                End If
                ' Path nodes are loaded for the whole map before the route is planned.
                GTA.Game.LoadAllPathNodes = True
                Dim sequenceID As New GTA.Native.Pointer(GetType(Integer))
                GTA.Native.Function.Call("OPEN_SEQUENCE_TASK", sequenceID)
                Me.routeTaskID = CInt(sequenceID.Value)
                GTA.Native.Function.Call("TASK_FLUSH_ROUTE")
                GTA.Native.Function.Call("TASK_EXTEND_ROUTE", p.Position.X, p.Position.Y, p.Position.Z)
                GTA.Native.Function.Call("TASK_DRIVE_POINT_ROUTE_ADVANCED", Me.driver, Me.Car, speed, 0, Me.Car.Model.Hash, 2)
                GTA.Native.Function.Call("CLOSE_SEQUENCE_TASK", Me.routeTaskID)
                GTA.Native.Function.Call("TASK_PERFORM_SEQUENCE", Me.driver, Me.routeTaskID)
                GTA.Native.Function.Call("CLEAR_SEQUENCE_TASK", Me.routeTaskID)
                resetTaskTargetPed = False
            End If
        End Sub
        ''' <summary>
        ''' Scares peds within 50 m (the helper differs for player and AI cars), then fires every
        ''' minigun. The shoot sound plays at most once per call, from the Base of the first gun
        ''' whose shoot succeeds, and only if that gun has a sound set.
        ''' </summary>
        Public Sub shootAt(ByVal pos As Vector3)
            Dim bFirstShot As Boolean = True
            If bPlayerCar Then
                myNative.scarePeds(Car.Position, 50, 3)
            Else
                myNative.scarePedsAux(Car.Position, 50, vehicleType.Car, driver)
            End If
            For Each c As TCarConfig.TMinigunCFG In Config.minigunsCfg
                If c.Minigun.shoot(pos) Then
                    If bFirstShot Then
                        bFirstShot = False
                        If c.shootSound <> "" Then SomeNativeCalls.playSoundFromObject(c.shootSound, c.Base, -1)
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' A ped counts as in front when it is closer to a point 2 m ahead of the car than to the
        ''' car's centre. The car's facing direction is then projected out to the ped's distance,
        ''' and the ped must lie within half that distance of the projected point. For example, a
        ''' ped 20 m away must be within 10 m of the point 20 m straight ahead.
        ''' </summary>
        Private Function isInFrontOffCar(ByVal p As Ped) As Boolean
            Dim bInFront As Boolean
            Dim dist As Double
            Dim frontPos As Vector3
            Dim bAlwaysCheck As Boolean = True
            If Not (bAlwaysCheck OrElse (RE_editRace IsNot Nothing AndAlso RE_editRace.InRace)) Then
                Return False
            Else
                bInFront = p.Position.DistanceTo2D(Car.Position) > p.Position.DistanceTo2D(Car.GetOffsetPosition(Vector3.RelativeFront * 2))
                If bInFront Then
                    dist = p.Position.DistanceTo(Car.Position)
                    frontPos = Car.Position + GTA.Helper.RotationToDirection(Car.Rotation) * dist
                End If
                ' When bInFront is False, AndAlso stops before frontPos and dist are read, so
                ' their unset values are never used.
                Return bInFront AndAlso frontPos.DistanceTo(p.Position) < dist * 0.5
            End If
        End Function
        ''' <summary>
        ''' Respawn spot used by checkCarStuck during a race; addRoutePoint resets it to Nothing.
        ''' </summary>
        Public lastRacePoint As TRace.TRacePoint = Nothing
        ''' <summary>
        ''' Deadline rather than a timestamp: checkCarStuck keeps it up to 3 s in the future.
        ''' </summary>
        Public timeStuck As Date = Now
        Private timeToEjectSeat As Date = Now
        Public extraRoof As Short = 4
        Public extraSeatD As Short = 3
        Public extraSeatP As Short = 2
        Public extraBackPart As Short = 1
        Public Initialize As Boolean = True
        Public bDrawCrosshair As Boolean = False
        Private backPartReleased As Boolean = False
        Private timeCheckBackpart As Date = Now
        Private backPartAffectedVehicles As New List(Of Vehicle)
        Private backPartAlreadyAffectedVehicles As New List(Of Vehicle)
        Private bPlayMGSpinSound As Boolean = True  'if machineguns SpinSound is not playing, then play it on next shoot, then set it to false
        Public MGSpinSoundID As Integer = -1
        ''' <summary>
        ''' When True, addRoutePoint and startRoute leave the driver's tasks alone, and shootAt uses
        ''' the player variant of the ped-scaring call.
        ''' </summary>
        Public bPlayerCar As Boolean = False
        Public extraToDisableList As New List(Of Short)
        Private timeShooting As Date = Now
        Private bShooting As Boolean = False
        Private timeAimingAtTarget As Date = Now
        Private bAimAtTarget As Boolean = False
        Private bAutoEject As Boolean = True
    End Class
End Class
