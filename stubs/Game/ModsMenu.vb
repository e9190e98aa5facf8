' Stand-in for the outside mods-menu script (GUID 54934b85-ffff-ffff-ffff-1051db2f6b29): other
' scripts "add" an entry and are told "added"; console "mods" lists the entries, "mods open N"
' sends "open" to entry N and "mods close" sends "close" to the entry that was opened.
Public Class ModsMenu
    Inherits Script

    Private ReadOnly entries As New List(Of ObjectCollection)
    Private opened As ObjectCollection

    Public Sub New()
        GUID = New Guid("54934b85-ffff-ffff-ffff-1051db2f6b29")
        BindScriptCommand("add", AddressOf add)
        AddHandler ConsoleCommand, AddressOf console
    End Sub

    ''' <summary>Parameters: the script's GUID, the entry's name and its picture.</summary>
    Private Sub add(sender As Script, p As ObjectCollection)
        If Not entries.Any(Function(e) e(0).Equals(p(0))) Then entries.Add(p)
        SendScriptCommand(p(0).ToString(), "added")
    End Sub

    Private Sub console(sender As Object, e As ConsoleEventArgs)
        If e.Command <> "mods" Then Return
        If e.Parameter.Length = 0 Then
            For i = 0 To entries.Count - 1
                Game.Console.Print((i + 1) & " - " & entries(i)(1).ToString() & " (" & entries(i)(2).ToString() & ")")
            Next
        ElseIf e.Parameter(0) = "open" AndAlso e.Parameter.Length > 1 AndAlso Val(e.Parameter(1)) >= 1 AndAlso Val(e.Parameter(1)) <= entries.Count Then
            opened = entries(CInt(Val(e.Parameter(1))) - 1)
            SendScriptCommand(opened(0).ToString(), "open")
        ElseIf e.Parameter(0) = "close" AndAlso opened IsNot Nothing Then
            SendScriptCommand(opened(0).ToString(), "close")
            opened = Nothing
        End If
    End Sub
End Class
