' Stand-in for the game: from its own folder (which holds scripts\Death Race files\) it starts the
' mods menu stand-in and every Script class of the script assemblies beside it, runs frames about
' 60 times a second and reads one command a line from standard input (see README).
Imports System.Collections.Concurrent
Imports System.IO

Module Runner
    Private ReadOnly lines As New BlockingCollection(Of String)

    Sub Main()
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        Host.Output = AddressOf Console.WriteLine
        Host.Reset()
        Host.Start(GetType(ModsMenu))
        For Each dll In Directory.GetFiles(".", "*.dll")
            If Path.GetFileName(dll) = "GTA.dll" Then Continue For
            For Each t In Reflection.Assembly.LoadFrom(dll).GetTypes()
                If t.IsSubclassOf(GetType(Script)) AndAlso Not t.IsAbstract Then Host.Start(t)
            Next
        Next
        Dim reader As New Threading.Thread(Sub()
                                                Dim l = Console.ReadLine()
                                                While l IsNot Nothing
                                                    lines.Add(l) : l = Console.ReadLine()
                                                End While
                                                lines.Add("quit")
                                            End Sub) With {.IsBackground = True}
        reader.Start()
        Do
            Dim line As String = Nothing
            ' Unlike the game, time moves only through RunFrame. A frame runs whenever no input
            ' line is waiting, and one more runs after each command. A command that throws is
            ' followed by no frame.
            If Not lines.TryTake(line) Then Host.RunFrame() : Continue Do
            If line.Trim() = "quit" Then Exit Do
            Try
                Execute(line.Trim())
                Host.RunFrame()
            Catch ex As Exception
                Console.WriteLine("? " & ex.Message)
            End Try
        Loop
    End Sub

    Private Function V(w As String()) As Vector3
        Return New Vector3(Val(w(1)), Val(w(2)), Val(w(3)))
    End Function

    Private Sub Execute(line As String)
        Dim w = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If w.Length = 0 Then Return
        Dim rest = line.Substring(w(0).Length).Trim()
        Select Case w(0)
            Case "key" : Host.Press(rest)
            Case "type" : Host.TypeText(rest)
            Case "hold" : Host.Hold(w(1), CInt(w(2)))
            Case "mouse" : Host.MoveMouse(CInt(w(1)), CInt(w(2)))
            Case "wait" : Host.RunFor(CInt(w(1)))
            Case "console" : Host.ConsoleCommand(rest)
            Case "pos"
                Host.MovePlayer(V(w))
                Dim e As Entity = If(Host.Player.Character.CurrentVehicle, CType(Host.Player.Character, Entity))
                If w.Length > 4 Then e.Heading = CSng(Val(w(4)))
            Case "cam" : Host.CamSubMode = CInt(w(1))
            Case "car" : Host.PutPlayerInNewCar(rest)
            Case "enter" : Host.EnterNearestCar()
            Case "waypoint" : Host.SetWaypoint(V(w))
            Case "health" : Host.Player.Character.Health = CInt(w(1))
            Case "natives"
                For Each g In Host.Calls.GroupBy(Function(c) c)
                    Console.WriteLine(g.Key & If(g.Count() > 1, " x" & g.Count(), ""))
                Next
                Host.Calls.Clear()
            Case "world" : PrintWorld()
            Case Else : Console.WriteLine("? commands: key, type, hold, mouse, wait, console, pos, cam, car, enter, waypoint, health, natives, world, quit")
        End Select
    End Sub

    Private Sub PrintWorld()
        Dim p = Host.Player.Character
        Console.WriteLine("player " & p.Model.Name & " at " & p.Position.ToString() & " health " & p.Health & If(p.CurrentVehicle IsNot Nothing, " in " & p.CurrentVehicle.Model.Name, "") & If(p.Visible, "", " hidden"))
        For Each e In Host.Entities
            If e Is p Then Continue For
            Dim o = TryCast(e, GTA.Object), ped = TryCast(e, Ped), car = TryCast(e, Vehicle)
            Console.WriteLine(e.GetType().Name.ToLower() & " " & e.Model.Name & " at " & e.Position.ToString() &
                If(o Is Nothing, " health " & e.Health, "") &
                If(car IsNot Nothing AndAlso car.GetPedOnSeat(VehicleSeat.Driver) IsNot Nothing, " driven by " & car.GetPedOnSeat(VehicleSeat.Driver).Model.Name, "") &
                If(ped IsNot Nothing AndAlso ped.CurrentVehicle IsNot Nothing, " in " & ped.CurrentVehicle.Model.Name, "") &
                If(o IsNot Nothing AndAlso o.isAttachedSomewhere, " attached", "") &
                If(e.Visible, "", " hidden") & If(e.NoLongerNeededFlag, " released", ""))
        Next
        For Each b In Host.Blips
            Console.WriteLine("blip " & b.Icon.ToString() & " at " & b.Position.ToString())
        Next
        If Host.ActiveCamera IsNot Nothing Then Console.WriteLine("camera at " & Host.ActiveCamera.Position.ToString())
    End Sub
End Module
