' Stand-in for the game itself: the host-control part that the runner and the tests use. It keeps
' the in-memory world, starts scripts, runs frames (ticks, drawing, driving along routes, simple
' motion), feeds keys, game keys, mouse and console lines, answers natives and records them.
Imports System.Drawing

Imports GTA.Native

Namespace GTA
    Public NotInheritable Class Host
        Public Shared ReadOnly Scripts As New List(Of Script)
        Public Shared ReadOnly Entities As New List(Of Entity)
        Public Shared ReadOnly Blips As New List(Of Blip)
        Public Shared ReadOnly Cameras As New List(Of Camera)
        Public Shared ReadOnly KeysDown As New HashSet(Of Keys)
        Public Shared ReadOnly GameKeysDown As New HashSet(Of GameKey)
        Public Shared ReadOnly ConsoleLines As New List(Of String)
        ''' <summary>Every native call, and every explosion, in order.</summary>
        Public Shared ReadOnly Calls As New List(Of String)
        Public Shared Player As Player
        Public Shared ActiveCamera As Camera
        Friend Shared FollowCamera As Camera
        Public Shared Waypoint As Blip
        Public Shared MouseMove As Point
        ''' <summary>What GET_FOLLOW_VEHICLE_CAM_SUBMODE answers.</summary>
        Public Shared CamSubMode As Integer
        ''' <summary>The text drawn in the last frame, a line per DrawText.</summary>
        Public Shared FrameText As String = ""
        ''' <summary>Where console lines, on-screen prints and changed frames are shown (the runner).</summary>
        Public Shared Output As Action(Of String)
        Private Shared ReadOnly route As New List(Of Vector3)
        Private Shared lastId As Integer
        Private Shared lastFrame As Date
        ''' <summary>Seconds since the last frame, at most 1/20.</summary>
        Private Shared dt As Single

        ''' <summary>A new, empty world with the player standing at the origin.</summary>
        Public Shared Sub Reset()
            For Each h As HandleObject In Entities.Cast(Of HandleObject).Concat(Blips).Concat(Cameras)
                h.deleted = True
            Next
            Scripts.Clear() : Entities.Clear() : Blips.Clear() : Cameras.Clear()
            KeysDown.Clear() : GameKeysDown.Clear() : ConsoleLines.Clear() : Calls.Clear() : route.Clear()
            ActiveCamera = Nothing : Waypoint = Nothing : MouseMove = Point.Empty : CamSubMode = 0 : FrameText = ""
            FollowCamera = New Camera()
            Player = New Player(World.CreatePed("player", Vector3.Zero))
        End Sub

        ''' <summary>Creates the script as the game does; an error in its start goes to the console.</summary>
        Public Shared Function Start(type As Type) As Script
            Try
                Return DirectCast(Activator.CreateInstance(type), Script)
            Catch ex As Reflection.TargetInvocationException
                Scripts.RemoveAll(Function(s) s.GetType() Is type)
                Game.Console.Print("Error starting " & type.Name & ": " & ex.InnerException.ToString())
                Return Nothing
            End Try
        End Function

        Private Shared Sub Run(action As Action(Of Script))
            For Each s In Scripts.ToArray()
                Try
                    action(s)
                Catch ex As Exception
                    Game.Console.Print("Error in " & s.GetType().Name & ": " & ex.ToString())
                End Try
            Next
        End Sub

        ''' <summary>One frame, at least 1/60 s after the last: drive, move, tick, draw.</summary>
        Public Shared Sub RunFrame()
            Dim wait = lastFrame.AddMilliseconds(16) - Now
            If wait.TotalMilliseconds > 0 Then Threading.Thread.Sleep(wait)
            dt = CSng(Math.Min(Now.Subtract(lastFrame).TotalSeconds, 0.05))
            lastFrame = Now
            Drive()
            Move()
            Run(Sub(s)
                    If Now.Subtract(s.lastTick).TotalMilliseconds >= s.Interval Then s.lastTick = Now : s.RaiseTick()
                End Sub)
            Dim g As New Graphics()
            Run(Sub(s) s.RaiseDrawing(g))
            MouseMove = Point.Empty
            Dim text = String.Join(Environment.NewLine, g.Lines)
            If text <> FrameText Then
                FrameText = text
                Output?.Invoke("[screen]" & Environment.NewLine & text)
            End If
        End Sub

        Public Shared Sub RunFor(ms As Integer)
            Dim t = Now.AddMilliseconds(ms)
            Do
                RunFrame()
            Loop While Now < t
        End Sub

        ''' <summary>
        ''' Drivers head straight for the next route point at the task speed, capped at 60, ignoring
        ''' roads and traffic, and drop a point once within 3 units of it in X and Y; in the game
        ''' the driving AI steers along the roads.
        ''' </summary>
        Private Shared Sub Drive()
            For Each p In Entities.OfType(Of Ped)().ToArray()
                Dim v = p.CurrentVehicle
                If v Is Nothing OrElse v.GetPedOnSeat(VehicleSeat.Driver) IsNot p OrElse p.Health <= 0 OrElse v.Health <= 0 OrElse v.FreezePosition Then Continue For
                If p.route.Count > 0 Then
                    Dim d = p.route(0) - v.Position : d.Z = 0
                    If d.Length() < 3 Then
                        p.route.RemoveAt(0)
                    Else
                        v.Heading = Helper.DirectionToHeading(d)
                        v.Velocity = Vector3.Normalize(d) * Math.Min(p.driveSpeed, 60)
                    End If
                ElseIf p.cruising Then
                    v.Speed = Math.Min(p.driveSpeed, 60)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Motion here is only velocity, slowed by 2% each frame, plus gravity above Z = 0 on a
        ''' flat floor; entities never collide, unlike under the game's physics.
        ''' </summary>
        Private Shared Sub Move()
            For Each e In Entities.ToArray()
                Dim p = TryCast(e, Ped)
                If e.FreezePosition OrElse e.attachedTo IsNot Nothing OrElse (p IsNot Nothing AndAlso p.CurrentVehicle IsNot Nothing) Then Continue For
                Dim pos = e.Position + e.Velocity * dt
                Dim vel = e.Velocity * 0.98F
                If pos.Z > 0 Then vel.Z -= 9.8F * dt
                If pos.Z < 0 Then pos.Z = 0 : vel.Z = Math.Max(vel.Z, 0)
                e.Position = pos : e.Velocity = vel
            Next
        End Sub

        ''' <summary>In front of the current camera and not too far, or very near it.</summary>
        Public Shared Function InView(pos As Vector3, radius As Single) As Boolean
            Dim cam = Game.CurrentCamera
            Dim d = pos - cam.Position, dist = d.Length()
            If dist <= radius Then Return True
            Dim f = cam.Direction
            Return dist < 400 AndAlso (d.X * f.X + d.Y * f.Y + d.Z * f.Z) / dist > 0.6
        End Function

        ' ---- input ----
        Private Shared Sub KeyEvent(key As Keys, down As Boolean)
            If down Then KeysDown.Add(key) Else KeysDown.Remove(key)
            Run(Sub(s) s.RaiseKey(key, down))
        End Sub

        ''' <summary>Presses a key for one frame; "ControlKey+S" holds the first keys meanwhile.</summary>
        Public Shared Sub Press(spec As String)
            Dim keys = spec.Split("+"c).Select(Function(k) DirectCast([Enum].Parse(GetType(Keys), k.Trim(), True), Keys)).ToArray()
            For Each k In keys : KeyEvent(k, True) : Next
            RunFrame()
            For Each k In keys.Reverse() : KeyEvent(k, False) : Next
        End Sub

        ''' <summary>Holds a key or a game key while frames run for the given time, then lets go for a frame.</summary>
        Public Shared Sub Hold(name As String, ms As Integer)
            Dim gk As GameKey
            If [Enum].TryParse(name, True, gk) Then
                GameKeysDown.Add(gk) : RunFor(ms) : GameKeysDown.Remove(gk)
            Else
                Dim k = DirectCast([Enum].Parse(GetType(Keys), name, True), Keys)
                KeyEvent(k, True) : RunFor(ms) : KeyEvent(k, False)
            End If
            RunFrame()
        End Sub

        ''' <summary>Types letters (capitals with Shift), digits, spaces and points, a key each.</summary>
        Public Shared Sub TypeText(text As String)
            For Each c In text
                Dim k As String = If(Char.IsDigit(c), "D" & c, If(c = " "c, "Space", If(c = "."c, "OemPeriod", c.ToString())))
                Press(If(Char.IsUpper(c), "ShiftKey+" & k, k))
            Next
        End Sub

        Public Shared Sub MoveMouse(dx As Integer, dy As Integer)
            MouseMove = New Point(dx, dy)
            RunFrame()
        End Sub

        Public Shared Sub ConsoleCommand(line As String)
            Run(Sub(s) s.RaiseConsole(line))
        End Sub

        ' ---- the player and the world ----
        ''' <summary>Moves the player, or the vehicle it sits in.</summary>
        Public Shared Sub MovePlayer(pos As Vector3)
            Dim c = Player.Character
            If c.CurrentVehicle IsNot Nothing Then c.CurrentVehicle.Position = pos Else c.Position = pos
        End Sub

        ''' <summary>A new vehicle beside the player, with the player in its driver's seat.</summary>
        Public Shared Function PutPlayerInNewCar(model As String) As Vehicle
            Dim v = World.CreateVehicle(model, Player.Character.GetOffsetPosition(Vector3.RelativeRight * 3).ToGround())
            v.Heading = Player.Character.Heading
            Player.Character.Task.WarpIntoVehicle(v, VehicleSeat.Driver)
            Return v
        End Function

        ''' <summary>Puts the player into the driver's seat of the nearest vehicle.</summary>
        Public Shared Function EnterNearestCar() As Vehicle
            Dim p = Player.Character.Position
            Dim v = Entities.OfType(Of Vehicle)().OrderBy(Function(e) e.Position.DistanceTo(p)).FirstOrDefault()
            If v IsNot Nothing Then Player.Character.Task.WarpIntoVehicle(v, VehicleSeat.Driver)
            Return v
        End Function

        Public Shared Sub SetWaypoint(pos As Vector3)
            If Waypoint IsNot Nothing Then Waypoint.Delete()
            Waypoint = Blip.AddBlip(pos)
        End Sub

        ' ---- natives ----
        Friend Shared Sub Log(line As String)
            Calls.Add(line)
        End Sub

        Private Shared Function Component(p As Object, key As String, def As Integer) As Integer
            Dim v As Integer
            Return If(DirectCast(p, Ped).Components.TryGetValue(key, v), v, def)
        End Function

        Private Shared Function V(a As Object(), i As Integer) As Vector3
            Return New Vector3(CSng(a(i)), CSng(a(i + 1)), CSng(a(i + 2)))
        End Function

        ''' <summary>
        ''' Vehicles, and peds on foot, within reach of the line from start to target lose health;
        ''' those right at the start (the shooter) are spared.
        ''' </summary>
        Private Shared Sub Hit(start As Vector3, target As Vector3, damage As Integer, Optional reach As Single = 2)
            Dim d = target - start, l2 = d.X * d.X + d.Y * d.Y + d.Z * d.Z
            For Each e In Entities.Where(Function(x) TypeOf x Is Vehicle OrElse (TypeOf x Is Ped AndAlso DirectCast(x, Ped).CurrentVehicle Is Nothing)).ToArray()
                Dim p = e.Position - start
                Dim t = If(l2 = 0, 0, Math.Max(0, Math.Min(1, (p.X * d.X + p.Y * d.Y + p.Z * d.Z) / l2)))
                If (p - d * CSng(t)).Length() < reach AndAlso (l2 = 0 OrElse p.Length() > 3) Then e.Health -= If(TypeOf e Is Ped, damage \ 10, damage)
            Next
        End Sub

        Friend Shared Function Native(name As String, a As Object()) As Object
            Log(name & "(" & String.Join(", ", a.Select(Function(x) If(TypeOf x Is Entity, DirectCast(x, Entity).Model.Name, If(x, "null").ToString()))) & ")")
            Dim n = name.ToUpperInvariant()
            If n.StartsWith("PRINT") Then Output?.Invoke("[print] " & String.Join(" ", a))
            Select Case n
                Case "IS_VEH_DRIVEABLE"
                    Dim v = TryCast(a(0), Vehicle)
                    Return v IsNot Nothing AndAlso v.Exists() AndAlso v.Health > 0
                ' These ids come from one shared counter and load nothing, whereas the game hands
                ' out real handles.
                Case "GET_SOUND_ID", "LOAD_TXD", "GET_TEXTURE"
                    lastId += 1 : Return lastId
                Case "CAM_IS_SPHERE_VISIBLE"
                    Return InView(V(a, 1), CSng(a(4)))
                Case "SET_CHAR_COLLISION", "SET_CAR_COLLISION"
                    DirectCast(a(0), Entity).Collision = CBool(a(1))
                Case "OPEN_SEQUENCE_TASK"
                    lastId += 1 : DirectCast(a(0), Pointer).SetValue(lastId)
                Case "GET_FOLLOW_VEHICLE_CAM_SUBMODE"
                    DirectCast(a(0), Pointer).SetValue(CamSubMode)
                Case "FIRE_SINGLE_BULLET"
                    Hit(V(a, 0), V(a, 3), CInt(a(6)))
                Case "ADD_EXPLOSION"
                    Hit(V(a, 0), V(a, 0), 5000, CSng(a(4)) * 3)
                Case "WARP_CHAR_FROM_CAR_TO_COORD"
                    DirectCast(a(0), Ped).LeaveVehicle()
                    DirectCast(a(0), Ped).Position = V(a, 1)
                ' Touching is answered by the two positions being under 3 units apart, not by
                ' actual contact as in the game.
                Case "IS_VEHICLE_TOUCHING_OBJECT"
                    Return DirectCast(a(0), Entity).Position.DistanceTo(DirectCast(a(1), Entity).Position) < 3
                Case "TASK_FLUSH_ROUTE"
                    route.Clear()
                Case "TASK_EXTEND_ROUTE"
                    route.Add(V(a, 0))
                Case "TASK_DRIVE_POINT_ROUTE_ADVANCED", "TASK_CAR_MISSION_COORS_TARGET"
                    Dim p = DirectCast(a(0), Ped)
                    p.route.Clear() : p.cruising = False
                    If n = "TASK_DRIVE_POINT_ROUTE_ADVANCED" Then
                        p.route.AddRange(route) : p.driveSpeed = CSng(a(2))
                    Else
                        p.route.Add(V(a, 2)) : p.driveSpeed = CSng(a(6))
                    End If
                Case "GET_CHAR_DRAWABLE_VARIATION"
                    Return Component(a(0), "d" & a(1).ToString(), 0)
                Case "GET_CHAR_TEXTURE_VARIATION"
                    Return Component(a(0), "t" & a(1).ToString(), 0)
                Case "GET_CHAR_PROP_INDEX"
                    DirectCast(a(2), Pointer).SetValue(Component(a(0), "p" & a(1).ToString(), -1))
                Case "SET_CHAR_COMPONENT_VARIATION"
                    DirectCast(a(0), Ped).Components("d" & a(1).ToString()) = CInt(a(2))
                    DirectCast(a(0), Ped).Components("t" & a(1).ToString()) = CInt(a(3))
                Case "SET_CHAR_PROP_INDEX"
                    DirectCast(a(0), Ped).Components("p" & a(1).ToString()) = CInt(a(2))
                Case "SET_CHAR_DEFAULT_COMPONENT_VARIATION", "CLEAR_ALL_CHAR_PROPS"
                    Dim c = DirectCast(a(0), Ped).Components
                    Dim prefix = If(n = "CLEAR_ALL_CHAR_PROPS", "p", "dt")
                    For Each k In c.Keys.Where(Function(x) prefix.Contains(x(0))).ToArray()
                        c.Remove(k)
                    Next
            End Select
            Return Nothing
        End Function
    End Class
End Namespace
