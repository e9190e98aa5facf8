Imports GTA
Imports GTA.Native

''' <summary>
''' One rocket launcher on a car. The rocket object waits on the car; when shot it flies by script
''' along its direction and explodes at the first vehicle or ped it comes near, at the ground or at
''' the end of its range, then goes back on the car for the next launch.
''' </summary>
Public Class TRocket
    Public Rocket As [Object]
    Public carToAttach As Vehicle
    Public attachOffset As Vector3
    Public PTFXExplosion As String = "exp_rocket"
    Public soundExplosion As String = "explosions_rocket"
    Public explosionForce As Double = 1
    ''' <summary>Vehicles and peds within it are pushed away from the explosion.</summary>
    Public fakeExplosionRadius As Double = 8
    ''' <summary>Peds the rocket neither explodes at nor pushes.</summary>
    Public protectedPedsList As New List(Of Ped)
    Public visibleWhenFlying As Boolean = True
    Public visibleWhenIdle As Boolean = True
    Public flightSoundID As Integer = -1

    Private Const flightSpeed As Double = 60
    Private Const range As Double = 300
    Private bFlying As Boolean = False
    Private direction As Vector3
    Private launchPos As Vector3
    Private timeLastMove As DateTime

    ''' <summary>
    ''' Puts the rocket on its car, ready for the next launch.
    ''' </summary>
    Public Sub attach()
        If Rocket Is Nothing OrElse Not Rocket.Exists() OrElse carToAttach Is Nothing Then Exit Sub
        bFlying = False
        Rocket.FreezePosition = False
        Rocket.Collision = False
        Rocket.AttachToVehicle(carToAttach, attachOffset, Vector3.Zero)
        Rocket.Visible = visibleWhenIdle
    End Sub

    ''' <summary>
    ''' Launches the waiting rocket; False while it is flying or not on its car.
    ''' </summary>
    Public Function shoot(ByVal dir As Vector3) As Boolean
        If bFlying OrElse Rocket Is Nothing OrElse Not Rocket.Exists() OrElse Not Rocket.isAttachedSomewhere Then Return False
        direction = Vector3.Normalize(dir)
        Rocket.Detach()
        ' Flown by tick, not by the game's physics.
        Rocket.FreezePosition = True
        Rocket.Rotation = Helper.DirectionToRotation(direction, 0)
        Rocket.Visible = visibleWhenFlying
        launchPos = Rocket.Position
        timeLastMove = Now
        bFlying = True
        SomeNativeCalls.playSoundFromObject("rocket_flight_loop", Rocket, flightSoundID)
        SomeNativeCalls.triggerPTFXOnObject("weap_rocket_trail", Rocket, Vector3.Zero, Vector3.Zero, 1)
        Return True
    End Function

    Public Sub tick()
        If Not bFlying Then Exit Sub
        If Not Rocket.Exists() Then bFlying = False : Exit Sub
        Dim pos As Vector3 = Rocket.Position + direction * CSng(flightSpeed * Now.Subtract(timeLastMove).TotalSeconds)
        timeLastMove = Now
        Rocket.Position = pos

        Dim bHit As Boolean = pos.Z <= World.GetGroundPosition(pos, GroundType.Closest).Z OrElse pos.DistanceTo(launchPos) > range
        For Each v As Vehicle In World.GetVehicles(pos, 4)
            If v <> carToAttach Then bHit = True
        Next
        For Each p As Ped In World.GetPeds(pos, 2)
            If Not protectedPedsList.Contains(p) Then bHit = True
        Next
        If bHit Then explode(pos)
    End Sub

    Private Sub explode(ByVal pos As Vector3)
        Native.Function.Call("TRIGGER_PTFX", PTFXExplosion, pos.X, pos.Y, pos.Z, 0, 0, 0, 1.0)
        SomeNativeCalls.playSoundFromPos(soundExplosion, pos)
        Native.Function.Call("ADD_EXPLOSION", pos.X, pos.Y, pos.Z, 4, explosionForce, True, False, 0.5)
        ' The push fades from full force at the centre to none at fakeExplosionRadius.
        For Each e As Entity In World.GetVehicles(pos, fakeExplosionRadius).Cast(Of Entity).Concat(World.GetPeds(pos, fakeExplosionRadius))
            If e <> carToAttach AndAlso Not protectedPedsList.Contains(TryCast(e, Ped)) Then
                Dim strength As Double = explosionForce * 10 * (1 - e.Position.DistanceTo(pos) / fakeExplosionRadius)
                e.ApplyForce((Vector3.Normalize(e.Position - pos) + Vector3.WorldUp) * CSng(strength))
            End If
        Next
        stopFX()
        attach()
    End Sub

    ''' <summary>
    ''' Stops the flight sound and the trail.
    ''' </summary>
    Public Sub stopFX()
        If flightSoundID > -1 Then SomeNativeCalls.stopSound(flightSoundID)
        If Rocket IsNot Nothing AndAlso Rocket.Exists() Then Native.Function.Call("REMOVE_PTFX_FROM_OBJECT", Rocket)
    End Sub
End Class
