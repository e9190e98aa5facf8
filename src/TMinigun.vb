Imports GTA
Imports GTA.Native

''' <summary>
''' One machine gun on a car: fires single bullets from its object with a muzzle flash, a tracer
''' and recoil, no faster than timeWaitShootAgain allows.
''' </summary>
Public Class TMinigun
    Public obj As [Object]
    ''' <summary>Where the bullets leave, relative to obj.</summary>
    Public shootOffset As Vector3
    ''' <summary>Where the muzzle flash shows, relative to obj.</summary>
    Public FXOffset As Vector3
    Public timeWaitShootAgain As Integer = 30
    Public muzSize As Double = 0.3
    Public recoilAmount As Double = 0.3
    Public damage As Integer = 50
    Public traceSize As Double = 2
    Private timeLastShot As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Fires one bullet at pos; False while the gun waits between shots or has no object.
    ''' </summary>
    Public Function shoot(ByVal pos As Vector3) As Boolean
        If obj Is Nothing OrElse Not obj.Exists() OrElse Now.Subtract(timeLastShot).TotalMilliseconds < timeWaitShootAgain Then Return False
        timeLastShot = Now
        Dim startPos As Vector3 = obj.GetOffsetPosition(shootOffset)
        Dim dir As Vector3 = Vector3.Normalize(pos - startPos)
        Native.Function.Call("FIRE_SINGLE_BULLET", startPos.X, startPos.Y, startPos.Z, pos.X, pos.Y, pos.Z, damage)
        Dim fxPos As Vector3 = obj.GetOffsetPosition(FXOffset)
        Native.Function.Call("TRIGGER_PTFX", "muz_machine", fxPos.X, fxPos.Y, fxPos.Z, 0, 0, obj.Heading, muzSize)
        Dim traceEnd As Vector3 = startPos + dir * CSng(traceSize)
        Native.Function.Call("DRAW_LINE", startPos.X, startPos.Y, startPos.Z, traceEnd.X, traceEnd.Y, traceEnd.Z, 255, 220, 120, 255)
        ' The kick pushes the gun back along the shot; the next aim puts it in place again.
        obj.ApplyForce(dir * CSng(-recoilAmount))
        Return True
    End Function
End Class
