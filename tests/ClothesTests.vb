Imports GTA.Native

Public Class ClothesTests
    <Fact>
    Public Sub ReloadPutsBackTheSavedComponentsAndProps()
        ' Only the world is reset here; this class does not inherit Play, so no script is started.
        Host.Reset()
        Dim p = World.CreatePed("m_y_prison", Vector3.Zero)
        [Function].Call("SET_CHAR_COMPONENT_VARIATION", p, 2, 3, 1)
        [Function].Call("SET_CHAR_PROP_INDEX", p, 0, 4)
        Dim backup As New ClothesBackup()
        ' The saved state is drawable 3 with texture 1 on component 2 and prop 4 in slot 0; the
        ' changes that follow, including component 3 and prop slot 1, must all be undone.
        backup.getClothesInfo(p)
        [Function].Call("SET_CHAR_COMPONENT_VARIATION", p, 2, 5, 0)
        [Function].Call("SET_CHAR_COMPONENT_VARIATION", p, 3, 7, 2)
        [Function].Call("SET_CHAR_PROP_INDEX", p, 0, 1)
        [Function].Call("SET_CHAR_PROP_INDEX", p, 1, 2)
        backup.reloadClothesInfo(p)
        Assert.Equal(3, [Function].Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, 2))
        Assert.Equal(1, [Function].Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", p, 2))
        Assert.Equal(0, [Function].Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, 3))
        Dim prop As New Pointer(GetType(Integer))
        [Function].Call("GET_CHAR_PROP_INDEX", p, 0, prop)
        Assert.Equal(4, prop.Value)
        [Function].Call("GET_CHAR_PROP_INDEX", p, 1, prop)
        ' Slot 1 had no prop when saved, so after reload it must read -1 rather than 2.
        Assert.Equal(-1, prop.Value)
    End Sub
End Class
