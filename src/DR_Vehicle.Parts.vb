' Holds per-car configuration and the handling of a DeathRace vehicle's loose parts: the seat,
' roof and back-part objects, plus minigun and rocket sub-configurations. Each sub-configuration's
' createModels builds its objects with DR_Vehicle.createObject and passes them to a TMinigun or
' TRocket controller. The attach methods place each part at the offset and rotation stored in
' Config. seatEjectTick must be called repeatedly after seatToEject and timeToEjectSeat are set;
' it waits 500 ms before throwing the seat and its occupant clear. TCarToExplode registers itself
' in carsToExplode and explodes its car once its tick runs more than 4 seconds after creation.
Imports GTA
Imports GTA.Native

Partial Public Class DeathRace
    Inherits Script


    Partial Private Class DR_Vehicle
        ''' <summary>
        ''' Settings for one named car model, with defaults that apply when a loader leaves a field
        ''' unset. A car can have any number of minigun and rocket entries.
        ''' </summary>
        Class TCarConfig
            Public healthAmount As Integer = 15000
            Public bRemoveFromStreets As Boolean = True
            Public bUseSteeringHelpForAIDrivers As Boolean = False '5jan2014

            Public backPartModel As String = ""
            Public backPartVisibleWhenIdle As Boolean = False

            Public seatDriverModel As String = ""
            Public seatPassengerModel As String
            Public roofModel As String

            'there is no longer an extraseat config, the extra seat are defined
            'by the car model.

            Public backPartOffset, backPartRotation As Vector3
            Public seatDriverOffset, seatDriverRotation As Vector3
            Public seatPassengerOffset, seatPassengerRotation As Vector3
            Public roofOffset, roofRotation As Vector3

            Class TMinigunCFG
                Public offsetBase, offsetBarrel As Vector3
                Public angle_limit As Double = 34

                Public sBaseModel As String = "dr_mgbase"
                Public sBarrelModel As String = "dr_mgbarrel"

                Public car As Vehicle = Nothing
                Public [Base] As [Object] = Nothing
                Public Barrel As [Object] = Nothing
                Public Minigun As TMinigun
                Public OkToUse As Boolean = False

                'new settings!
                Public timeBetweenShoots As Short = 30
                Public showBase As Boolean = True
                Public showBarrel As Boolean = True
                Public shootSound As String = "heli_minigun_shot"
                Public spinSound As String = "minigun_spin_loop"
                Public damage As Short = 50

                ''' <summary>
                ''' Re-attaches each part with new rotations while keeping its configured offset. A
                ''' part that failed to create is skipped.
                ''' </summary>
                Public Sub updateAttach(baseRot As Vector3, barrelRot As Vector3)
                    If Not Barrel Is Nothing Then
                        Barrel.AttachToVehicle(car, offsetBarrel, barrelRot)
                    End If

                    If Not [Base] Is Nothing Then
                        [Base].AttachToVehicle(car, offsetBase, baseRot)
                    End If
                End Sub
                ''' <summary>
                ''' OkToUse is true only when both the base and the barrel objects exist. If only
                ''' one of them was created, it stays assigned here, but no TMinigun is built for
                ''' it.
                ''' </summary>
                Public Function createModels(attachTo As Vehicle) As Boolean
                    car = attachTo
                    Barrel = DR_Vehicle.createObject(sBarrelModel)
                    [Base] = DR_Vehicle.createObject(sBaseModel)

                    OkToUse = Not (Barrel Is Nothing OrElse [Base] Is Nothing)

                    If OkToUse = True Then
                        Minigun = New TMinigun
                        ' The base object is the one the minigun fires from. The muzzle effect
                        ' sits at 0.7 of the shot offset along the car part's front direction.
                        Minigun.obj = [Base]
                        Minigun.shootOffset = Vector3.RelativeFront
                        Minigun.FXOffset = Vector3.RelativeFront * 0.7

                        Minigun.timeWaitShootAgain = Me.timeBetweenShoots
                        Minigun.muzSize = 0.3
                        Minigun.recoilAmount = 0.3
                        Minigun.damage = Me.damage
                        Minigun.traceSize = 2

                        Barrel.Visible = Me.showBarrel
                        [Base].Visible = Me.showBase
                    End If
                    Return OkToUse
                End Function
            End Class

            Class TRocketsCfg
                Public offset As Vector3
                Public sModel As String = "cj_rpg_rocket"
                Public car As Vehicle = Nothing
                Public RocketObj As [Object] = Nothing
                Public control As New TRocket
                ''' <summary>
                ''' Returns True exactly when the rocket object was created. Only in that case is it
                ''' handed to the TRocket controller and attached at the configured offset.
                ''' </summary>
                Public Function createModels(attachTo As Vehicle) As Boolean
                    car = attachTo
                    RocketObj = DR_Vehicle.createObject(sModel)
                    If Not RocketObj Is Nothing Then
                        control.Rocket = Me.RocketObj
                        control.carToAttach = Me.car
                        control.attachOffset = Me.offset
                        control.attach()
                    End If
                    createModels = Not RocketObj Is Nothing
                End Function
            End Class

            Public minigunsCfg As New List(Of TMinigunCFG) '2jan2014
            Public rocketsCfg As New List(Of TRocketsCfg)
            Public name As String
            Public sModelName As String
            ''' <summary>
            ''' Both list fields start empty, so a config built only through this constructor has no
            ''' weapons.
            ''' </summary>
            Sub New(sName As String, sCarModel As String)
                Me.name = sName
                Me.sModelName = sCarModel
            End Sub
        End Class

        Private Sub seatEjectTick()
            ' Nothing happens until 500 ms after timeToEjectSeat. Once that time has passed,
            ' seatToEject is cleared even if Car is Nothing, so the eject runs at most once per
            ' request.
            If Not (seatToEject Is Nothing) Then
                If Now.Subtract(timeToEjectSeat).TotalMilliseconds > 500 Then
                    Dim force, carPos As Vector3
                    Dim carOccupant As Ped
                    If Not (Car Is Nothing) Then
                        'bug 1jan2014
                        carOccupant = Nothing
                        Dim relative2seat As Vector3
                        ' If seatToEject is neither seat, relative2seat keeps its zero default and
                        ' carOccupant stays Nothing. The push then starts from the car's centre
                        ' line and no ped is moved.
                        If seatToEject = SeatD Then
                            carOccupant = Car.GetPedOnSeat(VehicleSeat.Driver)
                            relative2seat = Vector3.RelativeLeft
                            safeToggleExtraOff(Car, extraSeatD, True)
                        ElseIf seatToEject = SeatP Then
                            carOccupant = Car.GetPedOnSeat(VehicleSeat.RightFront)
                            relative2seat = Vector3.RelativeRight
                            safeToggleExtraOff(Car, extraSeatP, True)
                        End If
                        ' carPos is one unit above the seat side. Subtracting the seat-side point
                        ' leaves the car's local up direction in world space, with a length of
                        ' about 1.
                        carPos = Car.GetOffsetPosition(Vector3.RelativeTop * 1 + relative2seat)
                        force = carPos - Car.GetOffsetPosition(relative2seat) 'default seat ejection direction
                        If Not (seatToEject Is Nothing) AndAlso seatToEject.isAttachedSomewhere Then
                            seatToEject.Detach()
                            ' The push is twenty times that up vector plus the car's motion. At
                            ' speed 10, the seat gets 3.5 units of forward push and the ped gets
                            ' 5, so the ped moves ahead of the seat.
                            seatToEject.ApplyForce(force * 20 + Car.Direction * Car.Speed * 0.35, Vector3.WorldNorth * 0.1)

                            seatToEject.Visible = True

                            triggerPTFXOnObject("shot_directed_steam", seatToEject, Vector3.Zero, New Vector3(0, 180, 0), 0.25)
                            'jet thrusters blow off steam.
                            playSoundFromObject("shot_directed_steam", seatToEject, -1)

                            If Not (carOccupant Is Nothing) Then
                                ' The occupant is warped out to carPos, the same point the eject
                                ' direction was measured from. The ragdoll lasts 3000 ms so the
                                ' force is applied to a limp body.
                                Native.Function.Call("WARP_CHAR_FROM_CAR_TO_COORD", carOccupant, carPos.X, carPos.Y, carPos.Z)
                                carOccupant.ForceRagdoll(3000, True)
                                carOccupant.ApplyForce(force * 20 + Car.Direction * Car.Speed * 0.5)

                                bTriggerParachute = True
                                timeWaitTriggerParachute = Now 'wait x seconds until you try to salvage npc
                            End If
                        End If
                    End If
                    seatToEject = Nothing
                    ' When the eject is not automatic, the car leaves the race: its weapons are
                    ' stopped and it is removed from DRCarsList.
                    If Not bAutoEject Then
                        stopMG()
                        stopRockets()
                        DRCarsList.Remove(Me)
                    End If
                End If
            End If
        End Sub


        Public Sub DetachBackPart()
            ' Acts only while the back part is still attached, so repeated calls do nothing until
            ' attachBackPart runs again.
            If Not (BackPart Is Nothing) AndAlso BackPart.isAttachedSomewhere Then
                playSoundFromObject("collisions_collisions_heavy_1", BackPart, -1)
                timeSinceLastPartsReset = Now
                ' The car's speed is stored before the part is detached and pushed, then written
                ' back at the end, so the car keeps its speed through the release.
                Dim vSpeed As Double = Car.Speed
                BackPart.Detach()
                BackPart.Collision = True
                BackPart.Visible = True
                If Not Car Is Nothing Then
                    ' The force points against the car's heading and grows with speed. At speed
                    ' 20, the part gets a push of 20 backwards.
                    BackPart.ApplyForce(Car.Direction * Car.Speed * -1, Vector3.WorldNorth * -2)
                End If
                safeToggleExtraOff(Car, extraBackPart, True)
                BackPart.Visible = True
                'makes it roll
                Native.Function.Call("SET_OBJECT_PHYSICS_PARAMS", BackPart, 10000.0, -10.0, 0, 0, 0, 0)

                backPartReleased = True
                ' TimeSpan(1, 1, 1) is 1 hour, 1 minute and 1 second, so any elapsed-time check on
                ' timeCheckBackpart already reads at least 3661 seconds.
                timeCheckBackpart = Now.Subtract(New TimeSpan(1, 1, 1))

                Car.Speed = vSpeed
            End If
        End Sub

        ''' <summary>
        ''' Unfreezing the seat and turning collision on lets it move with the car. It stays hidden
        ''' while attached; an eject makes it visible and passes True to safeToggleExtraOff, and
        ''' this call passes False to undo that.
        ''' </summary>
        Public Sub attachSeatD()
            If Not (Me.SeatD Is Nothing) Then
                Me.SeatD.FreezePosition = False
                Me.SeatD.Collision = True
                Me.SeatD.Visible = False
                Me.SeatD.AttachToVehicle(Car, Me.Config.seatDriverOffset, Me.Config.seatDriverRotation)
                safeToggleExtraOff(Car, extraSeatD, False)
            End If
        End Sub

        Public Sub attachSeatP()
            If Not (Me.SeatP Is Nothing) Then
                Me.SeatP.FreezePosition = False
                Me.SeatP.Collision = True
                Me.SeatP.Visible = False
                Me.SeatP.AttachToVehicle(Car, Me.Config.seatPassengerOffset, Me.Config.seatPassengerRotation)
                safeToggleExtraOff(Car, extraSeatP, False)
            End If
        End Sub

        Public Sub attachRoof()
            If Not (Me.Roof Is Nothing) Then
                Me.Roof.FreezePosition = False
                Me.Roof.Collision = True
                Me.Roof.Visible = False
                Me.Roof.AttachToVehicle(Car, Me.Config.roofOffset, Me.Config.roofRotation)
                safeToggleExtraOff(Car, extraRoof, False)
            End If
        End Sub

        Public Sub attachBackPart()
            If Not (Me.BackPart Is Nothing) Then
                Me.BackPart.FreezePosition = False
                Me.BackPart.Collision = True
                ' Unlike the seats and the roof, the back part's visibility while attached comes
                ' from the config. backPartReleased is reset so that DetachBackPart can fire
                ' again.
                Me.BackPart.Visible = Me.Config.backPartVisibleWhenIdle
                Me.BackPart.AttachToVehicle(Car, Me.Config.backPartOffset, Me.Config.backPartRotation)
                backPartReleased = False
                safeToggleExtraOff(Car, extraBackPart, False)
            End If
        End Sub

    End Class
    

    ''' <summary>
    ''' Runs a delayed explosion. The constructor adds the instance to carsToExplode, so
    ''' carsToExplode owns its lifetime.
    ''' </summary>
    Private Class TCarToExplode
        Dim car As Vehicle = Nothing
        Dim timer As Date
        Sub New(c As Vehicle)
            car = c
            timer = Now
            carsToExplode.Add(Me)
        End Sub
        Sub tick()
            ' After 4000 ms the car is exploded. Any exception from Explode is swallowed, so the
            ' entry is still removed from carsToExplode and that list changes during the tick.
            If Now.Subtract(timer).TotalMilliseconds > 4000 Then
                Try
                    car.Explode()
                Catch
                End Try

                carsToExplode.Remove(Me)
            End If
        End Sub
    End Class

End Class
