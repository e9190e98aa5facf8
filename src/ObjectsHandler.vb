Imports GTA

''' <summary>
''' Handles the objects that make up a car's parts and guns.
''' </summary>
Public Class ObjectsHandler

    ''' <summary>
    ''' Hides the object and takes its collision away; with bDetach it also comes off its vehicle.
    ''' </summary>
    Public Sub hideObject(ByVal obj As [Object], ByVal bDetach As Boolean)
        If obj Is Nothing OrElse Not obj.Exists() Then Exit Sub
        If bDetach Then obj.Detach()
        obj.Visible = False
        obj.Collision = False
    End Sub

End Class
