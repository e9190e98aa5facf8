' Stand-in for the game host API: the things of the in-memory world (peds, vehicles, objects,
' blips, cameras, the player) keep what the script sets; the Host moves them each frame.
Namespace GTA
    Public Enum VehicleSeat
        Driver = -1
        RightFront = 0
    End Enum
    Public Enum BlipIcon
        None = 0
        Misc_Destination = 8
    End Enum
    Public Enum BlipColor
        White = 0
    End Enum
    Public Enum BlipDisplay
        Hidden = 0
    End Enum
    Public Enum Weapon
        Parachute = 41
    End Enum
    Public Enum AnimationFlags
        None = 0
    End Enum

    Public MustInherit Class HandleObject
        Friend deleted As Boolean
        Public Function Exists() As Boolean
            Return Not deleted
        End Function
        Public Overridable Sub Delete()
            deleted = True
        End Sub
        Public Shared Operator =(a As HandleObject, b As HandleObject) As Boolean
            Return ReferenceEquals(a, b)
        End Operator
        Public Shared Operator <>(a As HandleObject, b As HandleObject) As Boolean
            Return Not ReferenceEquals(a, b)
        End Operator
    End Class

    ''' <summary>What peds, vehicles and objects share: place, rotation, motion and state.</summary>
    Public MustInherit Class Entity
        Inherits HandleObject
        Public Model As Model
        Protected pos As Vector3
        Protected rot As Vector3
        Public Velocity As Vector3
        Public Visible As Boolean = True
        Public Collision As Boolean = True
        Public FreezePosition As Boolean
        Public Health As Integer
        Public isRequiredForMission As Boolean
        Public NoLongerNeededFlag As Boolean
        Friend attachedTo As Entity
        Friend attachOffset, attachRotation As Vector3

        Public Overridable Property Position As Vector3
            Get
                If attachedTo IsNot Nothing Then Return attachedTo.GetOffsetPosition(attachOffset)
                Return pos
            End Get
            Set(value As Vector3)
                pos = value
            End Set
        End Property
        Public Overridable Property Rotation As Vector3
            Get
                If attachedTo IsNot Nothing Then Return attachedTo.Rotation + attachRotation
                Return rot
            End Get
            Set(value As Vector3)
                rot = value
            End Set
        End Property
        Public Property Heading As Single
            Get
                Dim h = Rotation.Z Mod 360
                Return If(h < 0, h + 360, h)
            End Get
            Set(value As Single)
                rot.Z = value
            End Set
        End Property
        Public ReadOnly Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
            End Get
        End Property
        Public Function GetOffsetPosition(offset As Vector3) As Vector3
            Dim h = Helper.DegreeToRadian(Heading)
            Dim right As New Vector3(CSng(Math.Cos(h)), CSng(Math.Sin(h)), 0)
            Return Position + right * offset.X + Direction * offset.Y + Vector3.WorldUp * offset.Z
        End Function
        ''' <summary>
        ''' Adds the force straight to Velocity and ignores the rotation argument, while the game
        ''' passes both to its physics.
        ''' </summary>
        Public Sub ApplyForce(force As Vector3, Optional rotation As Vector3 = Nothing)
            Velocity = Velocity + force
        End Sub
        Public Sub ApplyForceRelative(force As Vector3)
            Velocity = Velocity + GetOffsetPosition(force) - Position
        End Sub
        Public ReadOnly Property isOnScreen As Boolean
            Get
                Return Host.InView(Position, 1)
            End Get
        End Property
        Public Sub NoLongerNeeded()
            isRequiredForMission = False
            NoLongerNeededFlag = True
        End Sub
    End Class

    Public Class [Object]
        Inherits Entity
        Public Sub AttachToVehicle(v As Vehicle, offset As Vector3, rotation As Vector3)
            attachedTo = v : attachOffset = offset : attachRotation = rotation
        End Sub
        Public Sub Detach()
            If attachedTo Is Nothing Then Return
            pos = Position : rot = Rotation : Velocity = attachedTo.Velocity
            attachedTo = Nothing
        End Sub
        Public ReadOnly Property isAttachedSomewhere As Boolean
            Get
                Return attachedTo IsNot Nothing
            End Get
        End Property
    End Class

    Public Class Vehicle
        Inherits Entity
        Public EngineHealth, PetrolTankHealth As Single
        Public CanTiresBurst As Boolean = True
        Friend ReadOnly seats As New Dictionary(Of VehicleSeat, Ped)

        Public Property Speed As Single
            Get
                Return Velocity.Length()
            End Get
            Set(value As Single)
                Velocity = Direction * value
            End Set
        End Property
        Public Function GetPedOnSeat(seat As VehicleSeat) As Ped
            Dim p As Ped = Nothing
            If seats.TryGetValue(seat, p) AndAlso p.Exists() AndAlso p.CurrentVehicle = Me Then Return p
            Return Nothing
        End Function
        Public Sub Repair()
            Health = 1000 : EngineHealth = 1000 : PetrolTankHealth = 1000
        End Sub
        ''' <summary>
        ''' Sets the height to zero and levels the vehicle, as if the ground were flat at Z 0, where
        ''' the game sets it on the real surface below.
        ''' </summary>
        Public Sub PlaceOnGroundProperly()
            pos.Z = 0 : rot.X = 0 : rot.Y = 0
        End Sub
        Public ReadOnly Property isUpsideDown As Boolean
            Get
                Return Math.Abs(Rotation.Y) > 90
            End Get
        End Property
        Public ReadOnly Property isOnAllWheels As Boolean
            Get
                Return Position.Z < 0.5 AndAlso Math.Abs(Rotation.X) < 30 AndAlso Math.Abs(Rotation.Y) < 30
            End Get
        End Property
        ''' <summary>
        ''' Counts any other vehicle within 3 units as touching, where the game checks for actual
        ''' contact between the two.
        ''' </summary>
        Public Function isTouching(v As Vehicle) As Boolean
            Return v IsNot Me AndAlso v.Position.DistanceTo(Position) < 3
        End Function
        ''' <summary>
        ''' Only marks the health as destroyed and logs; unlike the game, no blast happens and
        ''' nothing nearby is hurt.
        ''' </summary>
        Public Sub Explode()
            Health = -1 : EngineHealth = -1
            Host.Log("EXPLODE " & Model.Name)
        End Sub
    End Class

    Public Class Ped
        Inherits Entity
        Public MaxHealth As Integer = 200
        Public PedType As Integer = 4
        Public WillFlyThroughWindscreen As Boolean = True
        Public WillUseCarsInCombat As Boolean
        Public isRagdoll As Boolean
        Public CurrentVehicle As Vehicle
        Friend player As Player
        Friend route As New List(Of Vector3)
        Friend driveSpeed As Single
        Friend cruising As Boolean
        Public ReadOnly Task As New PedTasks(Me)
        Public ReadOnly Animation As New PedAnimation()
        Public ReadOnly Weapons As New WeaponCollection()
        Friend ReadOnly Components As New Dictionary(Of String, Integer)

        Public Overrides Property Position As Vector3
            Get
                If CurrentVehicle IsNot Nothing Then Return CurrentVehicle.Position
                Return MyBase.Position
            End Get
            Set(value As Vector3)
                pos = value
            End Set
        End Property
        Public ReadOnly Property isSittingInVehicle As Boolean
            Get
                Return CurrentVehicle IsNot Nothing
            End Get
        End Property
        Public Function GetControllingPlayer() As Player
            Return player
        End Function
        Public Function AttachBlip() As Blip
            Dim b = Blip.AddBlip(Vector3.Zero)
            b.owner = Me
            Return b
        End Function
        ''' <summary>
        ''' The duration and flag are ignored and the ped stays ragdolled, unlike the game, which
        ''' lets it get up after the given time.
        ''' </summary>
        Public Sub ForceRagdoll(ms As Integer, b As Boolean)
            isRagdoll = True
        End Sub
        Friend Sub LeaveVehicle()
            If CurrentVehicle Is Nothing Then Return
            pos = CurrentVehicle.GetOffsetPosition(Vector3.RelativeLeft * 2).ToGround()
            CurrentVehicle = Nothing
        End Sub
    End Class

    Public Class PedTasks
        Private ReadOnly p As Ped
        Friend Sub New(p As Ped)
            Me.p = p
        End Sub
        Public Sub ClearAll()
            p.route.Clear() : p.cruising = False
        End Sub
        ''' <summary>Also takes the ped out of its vehicle.</summary>
        Public Sub ClearAllImmediately()
            ClearAll() : p.LeaveVehicle()
        End Sub
        Public Sub WarpIntoVehicle(v As Vehicle, seat As VehicleSeat)
            Dim other = v.GetPedOnSeat(seat)
            If other IsNot Nothing AndAlso other IsNot p Then other.LeaveVehicle()
            p.LeaveVehicle()
            p.CurrentVehicle = v
            v.seats(seat) = p
        End Sub
        ''' <summary>
        ''' Ignores the vehicle and traffic-law arguments and keeps only the speed, while the game
        ''' has the ped drive that vehicle, with or without obeying traffic.
        ''' </summary>
        Public Sub CruiseWithVehicle(v As Vehicle, speed As Single, obeyTrafficLaws As Boolean)
            p.route.Clear() : p.driveSpeed = speed : p.cruising = True
        End Sub
    End Class

    Public Class AnimationSet
        Public ReadOnly Name As String
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class PedAnimation
        Friend playing As String
        Public Function isPlaying(animSet As AnimationSet, name As String) As Boolean
            Return playing = animSet.Name & "/" & name
        End Function
        ''' <summary>
        ''' Speed and flags are ignored; only the name is stored so isPlaying can match it, while
        ''' the game plays the animation with them.
        ''' </summary>
        Public Sub Play(animSet As AnimationSet, name As String, speed As Single, flags As AnimationFlags)
            playing = animSet.Name & "/" & name
        End Sub
    End Class

    Public Class WeaponCollection
        Private ReadOnly items As New Dictionary(Of Weapon, WeaponInfo)
        Default Public ReadOnly Property Item(w As Weapon) As WeaponInfo
            Get
                If Not items.ContainsKey(w) Then items(w) = New WeaponInfo()
                Return items(w)
            End Get
        End Property
    End Class
    Public Class WeaponInfo
        Public Ammo As Integer
    End Class

    Public Class Player
        Public ReadOnly Character As Ped
        Friend Sub New(character As Ped)
            Me.Character = character
            character.player = Me
        End Sub
        Public Property Model As Model
            Get
                Return Character.Model
            End Get
            Set(value As Model)
                Character.Model = value
            End Set
        End Property
    End Class

    Public Class Blip
        Inherits HandleObject
        Public Icon As BlipIcon
        Public Scale As Single = 1
        Public Name As String
        Public Color As BlipColor
        Public Display As BlipDisplay
        Friend owner As Entity
        Private pos As Vector3

        Public Shared Function AddBlip(position As Vector3) As Blip
            Dim b As New Blip With {.pos = position}
            Host.Blips.Add(b)
            Return b
        End Function
        Public ReadOnly Property Position As Vector3
            Get
                Return If(owner IsNot Nothing, owner.Position, pos)
            End Get
        End Property
        Public Overrides Sub Delete()
            MyBase.Delete()
            Host.Blips.Remove(Me)
        End Sub
    End Class

    Public Class Camera
        Inherits HandleObject
        Public Position As Vector3
        Public Rotation As Vector3
        Public FOV As Single = 50

        Public Sub New()
            Host.Cameras.Add(Me)
        End Sub
        Public Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
            End Get
            Set(value As Vector3)
                Rotation = Helper.DirectionToRotation(value, 0)
            End Set
        End Property
        Public ReadOnly Property Heading As Single
            Get
                Return Rotation.Z
            End Get
        End Property
        Public Sub Activate()
            Host.ActiveCamera = Me
        End Sub
        Public Sub Deactivate()
            If Host.ActiveCamera Is Me Then Host.ActiveCamera = Nothing
        End Sub
        Public ReadOnly Property isActive As Boolean
            Get
                Return Host.ActiveCamera Is Me
            End Get
        End Property
    End Class
End Namespace
