' Race-editor side of the script: it keeps map blips in step with the edited race's checkpoints,
' edits checkpoints and ramps at the editor cursor position, and runs a test race. The cursor is
' RE_IndicatorPos and the current selection is RE_currentCheckpoint or RE_currentRamp. While
' editing, ramps stay frozen with collision off. TestRace turns their collision on, rebuilds
' raceDrivers as a single new driver, seats the player beside that driver and hands RE_editRace to
' startupRace. The bTesting flag makes the next TestRace call end the test instead.
Imports GTA
Imports GTA.Native
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class DeathRace
    Inherits Script

#Region "Race Editor"
    ''' <summary>
    ''' Walks the native blip list with the first/next calls and deletes each blip until none is
    ''' returned; any error stops the walk silently.
    ''' </summary>
    Private Sub clearRaceBlips()
        Try
            Dim b As Blip = Native.Function.Call(Of Blip)("GET_FIRST_BLIP_INFO_ID", 0)
            While Exists(b) : b.Delete() : b = Native.Function.Call(Of Blip)("GET_NEXT_BLIP_INFO_ID", 0) : End While
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Clears existing blips first, then gives every loaded checkpoint a fresh destination blip at
    ''' its position.
    ''' </summary>
    Private Sub createRaceBlips()
        clearRaceBlips()
        For Each RP As TRace.TRacePoint In RE_editRace.LoadedRacePoints
            RP.blipPos = myNative.attachBlipToCoord(RP.pos)
            RP.blipPos.Icon = BlipIcon.Misc_Destination
        Next
    End Sub
    ''' <summary>
    ''' Acts as a toggle: a second call while testing goes to RE_FinishTest. Each failure path below
    ''' also calls RE_FinishTest, so bTesting does not stay set.
    ''' </summary>
    Private Sub TestRace()
        If RE_editRace.bTesting Then
            RE_FinishTest() : Exit Sub
        End If
        ' A test needs at least one configured car in mCarsList.
        If mCarsList.items.Count = 0 Then msg("You need at least one car configured to run a test.", 5000) : Exit Sub
        mEditRace.Hide()
        If Exists(RE_editRace) Then
            For Each RP As TRace.TRacePoint In RE_editRace.LoadedRacePoints
                If Exists(RP.blipPos) Then RP.blipPos.Delete()
            Next
        End If
        RE_editRace.bTesting = True
        msg("Test race...", 3000)
        For Each ramp In RE_editRace.ramps
            If Exists(ramp.ramp) Then ramp.ramp.Collision = True
        Next


        ' Ends and discards any drivers left from a previous race, so the list is always empty
        ' when the test driver is built.
        For Each rd In raceDrivers
            finishRaceForDriver(rd)
        Next
        raceDrivers.Clear()

        'creat new driver for test
        If raceDrivers.Count = 0 Then
            ' Builds one driver with a random entry from carTypes; it becomes raceDrivers(0),
            ' which the steps below rely on.
            Dim d As New DR_Vehicle()
            If d.createDriver Then
                d.CopyCfg(carTypes(TRandom.Next(0, carTypes.Count)))
                If d.createItens Then
                    d.driver.Task.ClearAllImmediately()
                    d.driver.Task.WarpIntoVehicle(d.Car, VehicleSeat.Driver)
                    Dim timeBeforeCreation = Now
                    ' Polls every 10 ms for up to 2000 ms until the driver is seated or dead.
                    ' Either a timeout or a dead driver counts as failure.
                    While (Now.Subtract(timeBeforeCreation).TotalMilliseconds < 2000 AndAlso Not d.driver.isSittingInVehicle AndAlso d.driver.Health > 0)
                        Wait(10)
                    End While
                    If (Now.Subtract(timeBeforeCreation).TotalMilliseconds >= 2000 OrElse d.driver.Health <= 0) Then
                        msg("Error creating driver.", 3000) : d.free() : RE_FinishTest() : Exit Sub
                    End If
                    ' Moves the car to the next street position found near a random point within
                    ' 10 units of the player.
                    d.Car.Position = World.GetNextPositionOnStreet(Player.Character.Position.Around(10))
                    DRCarsList.Add(d)
                    msg("Driver created.", 3000)
                Else
                    'ops... error creating vehicle...
                    msg("Error creating driver.", 3000) : d.free() : RE_FinishTest() : Exit Sub
                End If
            Else
                msg("Error creating driver.", 3000) : RE_FinishTest() : Exit Sub
            End If
            raceDrivers.Add(d)
        End If

        raceDrivers(0).driver.Health = 100
        raceDrivers(0).driver.Task.ClearAllImmediately()
        raceDrivers(0).driver.Task.WarpIntoVehicle(raceDrivers(0).Car, VehicleSeat.Driver)
        Player.Character.Task.ClearAllImmediately()
        ' The player rides as front passenger of the test driver's car.
        Player.Character.Task.WarpIntoVehicle(raceDrivers(0).Car, VehicleSeat.RightFront)
        SomeNativeCalls.waitEx(1000)
        RE_editRace.bTesting = True
        startupRace(RE_editRace)
    End Sub

    Private Sub RE_removeActualItem()
        Dim checkpRemoved As Boolean = False
        ' Vector3.Zero means no checkpoint is selected. The match below uses exact position
        ' equality.
        If RE_currentCheckpoint <> Vector3.Zero Then
            For Each CP In RE_editRace.LoadedRacePoints
                If CP.pos = RE_currentCheckpoint Then
                    If Exists(CP.blipPos) Then CP.blipPos.Delete()
                    ' Exit For right after Remove keeps the loop from touching the changed
                    ' collection.
                    RE_editRace.LoadedRacePoints.Remove(CP)
                    msg("Checkpoint removed...", 3000) : checkpRemoved = True
                    Exit For
                End If
            Next
        End If

        If Exists(RE_currentRamp) Then
            For Each ramp As TRace.TRamp In RE_editRace.ramps
                If ramp.ramp = RE_currentRamp.ramp Then
                    ' Moves the ramp object to a random point within 50 units of the world origin
                    ' before releasing it and dropping it from the race.
                    ramp.ramp.Position = Vector3.Zero.Around(50)
                    myNative.NoLongerNeededSafely(ramp.ramp)
                    RE_editRace.ramps.Remove(ramp)
                    msg("Ramp removed...", 3000) : checkpRemoved = True
                    Exit For
                End If
            Next
        End If

        ' Restarts the edit-message timer and plays a click at the editor camera only when
        ' something was removed.
        If checkpRemoved Then
            timeWaitShowEditMsg = Now
            SomeNativeCalls.playSoundFromPos("collisions_collisions_loud_click", RE_camEdit.Position, -1)
        ElseIf Not checkpRemoved Then
            msg("Nothing to remove here...", 3000)
        End If
    End Sub

    Private Sub RE_addCheckpoint()
        If mEditRace.actualItem().bTextImput Then msg("Can't add checkpoint while editing Name, Laps or Num. Drivers.", 2000) : Exit Sub
        Dim CanAddPoint As Boolean = True
        For Each CP In RE_editRace.LoadedRacePoints
            ' Rejects the cursor if any checkpoint is closer than 6 units. For example, 5.9 units
            ' away is refused and exactly 6 is allowed.
            If CP.pos.DistanceTo(RE_IndicatorPos) < 6 Then
                CanAddPoint = False : Exit For
            End If
        Next
        If Not CanAddPoint Then msg("You can't add a checkpoint here, too much close from another checkpoint.", 3000) : Exit Sub
        RE_editRace.addRacePoint(RE_IndicatorPos)
        ' Takes the last list item as the new point, so this step depends on addRacePoint
        ' appending to the list.
        RE_editRace.LoadedRacePoints.Item(RE_editRace.LoadedRacePoints.Count - 1).blipPos = myNative.attachBlipToCoord(RE_IndicatorPos)
        SomeNativeCalls.playSoundFromPos("collisions_collisions_loud_click", RE_camEdit.Position, -1)
        msg("Checkpoint added...", 3000)
    End Sub

    Private Sub RE_addRamp()
        If mEditRace.actualItem().bTextImput Then msg("Can't add ramp while editing Name, Laps or Num. Drivers.", 2000) : timeWaitShowEditMsg = Now : Exit Sub
        Dim newRamp As New TRace.TRamp
        newRamp.pos = RE_IndicatorPos
        ' With a ramp selected, that ramp is moved to the cursor instead of creating a new object.
        ' The Contains check below then keeps it from being added twice.
        If Exists(RE_currentRamp) AndAlso Exists(RE_currentRamp.ramp) Then
            newRamp = RE_currentRamp : newRamp.pos = RE_IndicatorPos
        Else : createRamp(newRamp)
        End If
        SomeNativeCalls.playSoundFromPos("collisions_collisions_loud_click", RE_camEdit.Position, -1)
        If Exists(newRamp.ramp) Then
            ' Every placed ramp takes RE_lastRampRotation. It stays frozen with collision off
            ' until TestRace turns collision on.
            newRamp.rotation = RE_lastRampRotation
            newRamp.ramp.Position = newRamp.pos
            newRamp.ramp.Rotation = RE_lastRampRotation
            newRamp.ramp.FreezePosition = True
            newRamp.ramp.Collision = False
            If Not RE_editRace.ramps.Contains(newRamp) Then RE_editRace.ramps.Add(newRamp)
            msg("Ramp created.", 3000) : timeWaitShowEditMsg = Now
        Else : msg("Error creating ramp object.", 3000) : timeWaitShowEditMsg = Now
        End If
    End Sub

    ''' <summary>
    ''' Only shows a message; no object is added.
    ''' </summary>
    Private Sub RE_addRocket()
        msg("add ro...", 3000)
    End Sub

    ''' <summary>
    ''' Only shows a message; no object is added.
    ''' </summary>
    Private Sub RE_addMG()
        msg("add mg...", 3000)
    End Sub

#End Region

End Class
