' Runs each tick of the race editor. While the edit menu is on, it flies a free camera with the
' mouse and movement keys and projects a ground marker where the camera points. The user can pick
' and drag a checkpoint, or pick, move and rotate a ramp, under that marker. Selection is
' refreshed only while the left mouse button is up, so holding the button keeps working on the
' same item. The player character is hidden, frozen and kept under the camera while editing, and
' is restored when the menu closes.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports System.Drawing


Partial Public Class DeathRace
    Inherits Script

    'Edit Race

    Private Sub createEditRaceModeTick()
        'Edit race tick mode, do all the stuffs here
        If mEditRace.bMenuON Then

            ' A dead player ends the edit session through RE_FinishTest, and the rest of the tick
            ' is skipped.
            If (Player.Character.Health < 0) Then
                RE_FinishTest()
                Exit Sub
            End If

            'display points
            Dim distance As Double = 0
            ' Each loaded point stores its screen position and whether its number should be drawn,
            ' which is true only when it is within 150 units of the camera horizontally and on
            ' screen.
            For Each p In RE_editRace.LoadedRacePoints
                Dim pos3D As Vector3 = p.pos + Vector3.WorldUp * 5
                distance = pos3D.DistanceTo2D(Game.CurrentCamera.Position)

                'sprite  depend of camera
                If distance < 150 AndAlso myNative.isCoordVisible(pos3D, 1) Then
                    ' Distance is turned into a closeness value capped at 50. A point 130 units
                    ' away gives 25, while one 100 units away gives 55 and is clamped to 50.
                    distance = 155 - distance
                    If distance > 50 Then distance = 50
                    p.pos2D = myNative.CoordToScreen(pos3D)
                    p.bDrawNumber = True
                Else
                    p.bDrawNumber = False
                End If
            Next

            ' On the first tick the edit camera is only created; marker, selection and movement
            ' logic start on the next tick.
            If Not (Exists(RE_camEdit)) Then

                'first time init
                RE_camEdit = New Camera

                If Exists(RE_camEdit) Then
                    RE_camEdit.FOV = 50
                    ' The camera starts from the game camera's position and direction, so
                    ' activating it does not jump the view.
                    RE_camEdit.Position = myNative.game_camera.Position
                    RE_camEdit.Direction = myNative.game_camera.Direction
                End If

            Else

                ' The wanted level is cleared on every editing tick.
                If myNative.getWantedLevel > 0 Then
                    myNative.changeWantedLevel(0, False)
                End If

                ' While the race is being played, the editing logic below is skipped.
                If RE_editRace.InRace Then Exit Sub
                RE_CheckWaypoint(False)

                'Find point for indicator
                Dim curPos As Vector3 = RE_camEdit.Position
                Dim grndPos As Vector3
                ' Ray march along the camera direction in 0.5-unit steps for up to 100 units,
                ' stopping once the step is less than 1 unit above the ground below it. For
                ' example, a camera 10 units above flat ground looking 45° down drops about 0.35
                ' per step and stops after roughly 26 steps. With no hit, the ground under the
                ' last step is used.
                Do While curPos.DistanceTo(RE_camEdit.Position) < 100
                    curPos = curPos + RE_camEdit.Direction * 0.5
                    grndPos = World.GetGroundPosition(curPos, GroundType.NextBelowCurrent)
                    If curPos.Z - grndPos.Z < 1 Then Exit Do
                Loop
                ' Negative ground heights are clamped to zero.
                If grndPos.Z < 0 Then grndPos.Z = 0
                RE_IndicatorPos = grndPos
                ' The yellow marker shows where a click would place or select.
                SomeNativeCalls.drawCheckpoint(RE_IndicatorPos, 5, 255, 235, 0, 100)

                'Display all checkpoint
                For Each M In RE_editRace.LoadedRacePoints
                    ' Only checkpoints within 150 units horizontally of the camera are drawn, in
                    ' white.
                    If M.pos.DistanceTo2D(Game.CurrentCamera.Position) < 150 Then
                        SomeNativeCalls.drawCheckpoint(M.pos, 5, 255, 255, 255, 100)
                    End If
                Next


                ' The same button state drives both selection (released) and dragging (held).
                Dim bMouseClicked = Game.IsKeyPressed(Keys.LButton)

                If Not bMouseClicked Then
                    ' The selection is reset on each released tick and goes to the first point
                    ' within 5 units of the marker. A ramp still selected from the previous tick
                    ' blocks checkpoint selection for that tick, because the ramp is cleared only
                    ' further down.
                    RE_currentCheckpoint = Vector3.Zero
                    If RE_currentRamp Is Nothing Then
                        'Select check point
                        For Each M In RE_editRace.LoadedRacePoints
                            If M.pos.DistanceTo(RE_IndicatorPos) <= 5 Then
                                RE_currentCheckpoint = M.pos
                                ' The selected item's position is remembered, so reactivating the
                                ' camera frames it.
                                RE_LastCamPos = M.pos
                                Exit For
                            End If
                        Next
                    End If
                End If

                'show selected check point
                If (RE_currentCheckpoint <> Vector3.Zero) Then
                    SomeNativeCalls.drawCheckpoint(RE_currentCheckpoint, 5, 255, 0, 0, 100)

                    'drag and drop selected check point
                    If bMouseClicked Then
                        ' The point is found by exact position match, so points sharing one
                        ' position always resolve to the first of them.
                        Dim currentPointIndex As Int16 = -1

                        For Each M In RE_editRace.LoadedRacePoints
                            If M.pos = RE_currentCheckpoint Then
                                currentPointIndex = RE_editRace.LoadedRacePoints.IndexOf(M)
                                Exit For
                            End If
                        Next

                        If currentPointIndex > -1 Then
                            ' The dragged point follows the marker. Updating RE_currentCheckpoint
                            ' lets the next tick's position match find the same point again.
                            RE_currentCheckpoint = RE_IndicatorPos

                            'update
                            RE_editRace.LoadedRacePoints(currentPointIndex).pos = RE_currentCheckpoint

                            'update blipPos
                            If Exists(RE_editRace.LoadedRacePoints(currentPointIndex).blipPos) Then
                                ' The point's blip is deleted and recreated at the new position,
                                ' with no icon.
                                RE_editRace.LoadedRacePoints(currentPointIndex).blipPos.Delete()
                            End If
                            RE_editRace.LoadedRacePoints(currentPointIndex).blipPos = myNative.attachBlipToCoord(RE_editRace.LoadedRacePoints(currentPointIndex).pos)
                            RE_editRace.LoadedRacePoints(currentPointIndex).blipPos.Icon = BlipIcon.None
                        End If
                    Else
                        ' The hint appears only once more than 2 seconds have passed since
                        ' timeWaitShowEditMsg.
                        If Now.Subtract(timeWaitShowEditMsg).TotalMilliseconds > 2000 Then msg("Click and drag to move checkpoint, press X to duplicate this checkpoint...", 100)
                    End If
                End If

                If Not bMouseClicked Then
                    RE_currentRamp = Nothing

                    ' Ramps are tested only when no checkpoint is selected, using a spot 2 units
                    ' behind the ramp that must lie within 5 units of the marker.
                    If RE_currentCheckpoint = Vector3.Zero Then
                        For Each R In RE_editRace.ramps
                            'select ramp
                            If Exists(R.ramp) AndAlso R.ramp.GetOffsetPosition(Vector3.RelativeBack * 2).DistanceTo(RE_IndicatorPos) < 5 Then
                                RE_currentRamp = R
                                RE_LastCamPos = R.pos
                                Exit For
                            End If
                        Next
                    End If
                End If

                'Show selected Ramp
                If Exists(RE_currentRamp) Then
                    SomeNativeCalls.drawCheckpoint(RE_currentRamp.ramp.GetOffsetPosition(Vector3.RelativeBack * 2), 6, 255, 0, 0, 100)

                    Dim currentRampIndex As Int16 = RE_editRace.ramps.IndexOf(RE_currentRamp)
                    If currentRampIndex > -1 Then

                        ' The rotation step is 0.5 degrees per tick, 1 with Sprint, or 0.25 with
                        ' Jump.
                        Dim multiple As Double = 1
                        If (Game.IsGameKeyPressed(GameKey.Sprint)) Then
                            multiple += 1
                        ElseIf (Game.IsGameKeyPressed(GameKey.Jump)) Then
                            multiple -= 0.5
                        End If

                        'at first we move
                        If bMouseClicked = True Then
                            ' While the button is held, the ramp follows the marker.
                            RE_currentRamp.pos = RE_IndicatorPos
                        End If

                        If (Game.IsKeyPressed(Keys.Left)) Then
                            'rotation
                            RE_currentRamp.rotation.Z = RE_currentRamp.rotation.Z + (0.5 * multiple)
                            ' Heading wraps from above 360 back to 0 and from 0 or below up to
                            ' 360. Pitch, handled below, wraps only when it drops strictly under
                            ' 0.
                            If RE_currentRamp.rotation.Z > 360 Then RE_currentRamp.rotation.Z = 0
                        ElseIf (Game.IsKeyPressed(Keys.Right)) Then
                            RE_currentRamp.rotation.Z = RE_currentRamp.rotation.Z - (0.5 * multiple)
                            If RE_currentRamp.rotation.Z <= 0 Then RE_currentRamp.rotation.Z = 360
                        ElseIf (Game.IsKeyPressed(Keys.Prior)) Then
                            'rotation
                            RE_currentRamp.rotation.X = RE_currentRamp.rotation.X + (0.5 * multiple)
                            If RE_currentRamp.rotation.X > 360 Then RE_currentRamp.rotation.X = 0
                        ElseIf (Game.IsKeyPressed(Keys.Next)) Then
                            RE_currentRamp.rotation.X = RE_currentRamp.rotation.X - (0.5 * multiple)
                            If RE_currentRamp.rotation.X < 0 Then RE_currentRamp.rotation.X = 360
                        End If

                        'update last menu rotation
                        RE_lastRampRotation = RE_currentRamp.rotation

                        ' The edited record is stored back into the list. The world object gets
                        ' its position and rotation, and is kept frozen with collision off while
                        ' it is edited.
                        RE_editRace.ramps(currentRampIndex) = RE_currentRamp
                        RE_currentRamp.ramp.Position = RE_currentRamp.pos
                        RE_currentRamp.ramp.Rotation = RE_currentRamp.rotation

                        RE_currentRamp.ramp.FreezePosition = True
                        RE_currentRamp.ramp.Collision = False
                    End If

                    ' The ramp hint uses the same 2-second gate as the checkpoint hint.
                    If Now.Subtract(timeWaitShowEditMsg).TotalMilliseconds > 2000 Then msg("Click and drag to move ramp, press Left/Right/Pg Up/Pg Down to rotate...", 100)
                End If

                'Edit
                If Not (RE_camEdit.isActive) Then
                    ' Runs whenever the edit camera is inactive, such as on the first editing
                    ' tick. By default the camera takes over the game camera's view.
                    RE_camEdit.Position = myNative.game_camera.Position
                    RE_camRotation = myNative.game_camera.Rotation

                    If Not RE_editRace.bNewRace Then
                        ' For an existing race, the camera is placed near the last selected item,
                        ' or the first checkpoint if none, 10 units up and aimed at it. This needs
                        ' at least one loaded point.
                        If RE_LastCamPos = Vector3.Zero Then RE_LastCamPos = RE_editRace.LoadedRacePoints(0).pos
                        RE_camEdit.Position = RE_LastCamPos.Around(10) + Vector3.WorldUp * 10
                        RE_camRotation = Helper.DirectionToRotation(Vector3.Normalize(RE_LastCamPos - RE_camEdit.Position), 0)
                    End If

                    'fix camera heading
                    RE_camEdit.Rotation = RE_camRotation

                    RE_camEdit.Activate()
                    ' The player is cleared of tasks, hidden, frozen and made non-colliding, so
                    ' the body does not interfere while it trails the camera.
                    Player.Character.Task.ClearAllImmediately()
                    Player.Character.Visible = False

                    Player.Character.FreezePosition = True
                    myNative.setPedCollision(Player.Character, False)
                End If

                'Move camera
                RE_camRotation.Z = RE_camRotation.Z + Game.Mouse.MovementPixel.X * -0.1
                RE_camRotation.X = RE_camRotation.X + Game.Mouse.MovementPixel.Y * -0.1

                'fix camera heading
                RE_camEdit.Rotation = RE_camRotation

                'Player follow to camera
                Player.Character.Position = RE_camEdit.Position.ToGround
                ' The player's heading matches the camera, which the strafe movement below relies
                ' on for its left and right directions.
                Player.Character.Heading = RE_camEdit.Heading

                ' Movement is disabled while a menu item takes text input, so typing does not move
                ' the camera.
                If Not mEditRace.actualItem.bTextImput Then
                    ' Camera speed is 0.5 units per tick, 1.5 with Sprint, or 0.2 with Jump.
                    Dim multiple As Double = 0.5
                    If (Game.IsGameKeyPressed(GameKey.Sprint)) Then
                        multiple += 1
                    ElseIf (Game.IsGameKeyPressed(GameKey.Jump)) Then
                        multiple -= 0.3
                    End If

                    If (Game.IsGameKeyPressed(GameKey.Forward)) Then
                        RE_camEdit.Position = RE_camEdit.Position + (RE_camEdit.Direction * multiple)
                    ElseIf (Game.IsGameKeyPressed(GameKey.Backward)) Then
                        RE_camEdit.Position = RE_camEdit.Position - (RE_camEdit.Direction * multiple)
                    End If

                    If (Game.IsGameKeyPressed(GameKey.MoveLeftOnly)) Then
                        ' Strafing uses a unit vector toward the player's left or right side,
                        ' which matches the camera's sides because the headings are kept equal.
                        RE_camEdit.Position = RE_camEdit.Position + (Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeLeft) - Player.Character.Position) * multiple)
                    ElseIf (Game.IsGameKeyPressed(GameKey.MoveRightOnly)) Then
                        RE_camEdit.Position = RE_camEdit.Position + (Vector3.Normalize(Player.Character.GetOffsetPosition(Vector3.RelativeRight) - Player.Character.Position) * multiple)
                    End If
                End If

            End If

        Else

            'Quit
            If Exists(RE_camEdit) AndAlso RE_camEdit.isActive Then
                ' Closing the menu hands the view back and puts the player on the ground, visible,
                ' colliding and unfrozen.
                RE_camEdit.Deactivate()
                Player.Character.Position = Player.Character.Position.ToGround()
                Player.Character.Visible = True
                myNative.setPedCollision(Player.Character, True)
                Player.Character.FreezePosition = False
            End If

        End If
    End Sub
End Class
