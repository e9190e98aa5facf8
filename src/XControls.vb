''' <summary>
''' Type of DeathRace.myControl, a field that nothing uses yet.
''' </summary>
Public Class XControls
End Class
