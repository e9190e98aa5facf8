' Stand-in for the game host API: native calls. Every call is recorded by the Host, which answers
' the few natives that the script's jobs depend on; all others answer the default of their type.
Namespace GTA.Native
    Public Class Pointer
        Public Property Value As Object
        Public Sub New(type As Type)
            If type.IsValueType Then Value = Activator.CreateInstance(type)
        End Sub
        Public Sub SetValue(v As Object)
            Value = v
        End Sub
    End Class

    Public Class Parameter
        Friend ReadOnly Value As Object
        Private Sub New(v As Object)
            Value = v
        End Sub
        Public Shared Widening Operator CType(v As Integer) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(v As Single) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(v As Double) As Parameter
            Return New Parameter(CSng(v))
        End Operator
        Public Shared Widening Operator CType(v As Boolean) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(v As String) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(v As HandleObject) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(v As Player) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(v As Pointer) As Parameter
            Return New Parameter(v)
        End Operator
    End Class

    Public NotInheritable Class [Function]
        Public Shared Sub [Call](name As String, ParamArray args As Parameter())
            ' In this stub no game native runs; the name and argument values go to Host, which
            ' answers them.
            Host.Native(name, args.Select(Function(a) a?.Value).ToArray())
        End Sub
        Public Shared Function [Call](Of T)(name As String, ParamArray args As Parameter()) As T
            Dim r = Host.Native(name, args.Select(Function(a) a?.Value).ToArray())
            Return If(r Is Nothing, Nothing, CTypeDynamic(Of T)(r))
        End Function
    End Class
End Namespace
