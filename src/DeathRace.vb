' Sets up a vehicle-combat racing script in which cars carry configurable miniguns and rockets and
' races are built in an in-game editor. The constructor reads hotkeys and general settings from
' settings.ini, reads car types and their gun mounts from cars.ini, builds the menu tree, hooks
' the tick, key, console and drawing handlers and the script commands, loads the races and then
' asks a mods menu to list the script. Races come from race_N.ini files into races and are
' mirrored as items in mRaces. SaveRace writes the race open in the editor (RE_editRace) back to
' disk and reloads the whole list. The shared protectedObjects list records world objects the
' script has claimed, and createRamp relies on it when picking a ramp object.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports System.Windows.Forms.Keys
Imports Microsoft.VisualBasic
Imports System.Math
Imports System.IO


Public Partial Class DeathRace
    Inherits Script

    ''' <summary>
    ''' Set True only as the constructor's last step, so it stays False while construction is still
    ''' running or if construction threw before the end.
    ''' </summary>
    Private bModOK As Boolean
    Private Shared TRandom As Random
    Private Shared myControl As XControls
    Private Shared DisplayMessage As New SomeNativeCalls.TDisplayMsg


    ''' <summary>
    ''' mMenu is the root menu. mRaces, mRaceOptions, mEditRace and mCarsList are built in the
    ''' constructor, and loadRaces rebuilds mRaces each time it reads the race files.
    ''' </summary>
    Private mMenu As Menuz
    Private mEditRace As Menuz
    Private mRaces As Menuz
    Private mRaceOptions As Menuz
    Private mCarsList As Menuz

    Private sTxdCrosshair As String
    Private sTextureCrosshair As String
    ''' <summary>
    ''' Handle returned by GET_TEXTURE for the crosshair texture inside the dictionary named by
    ''' sTxdCrosshair; both names come from settings.ini.
    ''' </summary>
    Private aimTexture As Integer

    ''' <summary>
    ''' Display aspect ratio, width divided by height: a 1920 by 1080 screen gives about 1.78.
    ''' </summary>
    Private screenCoef As Double

    ''' <summary>
    ''' Filled in the constructor by parsing key names from settings.ini into Keys values.
    ''' </summary>
    Private hkSwitchGunMode As Keys
    Private hkShowMenu As Keys
    Private hkCancelRace As Keys
    Private hkResetCar As Keys
    Private hkReleaseBackPart As Keys
    Private hkEjectSeatPassenger As Keys
    Private hkEjectSeatDriver As Keys
    Private hkResetCarParts As Keys

    Private bAddedToModsList As Boolean
    Private raceStartPos As Vector3

    Private raceStartPosLeft As Double
    Private raceStartPosBack As Double
    Private races As List(Of TRace)
    Private gunMode As Short

    ''' <summary>
    ''' Starts 1 hour, 1 minute and 1 second before the class is first used, so an elapsed-time
    ''' comparison against it already reads at least that long from the start.
    ''' </summary>
    Shared timeSinceLastPartsReset As DateTime = Now.Subtract(New TimeSpan(1, 1, 1))

    Shared protectedCarsList As New List(Of Vehicle)
    Shared protectedPedsList As New List(Of Ped)

    Private confirmCount As Short
    Private driverModel As Model
    Private playerModel As Model
    Private playerDRCar As DR_Vehicle
    Public porscheModel As String
    Public mustangModel As String
    Public playerDriverModel As String

    Shared carsToExplode As New List(Of TCarToExplode)
    ''' <summary>
    ''' World objects the script has claimed; createRamp skips any ramp object already listed here
    ''' and adds the one it takes.
    ''' </summary>
    Shared protectedObjects As New List(Of [Object])
    Shared DRCarsList As New List(Of DR_Vehicle)

    Private lastCar As Vehicle
    Private actualCar As Vehicle

    Private bAimDown As Boolean

    Private camAux As Camera
    Private aimingRot As Vector3
    Private aimingRotFinal As Vector3
    Private animSetShoot As AnimationSet
    Private cameraSubMode As Short
    Private lastCamSubMode As Short
    Private timerCheckCamSubMode As DateTime
    Private bWasAlive As Boolean
    Private playerHealth As Short

    Private timeClearStreets As DateTime
    Private carTypes As List(Of DR_Vehicle)

    Private lastRaceOptionsIndex As Short
    Private RE_camEdit As Camera
    Private RE_camRotation As Vector3
    ''' <summary>
    ''' The race open in the editor. While it exists mainMenuClose leaves the menus open, and
    ''' SaveRace writes this race to disk.
    ''' </summary>
    Private Shared RE_editRace As TRace
    Private RE_IndicatorPos As Vector3
    Private RE_IndicatorRotation As Vector3
    Private RE_currentCheckpoint As Vector3
    Private RE_currentRamp As TRace.TRamp
    Private RE_lastRampRotation As Vector3
    Private RE_LastCamPos As Vector3
    Private raceDrivers As List(Of DR_Vehicle)
    Private raceRank As List(Of DR_Vehicle)
    Private timeScarePeds As DateTime


    Private Shared soundIDList As New List(Of Integer)
    Private timeWaitShowEditMsg As DateTime
    Private RE_LastWaypoint As Vector3
    Private timeCancelDown As DateTime
    Private timeResetCarDown As DateTime
    Private Shared timeWaitTriggerParachute As DateTime = Now
    Private Shared bTriggerParachute As Boolean = False
    Private lastHeading As Double

    ''' <summary>
    ''' Reads the settings and car types, builds the menus, registers the handlers, loads the races and
    ''' asks the mods menu for an entry. Settings missing from the file are written with their defaults.
    ''' </summary>
    Public Sub New()
        ' The lists are created before anything reads into them: loadCarTypes fills carTypes and
        ' loadRaces fills races further down.
        TRandom = New Random
        myNative = New SomeNativeCalls
        OH = New ObjectsHandler
        races = New List(Of TRace)
        carTypes = New List(Of DR_Vehicle)
        raceDrivers = New List(Of DR_Vehicle)
        raceRank = New List(Of DR_Vehicle)

        ' Each settingsGetString call carries its default. Enum.Parse with ignoreCase True accepts
        ' "f9" as well as "F9", but a name that is not a Keys member throws and ends the
        ' constructor here.
        Dim settings As New SomeNativeCalls.customIniFile(".\scripts\Death Race files\settings.ini")
        hkShowMenu = [Enum].Parse(GetType(Keys), settings.settingsGetString("showMenu", "hotkeys", "F9", True), True)
        hkSwitchGunMode = [Enum].Parse(GetType(Keys), settings.settingsGetString("switchGunMode", "hotkeys", "Q", True), True)
        hkCancelRace = [Enum].Parse(GetType(Keys), settings.settingsGetString("cancelRace", "hotkeys", "G", True), True)
        hkResetCar = [Enum].Parse(GetType(Keys), settings.settingsGetString("resetCar", "hotkeys", "H", True), True)
        hkReleaseBackPart = [Enum].Parse(GetType(Keys), settings.settingsGetString("releaseBackPart", "hotkeys", "B", True), True)
        hkEjectSeatPassenger = [Enum].Parse(GetType(Keys), settings.settingsGetString("ejectSeatPassenger", "hotkeys", "N", True), True)
        hkEjectSeatDriver = [Enum].Parse(GetType(Keys), settings.settingsGetString("ejectSeatDriver", "hotkeys", "M", True), True)
        hkResetCarParts = [Enum].Parse(GetType(Keys), settings.settingsGetString("resetCarParts", "hotkeys", "J", True), True)

        driverModel = New Model(settings.settingsGetString("driverModel", "general", "m_y_prison", True))
        ' Keeps the model the player has when the script starts, next to the configured
        ' driverModel.
        playerModel = Player.Model
        animSetShoot = New AnimationSet(settings.settingsGetString("shootAnimSet", "general", "veh@drivebyds_pass", True))
        sTxdCrosshair = settings.settingsGetString("crosshairTxd", "general", "dr_hud", True)
        sTextureCrosshair = settings.settingsGetString("crosshairTexture", "general", "crosshair", True)
        ' LOAD_TXD returns the dictionary handle that GET_TEXTURE needs, so the dictionary is
        ' loaded first within the same expression.
        aimTexture = Native.Function.Call(Of Integer)("GET_TEXTURE", Native.Function.Call(Of Integer)("LOAD_TXD", sTxdCrosshair), sTextureCrosshair)
        screenCoef = Game.Resolution.Width / Game.Resolution.Height

        ' Must run before mCarsList is filled below, because that loop adds one item for each
        ' entry already in carTypes.
        loadCarTypes(New SomeNativeCalls.customIniFile(".\scripts\Death Race files\cars.ini"))

        mMenu = New Menuz("Death Race")
        mMenu.addItem("car", "Death Race car", "Choose a car with guns and parts.")
        mMenu.addItem("model", "Switch player model", "Switch between the driver model and your own.")
        mMenu.addItem("enemy", "Create enemy", "A Death Race car that hunts you.")
        mMenu.addItem("races", "Races", "Start, edit, remove or create races.")

        mRaceOptions = New Menuz("Race")
        mRaceOptions.addItem("start", "Start")
        mRaceOptions.addItem("edit", "Edit")
        mRaceOptions.addItem("remove", "Remove", "Press twice to remove the race.")
        mRaceOptions.addItem("back", "Back")

        mEditRace = New Menuz("Race editor")
        mEditRace.addItem("name", "Name", "Type the race name.")
        mEditRace.addItem("laps", "Laps", "Type the number of laps.")
        mEditRace.addItem("drivers", "Drivers", "Type the number of drivers, you included.")
        mEditRace.addItem("traffic", "Traffic", "Type the traffic density, 1 is normal.")
        ' These four items take typed text instead of acting on Enter.
        For Each sName As String In New String() {"name", "laps", "drivers", "traffic"}
            mEditRace.findItem(sName).bTextImput = True
        Next
        mEditRace.addItem("cops", "Cops", "Enter turns the wanted level on or off.")
        mEditRace.addItem("guns", "Guns", "Enter turns the computer drivers' guns on or off.")
        mEditRace.addItem("directroute", "Direct route", "Enter turns straight driving to the checkpoints on or off.")
        mEditRace.addItem("checkpoint", "Add checkpoint (C)", "Adds a checkpoint at the marker.", "Drag a checkpoint with the left button, X duplicates it.")
        mEditRace.addItem("ramp", "Add ramp (R)", "Adds a ramp at the marker.", "Left/Right and Page Up/Down rotate the selected ramp.")
        mEditRace.addItem("del", "Delete (Del)", "Deletes the selected checkpoint or ramp.")
        mEditRace.addItem("test", "Test", "A computer driver drives the race with you as passenger.")
        mEditRace.addItem("save", "Save (Ctrl+S)", "Saves the race.")
        mEditRace.addItem("done", "Done", "Back to the race list.")

        mCarsList = New Menuz("Cars")
        For Each c As DR_Vehicle In carTypes
            ' Each car item has an empty ID, uses the configured name as its label and carries its
            ' DR_Vehicle as the item's data.
            mCarsList.addItem("", c.Config.name, "", "", "", c)
        Next

        ' Starts empty; loadRaces fills it with one item per race followed by Create and Back.
        mRaces = New Menuz("Races")

        ' Interval is in milliseconds, so general_tick is scheduled every 10 ms.
        Me.Interval = 10
        AddHandler Tick, AddressOf general_tick
        AddHandler MyBase.KeyDown, AddressOf keyDown
        AddHandler MyBase.KeyUp, AddressOf keyUp
        AddHandler ConsoleCommand, AddressOf console_CMD
        AddHandler PerFrameDrawing, AddressOf GraphicsEventHandler
        ' The "added" binding must exist before waitForModMenuResponse runs, because that loop
        ' only ends early once modMenuAdded has set bAddedToModsList.
        BindScriptCommand("added", AddressOf modMenuAdded)
        BindScriptCommand("open", AddressOf mainMenuShow)
        BindScriptCommand("close", AddressOf mainMenuClose)

        ' Runs after mRaces exists, since loadRaces clears and refills that menu.
        loadRaces()
        waitForModMenuResponse()
        bModOK = True
    End Sub

    ''' <summary>
    ''' Car types are the sections car_1, car_2 and so on up to the first one without a model; guns
    ''' are minigun_1_..., rocket_1_... keys in the same way. Missing keys keep the class defaults.
    ''' </summary>
    Private Sub loadCarTypes(ByVal f As SomeNativeCalls.customIniFile)
        Dim i As Integer = 1
        ' The loop stops at the first section with no model. With car_1, car_2 and car_4 in the
        ' file, only two types are loaded.
        While f.ReadINI("model", "car_" & i) <> ""
            Dim s As String = "car_" & i
            Dim c As New DR_Vehicle
            c.moModel = New Model(f.ReadINI("model", s))
            c.customConfig = Helper.StringToBoolean(f.ReadINI("customConfig", s), False)
            ' The name falls back to the section name, so an unnamed car_3 is listed as "car_3".
            c.Config = New DR_Vehicle.TCarConfig(f.ReadINI("name", s, s), f.ReadINI("model", s))
            With c.Config
                .bRemoveFromStreets = Helper.StringToBoolean(f.ReadINI("removeFromStreets", s), .bRemoveFromStreets)
                .bUseSteeringHelpForAIDrivers = Helper.StringToBoolean(f.ReadINI("steeringHelp", s), .bUseSteeringHelpForAIDrivers)
                .backPartModel = f.ReadINI("backPartModel", s)
                ' Unlike the other flags, this one falls back to False rather than to the value
                ' already in the config.
                .backPartVisibleWhenIdle = Helper.StringToBoolean(f.ReadINI("backPartVisibleWhenIdle", s), False)
                .seatDriverModel = f.ReadINI("seatDriverModel", s)
                .seatPassengerModel = f.ReadINI("seatPassengerModel", s)
                .roofModel = f.ReadINI("roofModel", s)
                ' Offsets and rotations are read without a fallback argument, so a missing key is
                ' handed to StringToVector3 as it is.
                .backPartOffset = SomeNativeCalls.StringToVector3(f.ReadINI("backPartOffset", s))
                .backPartRotation = SomeNativeCalls.StringToVector3(f.ReadINI("backPartRotation", s))
                .seatDriverOffset = SomeNativeCalls.StringToVector3(f.ReadINI("seatDriverOffset", s))
                .seatDriverRotation = SomeNativeCalls.StringToVector3(f.ReadINI("seatDriverRotation", s))
                .seatPassengerOffset = SomeNativeCalls.StringToVector3(f.ReadINI("seatPassengerOffset", s))
                .seatPassengerRotation = SomeNativeCalls.StringToVector3(f.ReadINI("seatPassengerRotation", s))
                .roofOffset = SomeNativeCalls.StringToVector3(f.ReadINI("roofOffset", s))
                .roofRotation = SomeNativeCalls.StringToVector3(f.ReadINI("roofRotation", s))
            End With
            Dim j As Integer = 1
            ' Guns are numbered per car from 1 and end at the first index without an offsetBase
            ' key (offset for rockets), so a minigun_2 is never read without a minigun_1.
            While f.ReadINI("minigun_" & j & "_offsetBase", s) <> ""
                Dim k As String = "minigun_" & j & "_"
                Dim mg As New DR_Vehicle.TCarConfig.TMinigunCFG
                mg.offsetBase = SomeNativeCalls.StringToVector3(f.ReadINI(k & "offsetBase", s))
                mg.offsetBarrel = SomeNativeCalls.StringToVector3(f.ReadINI(k & "offsetBarrel", s))
                mg.sBaseModel = f.ReadINI(k & "baseModel", s, mg.sBaseModel)
                mg.sBarrelModel = f.ReadINI(k & "barrelModel", s, mg.sBarrelModel)
                mg.damage = SomeNativeCalls.stringToInt32(f.ReadINI(k & "damage", s), mg.damage)
                mg.showBase = Helper.StringToBoolean(f.ReadINI(k & "showBase", s), mg.showBase)
                mg.showBarrel = Helper.StringToBoolean(f.ReadINI(k & "showBarrel", s), mg.showBarrel)
                mg.spinSound = f.ReadINI(k & "spinSound", s, mg.spinSound)
                mg.shootSound = f.ReadINI(k & "shootSound", s, mg.shootSound)
                mg.timeBetweenShoots = SomeNativeCalls.stringToInt32(f.ReadINI(k & "timeBetweenShoots", s), mg.timeBetweenShoots)
                mg.angle_limit = SomeNativeCalls.stringToDouble(f.ReadINI(k & "angleLimit", s), mg.angle_limit)
                c.Config.minigunsCfg.Add(mg)
                j += 1
            End While
            j = 1
            While f.ReadINI("rocket_" & j & "_offset", s) <> ""
                Dim k As String = "rocket_" & j & "_"
                Dim r As New DR_Vehicle.TCarConfig.TRocketsCfg
                r.offset = SomeNativeCalls.StringToVector3(f.ReadINI(k & "offset", s))
                r.sModel = f.ReadINI(k & "model", s, r.sModel)
                r.control.PTFXExplosion = f.ReadINI(k & "explosionFX", s, r.control.PTFXExplosion)
                r.control.soundExplosion = f.ReadINI(k & "explosionSound", s, r.control.soundExplosion)
                r.control.explosionForce = SomeNativeCalls.stringToDouble(f.ReadINI(k & "explosionForce", s), r.control.explosionForce)
                r.control.fakeExplosionRadius = SomeNativeCalls.stringToDouble(f.ReadINI(k & "explosionRadius", s), r.control.fakeExplosionRadius)
                r.control.visibleWhenFlying = Helper.StringToBoolean(f.ReadINI(k & "visibleWhenFlying", s), r.control.visibleWhenFlying)
                r.control.visibleWhenIdle = Helper.StringToBoolean(f.ReadINI(k & "visibleWhenIdle", s), r.control.visibleWhenIdle)
                c.Config.rocketsCfg.Add(r)
                j += 1
            End While
            ' The car is added only after its guns, so the car menu built from carTypes gets
            ' complete configs.
            carTypes.Add(c)
            i += 1
        End While
    End Sub

    Private Sub waitForModMenuResponse()


        ' Identifies this script to the mods menu. It is set before the loop because its text goes
        ' out with every request.
        GUID = New Guid("161a58b6-6bbc-44b3-a27b-58c55a8f032e")

        Dim t1 As DateTime = Now
        ' Sends the "add" request, carrying this GUID, the title and the preview image path, every
        ' 100 ms for about one second, which is roughly ten attempts. The loop ends early once
        ' modMenuAdded has set the flag.
        While Not bAddedToModsList AndAlso Now.Subtract(t1).TotalMilliseconds < 1000
            'if response still not recieved, try again
            SendScriptCommand("54934b85-ffff-ffff-ffff-1051db2f6b29", "add", GUID.ToString, "Death Race", ".\scripts\Death Race files\previewImg.png")
            Wait(100)
        End While

        ' Without a reply the script still runs; only a console line is printed.
        If Not bAddedToModsList Then Game.Console.Print(myNative.getScriptName() & " - Failed to add mods menu item...")

    End Sub

    Private Sub modMenuAdded(ByVal sender As Script, ByVal Parameter As ObjectCollection)
        bAddedToModsList = True
    End Sub
    Private Sub mainMenuShow(ByVal sender As Script, ByVal Parameter As ObjectCollection)
        showMenu()
    End Sub
    Private Sub mainMenuClose(ByVal sender As Script, ByVal Parameter As ObjectCollection)
        ' While a race is open in the editor, the close command is ignored so that the editor
        ' keeps its menus.
        If Exists(RE_editRace) Then Exit Sub

        mEditRace.Hide()
        mRaces.Hide()
        mRaceOptions.Hide()
        mCarsList.Hide()
        mMenu.Hide()

        ' Closing the menus also drops any pending driver list and ranking.
        raceDrivers.Clear()
        raceRank.Clear()
    End Sub
    Public Shared Sub msg(ByVal smsg As String, ByVal time As Integer)
        DisplayMessage.Display(smsg, time)

    End Sub
    Private Sub msgEx(ByVal smsg As String, ByVal time As Integer)
        ' Prints the literal text at once for time milliseconds, through the native call instead
        ' of the shared DisplayMessage used by msg.
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", _
                "STRING", smsg, _
                time, _
                1)

    End Sub

    Private Sub loadRaces()
        races.Clear()

        ' Creating the folder first means GetFiles does not throw on a fresh setup.
        If Not Directory.Exists(".\scripts\Death Race files") Then Directory.CreateDirectory(".\scripts\Death Race files")
        Dim DR_files As New DirectoryInfo(".\scripts\Death Race files\")
        For Each file In DR_files.GetFiles("race_*.ini")
            If file.Name.Substring(0, 5) = "race_" Then

                Dim f = New SomeNativeCalls.customIniFile(file.FullName)
                Dim bNew As Boolean = True
                ' A file whose race name is already loaded is skipped, so when two files share a
                ' name only the first one enumerated is kept.
                For Each r As TRace In races
                    If r.name = f.ReadINI("name", "general") Then
                        bNew = False
                        Exit For
                    End If
                Next
                If bNew Then

                    Dim newRace As New TRace
                    newRace.fileName = file.FullName
                    newRace.name = f.ReadINI("name", "general")
                    ' Missing keys give 4 drivers, 1 lap, density 1, cops on, guns on and direct
                    ' route off. CShort and CDbl throw on non-numeric text, and loadRaces has no
                    ' Try around them.
                    newRace.num_players = CShort(f.settingsGetString("num_players", "general", "4", True))
                    newRace.laps = CShort(f.settingsGetString("laps", "general", "1", True))
                    newRace.trafficDensity = CDbl(f.settingsGetString("trafficDensity", "general", "1", True))

                    ' Only the exact text "1" turns the wanted level on, which matches SaveRace
                    ' writing it as 1 or 0.
                    newRace.wantedLevel = (f.settingsGetString("wantedLevel", "general", "1", True) = "1")
                    newRace.gunsEnabled = Helper.StringToBoolean(f.settingsGetString("gunsEnabled", "general", "1", True), True)
                    newRace.directRoute = Helper.StringToBoolean(f.settingsGetString("directRoute", "general", "0", True), False)

                    ' Laps below 1 become 1 and a negative density becomes 0: laps=0 loads as 1
                    ' lap, and trafficDensity=-2 loads as 0.
                    If newRace.laps < 1 Then newRace.laps = 1
                    If newRace.trafficDensity < 0 Then newRace.trafficDensity = 0

                    Dim i As Short = 1
                    Dim aux_v As Vector3
                    ' Each point list is read as point_1, point_2 and so on until the first
                    ' missing key, so a gap ends the list.
                    While f.ReadINI("point_" & i, "race_points") <> ""
                        aux_v = SomeNativeCalls.StringToVector3(f.ReadINI("point_" & i, "race_points"))
                        newRace.addRacePoint(aux_v)
                        i = i + 1
                    End While

                    i = 1
                    While f.ReadINI("point_" & i, "ramp_points") <> ""
                        aux_v = SomeNativeCalls.StringToVector3(f.ReadINI("point_" & i, "ramp_points"))
                        Dim newRamp As New TRace.TRamp
                        newRamp.pos = aux_v
                        ' A ramp's _w value becomes its Z rotation and its _p value its X
                        ' rotation; both fall back to "0".
                        newRamp.rotation.Z = CSng(f.ReadINI("point_" & i & "_w", "ramp_points", "0"))
                        newRamp.rotation.X = CSng(f.ReadINI("point_" & i & "_p", "ramp_points", "0"))
                        newRace.ramps.Add(newRamp)
                        i = i + 1
                    End While

                    i = 1
                    While f.ReadINI("point_" & i, "mg_points") <> ""
                        aux_v = SomeNativeCalls.StringToVector3(f.ReadINI("point_" & i, "mg_points"))
                        newRace.miniguns.Add(aux_v)
                        i = i + 1
                    End While

                    i = 1
                    While f.ReadINI("point_" & i, "rocket_points") <> ""
                        aux_v = SomeNativeCalls.StringToVector3(f.ReadINI("point_" & i, "rocket_points"))
                        newRace.rockets.Add(aux_v)
                        i = i + 1
                    End While

                    races.Add(newRace)

                End If
            End If
        Next

        ' The menu is rebuilt from scratch with no selection, because the TRace objects behind the
        ' old items were just replaced.
        mRaces.items.Clear()
        mRaces.index = -1
        For Each r As TRace In races
            mRaces.addItem("", r.name, "", "", "", r)
        Next
        ' Create and Back always come after the race items and are looked up by their IDs, while
        ' race items have empty IDs.
        mRaces.addItem("create", "Create Race")
        mRaces.addItem("back", "Back")
        mRaces.findItem("create").description_full.Add("Create a new race.")
        mRaces.findItem("back").description_full.Add("Return to previous menu.")

    End Sub

    Private Sub SaveRace()
        Try


            With RE_editRace
                'checks
                If .bNewRace Then
                    ' The name clash check runs only for new races, so an edited race is not
                    ' rejected for matching its own name.
                    For Each r As TRace In races
                        If r.name = .name Then
                            msg("This race name already exists, choose another one.", 5000)
                            ' Records when the message was shown.
                            timeWaitShowEditMsg = Now
                            Exit Sub
                        End If
                    Next
                End If
                ' A race needs at least two checkpoints before anything is written.
                If .LoadedRacePoints.Count < 2 Then
                    msg("You need to add at least two checkpoints.", 5000)
                    timeWaitShowEditMsg = Now
                    Exit Sub
                End If

                ' Default file for a new race: the first free number from the race count on. With 3
                ' races loaded it is race_4.ini, or race_5.ini when race_4.ini is taken.
                Dim fileNum As Integer = races.Count + 1
                While File.Exists(".\scripts\Death Race files\" & "race_" & fileNum & ".ini") : fileNum += 1 : End While
                Dim sFileName As String = ".\scripts\Death Race files\" & "race_" & fileNum & ".ini"
                With RE_editRace
                    If .name = "" Then
                        If .bNewRace Then
                            ' With 3 races loaded, an unnamed new race becomes "Race 4".
                            .name = "Race " & (races.Count + 1)
                        Else
                            ' In VB, + binds tighter than &, so an edited race at index 2 becomes
                            ' "Race 3" and not "Race 21".
                            .name = "Race " & races.IndexOf(RE_editRace) + 1
                        End If
                    End If
                    ' An existing race keeps writing to its own file; only new races take the free
                    ' race_N.ini chosen above.
                    If Not RE_editRace.bNewRace AndAlso .fileName <> "" Then sFileName = .fileName
                    ' Deleting first stops keys from an earlier save surviving. A race once saved
                    ' with five checkpoints and now holding three would otherwise keep point_4 and
                    ' point_5, and loadRaces would read them back.
                    If File.Exists(sFileName) Then File.Delete(sFileName)
                    Dim f = New SomeNativeCalls.customIniFile(sFileName)
                    f.WriteINI("name", "general", .name)
                    f.WriteINI("laps", "general", .laps)
                    f.WriteINI("gunsEnabled", "general", .gunsEnabled)
                    f.WriteINI("directRoute", "general", .directRoute)

                    f.WriteINI("trafficDensity", "general", .trafficDensity)
                    ' Written as 1 or 0 because loadRaces only treats the text "1" as on.
                    If .wantedLevel Then
                        f.WriteINI("wantedLevel", "general", 1)
                    Else
                        f.WriteINI("wantedLevel", "general", 0)
                    End If

                    For Each cpoint In .LoadedRacePoints
                        ' Keys are the point's 1-based position in the list, which is the
                        ' numbering loadRaces reads back without gaps.
                        f.WriteINI("point_" & .LoadedRacePoints.IndexOf(cpoint) + 1, "race_points", cpoint.pos.ToString)
                    Next
                    For Each r As TRace.TRamp In .ramps
                        f.WriteINI("point_" & .ramps.IndexOf(r) + 1, "ramp_points", r.pos.ToString)
                        f.WriteINI("point_" & .ramps.IndexOf(r) + 1 & "_w", "ramp_points", r.rotation.Z.ToString)
                        f.WriteINI("point_" & .ramps.IndexOf(r) + 1 & "_p", "ramp_points", r.rotation.X.ToString)
                    Next

                    For pointIndex = 0 To .miniguns.Count - 1
                        f.WriteINI("point_" & pointIndex + 1, "mg_points", .miniguns(pointIndex).ToString)
                    Next
                    For pointIndex = 0 To .rockets.Count - 1
                        f.WriteINI("point_" & pointIndex + 1, "rocket_points", .rockets(pointIndex).ToString)
                    Next

                    f.WriteINI("num_players", "general", .num_players)

                    ' Reloading rebuilds races and the mRaces menu, so the saved race shows up in
                    ' the list.
                    loadRaces()
                    ' Later saves of this race skip the duplicate-name check and write the same file.
                    .bNewRace = False
                    .fileName = sFileName
                    msg("Race saved!", 5000)
                    timeWaitShowEditMsg = Now

                    ' Plays a click at the editor camera as a save confirmation.
                    SomeNativeCalls.playSoundFromPos("collisions_collisions_loud_click", RE_camEdit.Position)

                End With
            End With
        Catch ex As Exception
            ' Any failure, such as a file I/O error, is shown for 15 seconds and also printed to
            ' the console; the race stays open in the editor.
            msg("Error when saving: " & ex.Message, 15000)
            Game.Console.Print("Error when saving: " & ex.Message)
            timeWaitShowEditMsg = Now
        End Try
    End Sub

    ''' <summary>
    ''' ByRef lets the ramp handle assigned to ra.ramp reach the caller's TRamp.
    ''' </summary>
    Private Sub createRamp(ByRef ra As TRace.TRamp)
        'Create the ramp
        If Not Exists(ra.ramp) Then
            ' An existing cj_boat_ramp that is not yet in protectedObjects is reused before a new
            ' one is created, so an object claimed here is not handed to another ramp by this
            ' loop.
            For Each o As [Object] In World.GetAllObjects("cj_boat_ramp")
                If Exists(o) AndAlso Not protectedObjects.Contains(o) Then
                    ra.ramp = o
                    Exit For
                End If
            Next
            If Not Exists(ra.ramp) Then ra.ramp = World.CreateObject("cj_boat_ramp", ra.pos)
            ' Claims the object so later calls skip it.
            If Not protectedObjects.Contains(ra.ramp) Then protectedObjects.Add(ra.ramp)

            ' The ramp is frozen with collision off, then its rotation and position are set from
            ' the saved ramp data.
            If Exists(ra.ramp) Then
                ra.ramp.FreezePosition = True
                ra.ramp.Collision = False
                ra.ramp.Rotation = ra.rotation
                ra.ramp.Position = ra.pos
            End If
        End If
    End Sub

End Class
