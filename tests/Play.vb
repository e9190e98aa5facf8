Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What every test starts from: a new world, no saved races, DeathRace started by the host (with
''' the mods menu unless told not to), and short ways to play it.
''' </summary>
Public MustInherit Class Play
    Protected Shared ReadOnly Folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "scripts", "Death Race files")
    Protected script As DeathRace

    Protected Sub StartGame(Optional withModsMenu As Boolean = True)
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        For Each f In Directory.GetFiles(Folder, "race_*.ini") : File.Delete(f) : Next
        ' The script keeps its race and car lists in shared fields: a new game starts them empty.
        For Each f In GetType(DeathRace).GetFields(BindingFlags.Static Or BindingFlags.NonPublic)
            If f.Name = "RE_editRace" Then f.SetValue(Nothing, Nothing)
            If TypeOf f.GetValue(Nothing) Is IList Then DirectCast(f.GetValue(Nothing), IList).Clear()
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

    Protected Shared Sub Keys(ParamArray names As String())
        For Each k In names : Host.Press(k) : Next
    End Sub

    Protected Shared Function Calls(name As String) As Integer
        Return Host.Calls.Where(Function(c) c.StartsWith(name & "(")).Count()
    End Function

    Protected Shared Function Objects(model As String) As GTA.Object()
        Return Host.Entities.OfType(Of GTA.Object)().Where(Function(o) o.Model.Name = model).ToArray()
    End Function

    ''' <summary>Main menu by console, then its item (0 car, 1 model, 2 enemy, 3 races).</summary>
    Protected Shared Sub MainMenuItem(index As Integer)
        Host.ConsoleCommand("driv")
        For i = 1 To index : Keys("Down") : Next
        Keys("Enter")
    End Sub

    ''' <summary>Death Race car from the car list, by its place there.</summary>
    Protected Shared Sub ChooseCar(index As Integer)
        MainMenuItem(0)
        For i = 1 To index : Keys("Down") : Next
        Keys("Enter")
    End Sub
End Class
