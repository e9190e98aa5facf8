Imports System.IO
Imports GTA
Imports GTA.Native

''' <summary>
''' Helpers around the game's natives used by every part of the script: messages, INI files, sounds,
''' effects, blips, cameras, the wanted level and ped reactions.
''' </summary>
Public Class SomeNativeCalls

    Public Enum vehicleType
        Car
    End Enum

    ''' <summary>
    ''' One on-screen message at a time: Display keeps the text for the given milliseconds and Tick
    ''' draws it while it lasts.
    ''' </summary>
    Public Class TDisplayMsg
        Private sText As String = ""
        Private timeEnd As DateTime = Now

        Public Sub Display(ByVal text As String, ByVal time As Integer)
            sText = text
            timeEnd = Now.AddMilliseconds(time)
        End Sub

        Public Sub Tick(ByVal e As GraphicsEventArgs)
            If Now < timeEnd Then e.Graphics.DrawText(sText, 20, Game.Resolution.Height - 80)
        End Sub
    End Class

    ''' <summary>
    ''' A plain-text INI file: "[section]" lines and "key=value" lines below them. Sections and keys
    ''' are matched without regard to case; writing keeps the rest of the file.
    ''' </summary>
    Public Class customIniFile
        Private sPath As String

        Public Sub New(ByVal path As String)
            sPath = path
        End Sub

        Private Function readLines() As List(Of String)
            If File.Exists(sPath) Then Return New List(Of String)(File.ReadAllLines(sPath))
            Return New List(Of String)
        End Function

        ''' <summary>
        ''' Index of the key's line in the section (-1 where missing) and of the section's last line
        ''' (-1 where the section is missing).
        ''' </summary>
        Private Sub find(ByVal lines As List(Of String), ByVal key As String, ByVal section As String, ByRef iSectionEnd As Integer, ByRef iKey As Integer)
            iSectionEnd = -1 : iKey = -1
            For i As Integer = 0 To lines.Count - 1
                Dim l As String = lines(i).Trim()
                If l.StartsWith("[") AndAlso l.EndsWith("]") Then
                    If iSectionEnd > -1 Then Exit Sub
                    If String.Equals(l.Substring(1, l.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase) Then iSectionEnd = i
                ElseIf iSectionEnd > -1 Then
                    If l <> "" Then iSectionEnd = i
                    If l.Contains("=") AndAlso String.Equals(l.Substring(0, l.IndexOf("=")).Trim(), key, StringComparison.OrdinalIgnoreCase) Then iKey = i : Exit Sub
                End If
            Next
        End Sub

        Public Function ReadINI(ByVal key As String, ByVal section As String, Optional ByVal sDefault As String = "") As String
            Dim lines = readLines(), iSection, iKey As Integer
            find(lines, key, section, iSection, iKey)
            If iKey = -1 Then Return sDefault
            Return lines(iKey).Substring(lines(iKey).IndexOf("=") + 1).Trim()
        End Function

        ''' <summary>
        ''' Reads the key; a missing key gives the default, which is also written to the file when
        ''' bWriteDefault is set.
        ''' </summary>
        Public Function settingsGetString(ByVal key As String, ByVal section As String, ByVal sDefault As String, ByVal bWriteDefault As Boolean) As String
            Dim lines = readLines(), iSection, iKey As Integer
            find(lines, key, section, iSection, iKey)
            If iKey > -1 Then Return lines(iKey).Substring(lines(iKey).IndexOf("=") + 1).Trim()
            If bWriteDefault Then WriteINI(key, section, sDefault)
            Return sDefault
        End Function

        Public Sub WriteINI(ByVal key As String, ByVal section As String, ByVal value As String)
            Dim lines = readLines(), iSectionEnd, iKey As Integer
            find(lines, key, section, iSectionEnd, iKey)
            If iKey > -1 Then
                lines(iKey) = key & "=" & value
            ElseIf iSectionEnd > -1 Then
                lines.Insert(iSectionEnd + 1, key & "=" & value)
            Else
                lines.Add("[" & section & "]")
                lines.Add(key & "=" & value)
            End If
            File.WriteAllLines(sPath, lines)
        End Sub
    End Class

    ''' <summary>
    ''' Reads what Vector3.ToString writes ("X:1 Y:2 Z:3"); unreadable text gives Vector3.Zero.
    ''' </summary>
    Public Shared Function StringToVector3(ByVal s As String) As Vector3
        Dim parts = s.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim v(2) As Single
        If parts.Length <> 3 Then Return Vector3.Zero
        For i As Integer = 0 To 2
            If Not Single.TryParse(parts(i).Substring(parts(i).IndexOf(":") + 1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v(i)) Then Return Vector3.Zero
        Next
        Return New Vector3(v(0), v(1), v(2))
    End Function

    Public Shared Function stringToInt32(ByVal s As String, ByVal iDefault As Integer) As Integer
        Dim i As Integer
        If Integer.TryParse(s, i) Then Return i
        Return iDefault
    End Function

    Public Shared Function stringToDouble(ByVal s As String, ByVal dDefault As Double) As Double
        Dim d As Double
        If Double.TryParse(s, d) Then Return d
        Return dDefault
    End Function

    ''' <summary>
    ''' Signed difference a - b in degrees, from -180 to 180: positive when a lies counter-clockwise
    ''' (to the left) of b.
    ''' </summary>
    Public Shared Function headingDiff(ByVal a As Double, ByVal b As Double) As Double
        Dim d As Double = (a - b) Mod 360
        If d > 180 Then d -= 360
        If d < -180 Then d += 360
        Return d
    End Function

    ''' <summary>
    ''' Waits in the script that calls it, as Script.Wait does, also from shared code.
    ''' </summary>
    Public Shared Sub waitEx(ByVal time As Integer)
        Game.WaitInCurrentScript(time)
    End Sub

    Public Shared Function getSoundID() As Integer
        Return Native.Function.Call(Of Integer)("GET_SOUND_ID")
    End Function

    Public Shared Sub playSoundFromPos(ByVal sound As String, ByVal pos As Vector3, Optional ByVal soundID As Integer = -1)
        Native.Function.Call("PLAY_SOUND_FROM_POSITION", soundID, sound, pos.X, pos.Y, pos.Z)
    End Sub

    Public Shared Sub playSoundFromObject(ByVal sound As String, ByVal obj As [Object], ByVal soundID As Integer)
        Native.Function.Call("PLAY_SOUND_FROM_OBJECT", soundID, sound, obj)
    End Sub

    Public Shared Sub stopSound(ByVal soundID As Integer)
        Native.Function.Call("STOP_SOUND", soundID)
    End Sub

    Public Shared Sub drawCheckpoint(ByVal pos As Vector3, ByVal radius As Double, ByVal r As Integer, ByVal g As Integer, ByVal b As Integer, ByVal a As Integer)
        Native.Function.Call("DRAW_CHECKPOINT_WITH_ALPHA", pos.X, pos.Y, pos.Z, radius, r, g, b, a)
    End Sub

    Public Shared Sub triggerPTFXOnObject(ByVal fx As String, ByVal obj As [Object], ByVal offset As Vector3, ByVal rotation As Vector3, ByVal scale As Double)
        Native.Function.Call("TRIGGER_PTFX_ON_OBJ", fx, obj, offset.X, offset.Y, offset.Z, rotation.X, rotation.Y, rotation.Z, scale)
    End Sub

    ''' <summary>
    ''' The fades wait until the screen is black, or back, before returning.
    ''' </summary>
    Public Shared Sub fadeScreenToBlack(ByVal time As Integer)
        Native.Function.Call("DO_SCREEN_FADE_OUT", time)
        waitEx(time)
    End Sub

    Public Shared Sub fadeScreenBackToNormal(ByVal time As Integer)
        Native.Function.Call("DO_SCREEN_FADE_IN", time)
        waitEx(time)
    End Sub

    Public Function getScriptName() As String
        Return Reflection.Assembly.GetExecutingAssembly().GetName().Name
    End Function

    Public Sub setPedCollision(ByVal p As Ped, ByVal bOn As Boolean)
        Native.Function.Call("SET_CHAR_COLLISION", p, bOn)
    End Sub

    Public Sub setCarCollision(ByVal v As Vehicle, ByVal bOn As Boolean)
        Native.Function.Call("SET_CAR_COLLISION", v, bOn)
    End Sub

    ''' <summary>
    ''' Releases a ped, vehicle or object to the game; Nothing or a deleted one is passed over.
    ''' </summary>
    Public Sub NoLongerNeededSafely(ByVal e As Entity)
        If e IsNot Nothing AndAlso e.Exists() Then e.NoLongerNeeded()
    End Sub

    Public Function attachBlipToCoord(ByVal pos As Vector3) As Blip
        Return Blip.AddBlip(pos)
    End Function

    Public Function isCoordVisible(ByVal pos As Vector3, ByVal radius As Double) As Boolean
        Return Native.Function.Call(Of Boolean)("CAM_IS_SPHERE_VISIBLE", Game.CurrentCamera, pos.X, pos.Y, pos.Z, radius)
    End Function

    ''' <summary>
    ''' Screen position in pixels of a point seen by the current camera (FOV is the vertical angle).
    ''' </summary>
    Public Function CoordToScreen(ByVal pos As Vector3) As Vector2
        Dim cam As Camera = Game.CurrentCamera
        Dim f As Vector3 = cam.Direction
        Dim r As Vector3 = Vector3.Normalize(New Vector3(f.Y, -f.X, 0))
        Dim u As New Vector3(r.Y * f.Z - r.Z * f.Y, r.Z * f.X - r.X * f.Z, r.X * f.Y - r.Y * f.X)
        Dim d As Vector3 = pos - cam.Position
        Dim depth As Double = d.X * f.X + d.Y * f.Y + d.Z * f.Z
        If depth <= 0 Then Return New Vector2(-1, -1)
        Dim scale As Double = (Game.Resolution.Height / 2) / Math.Tan(cam.FOV * Math.PI / 360) / depth
        Return New Vector2(CSng(Game.Resolution.Width / 2 + (d.X * r.X + d.Y * r.Y + d.Z * r.Z) * scale), _
                           CSng(Game.Resolution.Height / 2 - (d.X * u.X + d.Y * u.Y + d.Z * u.Z) * scale))
    End Function

    Public ReadOnly Property game_camera As Camera
        Get
            Return Game.DefaultCamera
        End Get
    End Property

    Public Function getWantedLevel() As Integer
        Dim level As New Pointer(GetType(Integer))
        Native.Function.Call("STORE_WANTED_LEVEL", Game.LocalPlayer, level)
        Return level.Value
    End Function

    ''' <summary>
    ''' With bNoDrop the level can only go up.
    ''' </summary>
    Public Sub changeWantedLevel(ByVal level As Integer, ByVal bNoDrop As Boolean)
        Native.Function.Call(If(bNoDrop, "ALTER_WANTED_LEVEL_NO_DROP", "ALTER_WANTED_LEVEL"), Game.LocalPlayer, level)
        Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Game.LocalPlayer)
    End Sub

    ''' <summary>
    ''' Sends a ped running from pos unless it is the player, exceptPed or needed by a mission.
    ''' </summary>
    Private Function scare(ByVal p As Ped, ByVal pos As Vector3, ByVal radius As Double, ByVal exceptPed As Ped) As Boolean
        If p Is Nothing OrElse Not p.Exists() OrElse p = exceptPed OrElse p = Game.LocalPlayer.Character OrElse p.isRequiredForMission Then Return False
        Native.Function.Call("TASK_SMART_FLEE_POINT", p, pos.X, pos.Y, pos.Z, radius, 10000)
        Return True
    End Function

    ''' <summary>
    ''' Every ped within radius runs off; type names the threat and is not told apart yet.
    ''' </summary>
    Public Sub scarePedsAux(ByVal pos As Vector3, ByVal radius As Double, ByVal type As vehicleType, ByVal exceptPed As Ped)
        For Each p As Ped In World.GetPeds(pos, radius)
            scare(p, pos, radius, exceptPed)
        Next
    End Sub

    ''' <summary>
    ''' At most count peds within radius run off.
    ''' </summary>
    Public Sub scarePeds(ByVal pos As Vector3, ByVal radius As Double, ByVal count As Integer)
        For Each p As Ped In World.GetPeds(pos, radius)
            If count <= 0 Then Exit For
            If scare(p, pos, radius, Nothing) Then count -= 1
        Next
    End Sub

    ''' <summary>
    ''' Plays the animation on a ped that exists; a failure leaves the ped as it was.
    ''' </summary>
    Public Sub securePlayAnim(ByVal p As Ped, ByVal animSet As AnimationSet, ByVal anim As String, ByVal speed As Double, ByVal flags As AnimationFlags)
        Try
            If p IsNot Nothing AndAlso p.Exists() Then p.Animation.Play(animSet, anim, speed, flags)
        Catch
        End Try
    End Sub

    Public Sub setAnimPercent(ByVal p As Ped, ByVal animSetName As String, ByVal anim As String, ByVal percent As Double)
        Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", p, animSetName, anim, percent)
    End Sub

End Class
