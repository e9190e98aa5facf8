' Saves a ped's clothing so it can be restored later. getClothesInfo reads the drawable and
' texture variation of component slots 0, 1, 2, 4, 5, 7 and 9 into paired fields, and reads the
' prop indices of slots 0 to 8 into native pointers. reloadClothesInfo writes those same values
' back to a ped. Call it only after a capture on the same instance, because otherwise the fields
' still hold their default zeros.
Imports GTA

Public Class ClothesBackup
    Dim pl_mvar0 _
        , pl_mvar1 _
        , pl_mvar2 _
        , pl_mvar4 _
        , pl_mvar5 _
        , pl_mvar7 _
        , pl_mvar9 _
        , pl_tvar0 _
        , pl_tvar1 _
        , pl_tvar2 _
        , pl_tvar4 _
        , pl_tvar5 _
        , pl_tvar7 _
        , pl_tvar9 As Short

    ''' <summary>
    ''' The constructor creates each pointer for Integer, so GET_CHAR_PROP_INDEX can write a prop
    ''' index into it as an out parameter. The constructor fills indices 0 to 8.
    ''' </summary>
    Dim prop(9) As Native.Pointer
    Sub New()
        For i As Short = 0 To 8
            prop(i) = New Native.Pointer(GetType(Integer))
        Next
    End Sub
    Sub getClothesInfo(p As Ped)
        pl_mvar0 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, 0)
        pl_mvar1 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, 1)
        pl_mvar2 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, 2)
        pl_mvar4 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, 4)
        pl_mvar5 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, 5)
        pl_mvar7 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, 7)
        pl_mvar9 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, 9)

        pl_tvar0 = Native.Function.Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", p, 0)
        pl_tvar1 = Native.Function.Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", p, 1)
        pl_tvar2 = Native.Function.Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", p, 2)
        pl_tvar4 = Native.Function.Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", p, 4)
        pl_tvar5 = Native.Function.Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", p, 5)
        pl_tvar7 = Native.Function.Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", p, 7)
        pl_tvar9 = Native.Function.Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", p, 9)

        ' The prop index comes back through prop(i), not as a return value, and the restore later
        ' reads it as prop(i).Value.
        For i As Short = 0 To 8
            Native.Function.Call("GET_CHAR_PROP_INDEX", p, i, prop(i))
        Next
    End Sub
    Sub reloadClothesInfo(ByRef p As Ped)
        ' Because the ped is reset to defaults first, slots 3, 6 and 8, which are not saved here,
        ' end up at their default variation whatever the ped wore before.
        Native.Function.Call("SET_CHAR_DEFAULT_COMPONENT_VARIATION", p)
        Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", p, 0, pl_mvar0, pl_tvar0)
        Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", p, 1, pl_mvar1, pl_tvar1)
        Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", p, 2, pl_mvar2, pl_tvar2)
        Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", p, 4, pl_mvar4, pl_tvar4)
        Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", p, 5, pl_mvar5, pl_tvar5)
        Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", p, 7, pl_mvar7, pl_tvar7)
        Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", p, 9, pl_mvar9, pl_tvar9)
        ' Props are cleared before the saved ones are reapplied, so any prop added after the
        ' capture is dropped.
        Native.Function.Call("CLEAR_ALL_CHAR_PROPS", p)
        For i As Short = 0 To 8
            Native.Function.Call("SET_CHAR_PROP_INDEX", p, i, CInt(prop(i).Value))
        Next
    End Sub
End Class
