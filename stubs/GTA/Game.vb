' Stand-in for the game host API: Game (keys, cameras, console, screen) and World (creating and
' finding things in the flat in-memory world).
Imports System.Drawing

Namespace GTA
    Public Enum GameKey
        Forward
        Backward
        MoveLeftOnly
        MoveRightOnly
        Sprint
        Jump
        Attack
        Aim
        VehicleFlyThrottleDown
        NavUp
        NavDown
        NavAccept
    End Enum
    Public Enum GroundType
        Closest
        NextBelowCurrent
    End Enum

    Public Class GameConsole
        Public Sub Print(text As String)
            Host.ConsoleLines.Add(text)
            Host.Output?.Invoke(text)
        End Sub
    End Class

    Public Class MouseInfo
        Public ReadOnly Property MovementPixel As Point
            Get
                Return Host.MouseMove
            End Get
        End Property
    End Class

    Public NotInheritable Class Game
        Public Shared ReadOnly Property Console As New GameConsole()
        Public Shared ReadOnly Property Mouse As New MouseInfo()
        ''' <summary>
        ''' Fixed at 1280 by 720, unlike the game, which reports the real screen size.
        ''' </summary>
        Public Shared ReadOnly Property Resolution As New Size(1280, 720)

        Public Shared ReadOnly Property LocalPlayer As Player
            Get
                Return Host.Player
            End Get
        End Property
        Public Shared Function isKeyPressed(key As Keys) As Boolean
            Return Host.KeysDown.Contains(key)
        End Function
        Public Shared Function isGameKeyPressed(key As GameKey) As Boolean
            Return Host.GameKeysDown.Contains(key)
        End Function
        ''' <summary>The active script camera, else the camera that follows the player.</summary>
        Public Shared ReadOnly Property CurrentCamera As Camera
            Get
                If Host.ActiveCamera IsNot Nothing AndAlso Host.ActiveCamera.Exists() Then Return Host.ActiveCamera
                Return DefaultCamera
            End Get
        End Property
        ''' <summary>The game's own camera: behind and above the player (or its vehicle), looking a little down.</summary>
        Public Shared ReadOnly Property DefaultCamera As Camera
            Get
                Dim c = Host.FollowCamera, p = Host.Player.Character
                Dim e As Entity = If(p.CurrentVehicle, CType(p, Entity))
                c.Rotation = New Vector3(-5, 0, e.Heading)
                c.Position = e.Position - Helper.RotationToDirection(New Vector3(0, 0, e.Heading)) * 6 + Vector3.WorldUp * 2.5F
                Return c
            End Get
        End Property
        Public Shared Function GetWaypoint() As Blip
            Return If(Host.Waypoint IsNot Nothing AndAlso Host.Waypoint.Exists(), Host.Waypoint, Nothing)
        End Function
        ''' <summary>
        ''' Does nothing here, where the game loads the path nodes of the whole map.
        ''' </summary>
        Public Shared WriteOnly Property LoadAllPathNodes As Boolean
            Set(value As Boolean)
            End Set
        End Property
        Public Shared Sub WaitInCurrentScript(ms As Integer)
            Threading.Thread.Sleep(Math.Max(ms, 0))
        End Sub
    End Class

    Public NotInheritable Class World
        Private Shared Function Add(Of T As Entity)(e As T, model As Model, position As Vector3) As T
            e.Model = model
            e.Position = position
            Host.Entities.Add(e)
            Return e
        End Function
        Public Shared Function CreatePed(model As Model, position As Vector3) As Ped
            Return Add(New Ped With {.Health = 200}, model, position)
        End Function
        Public Shared Function CreateVehicle(model As Model, position As Vector3) As Vehicle
            Return Add(New Vehicle With {.Health = 1000, .EngineHealth = 1000, .PetrolTankHealth = 1000}, model, position)
        End Function
        Public Shared Function CreateObject(model As Model, position As Vector3) As [Object]
            Return Add(New [Object](), model, position)
        End Function

        Private Shared Function Near(Of T As Entity)(position As Vector3, radius As Single) As T()
            Return Host.Entities.OfType(Of T)().Where(Function(e) e.Position.DistanceTo(position) <= radius).ToArray()
        End Function
        Public Shared Function GetPeds(position As Vector3, radius As Single) As Ped()
            Return Near(Of Ped)(position, radius)
        End Function
        Public Shared Function GetVehicles(position As Vector3, radius As Single) As Vehicle()
            Return Near(Of Vehicle)(position, radius)
        End Function
        Public Shared Function GetAllVehicles(model As Model) As Vehicle()
            Return Host.Entities.OfType(Of Vehicle)().Where(Function(e) e.Model.Hash = model.Hash).ToArray()
        End Function
        Public Shared Function GetAllObjects(model As Model) As [Object]()
            Return Host.Entities.OfType(Of [Object])().Where(Function(e) e.Model.Hash = model.Hash).ToArray()
        End Function

        ''' <summary>
        ''' The ground type is ignored here, while the game tells the closest surface from the next
        ''' one below.
        ''' </summary>
        Public Shared Function GetGroundPosition(position As Vector3, type As GroundType) As Vector3
            Return position.ToGround()
        End Function
        ''' <summary>
        ''' Gives the same point as GetGroundPosition rather than a street node as the game does.
        ''' </summary>
        Public Shared Function GetNextPositionOnStreet(position As Vector3) As Vector3
            Return position.ToGround()
        End Function
        Public Shared Function GetNextPositionOnPavement(position As Vector3) As Vector3
            Return position.ToGround()
        End Function
        ''' <summary>
        ''' Does nothing, unlike the game, which loads the map around the position at once.
        ''' </summary>
        Public Shared Sub LoadEnvironmentNow(position As Vector3)
        End Sub
    End Class
End Namespace
