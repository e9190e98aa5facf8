Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What every test starts from: a new world, no saved races, DeathRace started by the host (with
''' the mods menu unless told not to), and short ways to play it.
''' </summary>
Public MustInherit Class Play
    Protected Shared ReadOnly Folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "scripts", "Death Race files")
    Protected script As DeathRace

    Protected Sub StartGame(Optional withModsMenu As Boolean = True, Optional keepRaces As Boolean = False)
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        If Not keepRaces Then
            For Each f In Directory.GetFiles(Folder, "race_*.ini") : File.Delete(f) : Next
        End If
        ' The script keeps its race, car lists, timers and message in shared fields: a new game starts them anew.
        For Each f In GetType(DeathRace).GetFields(BindingFlags.Static Or BindingFlags.NonPublic)
            Dim v = f.GetValue(Nothing)
            If f.Name = "RE_editRace" Then f.SetValue(Nothing, Nothing)
            If TypeOf v Is IList Then DirectCast(v, IList).Clear()
            If TypeOf v Is Date Then f.SetValue(Nothing, Date.MinValue)
            If TypeOf v Is Boolean Then f.SetValue(Nothing, False)
            If TypeOf v Is SomeNativeCalls.TDisplayMsg Then f.SetValue(Nothing, New SomeNativeCalls.TDisplayMsg())
        Next
        Host.Reset()
        If withModsMenu Then Host.Start(GetType(ModsMenu))
        script = DirectCast(Host.Start(GetType(DeathRace)), DeathRace)
        Host.RunFrame()
    End Sub

    Protected ReadOnly Property Screen As String
        Get
            Return Host.FrameText
        End Get
    End Property

    Protected Shared Sub Console(line As String)
        Host.ConsoleCommand(line)
        Host.RunFrame()
    End Sub

    Protected Shared Sub Keys(ParamArray names As String())
        For Each k In names : Host.Press(k) : Next
    End Sub

    Protected Shared Function Calls(name As String) As Integer
        Return Host.Calls.Where(Function(c) c.StartsWith(name & "(")).Count()
    End Function

    Protected Shared Function Objects(model As String) As GTA.Object()
        Return Host.Entities.OfType(Of GTA.Object)().Where(Function(o) o.Model.Name = model).ToArray()
    End Function

    ''' <summary>A race file as the editor writes it; its racers don't shoot each other.</summary>
    Protected Shared Sub WriteRace(file As String, name As String, laps As Integer, drivers As Integer, ParamArray points As Vector3())
        IO.File.WriteAllLines(Path.Combine(Folder, file), {"[general]", "name=" & name, "laps=" & laps, "num_players=" & drivers, "gunsEnabled=0", "[race_points]"}.Concat(
            points.Select(Function(p, i) "point_" & (i + 1) & "=" & p.ToString())))
    End Sub

    Protected Shared Function Peds(model As String) As Ped()
        Return Host.Entities.OfType(Of Ped)().Where(Function(p) p.Model.Name = model).ToArray()
    End Function

    ''' <summary>Moves down the open menu to the item that starts with text.</summary>
    Protected Shared Sub SelectItem(text As String)
        For i = 1 To 20
            If Host.FrameText.Contains("> " & text) Then Return
            Keys("Down")
        Next
        Throw New Exception("No item " & text & " in " & Host.FrameText)
    End Sub

    ''' <summary>Main menu by console, then its item (0 car, 1 model, 2 enemy, 3 races).</summary>
    Protected Shared Sub MainMenuItem(index As Integer)
        Console("driv")
        SelectItem({"Death Race car", "Switch player model", "Create enemy", "Races"}(index))
        Keys("Enter")
    End Sub

    ''' <summary>A race's option: Start, Edit, Remove or Back.</summary>
    Protected Shared Sub RaceOption(race As String, item As String)
        MainMenuItem(3)
        SelectItem(race)
        Keys("Enter")
        SelectItem(item)
        Keys("Enter")
    End Sub

    ''' <summary>The race editor for a new race, its camera on.</summary>
    Protected Shared Sub NewRaceEditor()
        MainMenuItem(3)
        Keys("Up", "Up", "Enter")
        Host.RunFor(100)
    End Sub

    ''' <summary>Death Race car from the car list.</summary>
    Protected Shared Sub ChooseCar(name As String)
        MainMenuItem(0)
        SelectItem(name)
        Keys("Enter")
    End Sub
End Class
