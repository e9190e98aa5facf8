' Stand-in for the game host API: the Script base class, its events and script commands.
Namespace GTA
    Public Delegate Sub ScriptCommandDelegate(sender As Script, Parameter As ObjectCollection)

    Public Class ObjectCollection
        Inherits List(Of Object)
        Friend Sub New(items As IEnumerable(Of Object))
            MyBase.New(items)
        End Sub
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Key As Keys
        Friend Sub New(key As Keys)
            Me.Key = key
        End Sub
    End Class

    Public Class ConsoleEventArgs
        Inherits EventArgs
        Public ReadOnly Command As String
        Public ReadOnly Parameter As String()
        Friend Sub New(line As String)
            Dim words = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Command = If(words.Length > 0, words(0), "")
            Parameter = words.Skip(1).ToArray()
        End Sub
    End Class

    ''' <summary>Collects the text drawn in one frame, one line per DrawText.</summary>
    Public Class Graphics
        Friend ReadOnly Lines As New List(Of String)
        ''' <summary>
        ''' x and y are ignored and only the text is kept; the game draws the text at that position.
        ''' </summary>
        Public Sub DrawText(text As String, x As Single, y As Single)
            Lines.Add(text)
        End Sub
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Graphics As Graphics
        Friend Sub New(g As Graphics)
            Graphics = g
        End Sub
    End Class

    Public MustInherit Class Script
        Public Property Interval As Integer
        Public Property GUID As Guid
        Public Event Tick As EventHandler
        Public Event KeyDown(sender As Object, e As KeyEventArgs)
        Public Event KeyUp(sender As Object, e As KeyEventArgs)
        Public Event ConsoleCommand(sender As Object, e As ConsoleEventArgs)
        Public Event PerFrameDrawing(sender As Object, e As GraphicsEventArgs)
        Private ReadOnly commands As New Dictionary(Of String, ScriptCommandDelegate)
        Friend lastTick As Date = Date.MinValue

        Public Sub New()
            Host.Scripts.Add(Me)
        End Sub

        Public ReadOnly Property Player As Player
            Get
                Return Host.Player
            End Get
        End Property

        ''' <summary>Lets real time pass.</summary>
        Public Sub Wait(ms As Integer)
            Threading.Thread.Sleep(Math.Max(ms, 0))
        End Sub

        Public Shared Function Exists(o As Object) As Boolean
            If o Is Nothing Then Return False
            Dim h = TryCast(o, HandleObject)
            Return h Is Nothing OrElse h.Exists()
        End Function

        Public Sub BindScriptCommand(command As String, handler As ScriptCommandDelegate)
            commands(command) = handler
        End Sub

        ''' <summary>Delivers the command at once to the running script with that GUID.</summary>
        Public Sub SendScriptCommand(scriptGuid As String, command As String, ParamArray parameters As Object())
            Dim target = Host.Scripts.FirstOrDefault(Function(s) s.GUID.ToString().Equals(scriptGuid, StringComparison.OrdinalIgnoreCase))
            Dim handler As ScriptCommandDelegate = Nothing
            If target Is Nothing OrElse Not target.commands.TryGetValue(command, handler) Then
                Game.Console.Print("No running script " & scriptGuid & " takes the command '" & command & "'")
            Else
                handler(Me, New ObjectCollection(parameters))
            End If
        End Sub

        Friend Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
        Friend Sub RaiseKey(key As Keys, down As Boolean)
            If down Then RaiseEvent KeyDown(Me, New KeyEventArgs(key)) Else RaiseEvent KeyUp(Me, New KeyEventArgs(key))
        End Sub
        Friend Sub RaiseConsole(line As String)
            RaiseEvent ConsoleCommand(Me, New ConsoleEventArgs(line))
        End Sub
        Friend Sub RaiseDrawing(g As Graphics)
            RaiseEvent PerFrameDrawing(Me, New GraphicsEventArgs(g))
        End Sub
    End Class
End Namespace
