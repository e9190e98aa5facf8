''' <summary>
''' Drives the DeathRace script through the test host to check its car features: choices from the
''' car list, getting into cars of a listed type, switching the player model, the enemy car,
''' miniguns and the turret camera, rockets, the parts hotkeys, clearing the streets and enemy
''' wrecks. Each test first calls Play's StartGame, which resets the host and the script's shared
''' fields. It then acts through host calls, key presses and menu helpers, and reads back entities,
''' the native call log and the screen text. After putting the player in a car, the tests run at
''' least one frame before the script's reaction is checked.
''' </summary>
Public Class CarTests
    Inherits Play

    <Fact>
    Public Sub CarListMakesACarOfThatTypeOrArmsTheCarYouSitInWhenItIsOfThatType()
        StartGame()
        ' The patriot is made first, so the later Truck choice can be checked to arm this very car
        ' rather than make a new one.
        Dim truck = Host.PutPlayerInNewCar("patriot")
        Host.RunFrame()
        ' Choosing Interceptor while sitting in a patriot is expected to make a new sultan, which
        ' is found next by its model name; Single also fails if a second sultan appeared.
        ChooseCar("Interceptor")
        Dim made = Host.Entities.OfType(Of Vehicle)().Single(Function(v) v.Model.Name = "sultan")
        Assert.Equal(15000, made.Health)
        ' The 3-unit distance keeps attached gun bases of any other car out of the count of two.
        Assert.Equal(2, Objects("dr_mgbase").Count(Function(o) o.isAttachedSomewhere AndAlso o.Position.DistanceTo(made.Position) < 3))
        Assert.True(Objects("dr_backplate").Single().Visible)
        Assert.False(Objects("dr_roof").Single().Visible)
        ' Choosing Truck while in the patriot arms that car, so the count stays at two vehicles:
        ' the patriot and the sultan made before.
        ChooseCar("Truck")
        Assert.Equal(2, Host.Entities.OfType(Of Vehicle)().Count())
        Assert.Equal(15000, truck.Health)
        Assert.Contains(Objects("cj_rpg_rocket"), Function(o) o.isAttachedSomewhere AndAlso o.Position.DistanceTo(truck.Position) < 3)
        Host.Hold("Attack", 100)
        ' Log entries end with the last argument and a closing parenthesis, so this matches a
        ' bullet whose final argument is 80.
        Assert.Contains(Host.Calls, Function(c) c.StartsWith("FIRE_SINGLE_BULLET(") AndAlso c.EndsWith(", 80)"))
    End Sub

    <Fact>
    Public Sub GettingIntoACarOfACarTypeMakesItYourDeathRaceCarUnlessItsTypeHasItsOwnConfig()
        StartGame()
        Dim car = Host.PutPlayerInNewCar("sultan")
        Host.RunFrame()
        Assert.Equal(15000, car.Health)
        Assert.Equal(2, Objects("cj_rpg_rocket").Count(Function(o) o.isAttachedSomewhere))
        ' A patriot entered directly is expected to stay unarmed: its health remains 1000 and no
        ' roof part is attached.
        Dim truck = Host.PutPlayerInNewCar("patriot")
        Host.RunFrame()
        Assert.Equal(1000, truck.Health)
        Assert.Empty(Objects("dr_roof").Where(Function(o) o.isAttachedSomewhere))
    End Sub

    <Fact>
    Public Sub SwitchPlayerModelTogglesBetweenTheDriverAndYou()
        StartGame()
        ' Item 1 twice goes to m_y_prison and back to the player model, and across both switches
        ' the default component variation is set only once.
        MainMenuItem(1)
        Assert.Equal("m_y_prison", Host.Player.Model.Name)
        MainMenuItem(1)
        Assert.Equal("player", Host.Player.Model.Name)
        Assert.Equal(1, Calls("SET_CHAR_DEFAULT_COMPONENT_VARIATION"))
    End Sub

    <Fact>
    Public Sub EnemyCarChasesAimsAndFiresGunsAndRockets()
        StartGame()
        Dim mine = Host.PutPlayerInNewCar("sultan")
        Host.RunFrame()
        MainMenuItem(2)
        Assert.Contains("Enemy created.", Screen)
        Dim enemy = Peds("m_y_prison").Single().CurrentVehicle
        ' The enemy spawns more than 250 away; it is then placed 150 along Y from the player's car
        ' and turned to heading 180, so the chase can be checked within 5.5 seconds.
        Assert.True(enemy.Position.DistanceTo(mine.Position) > 250)
        enemy.Position = mine.Position + New Vector3(0, 150, 0)
        enemy.Heading = 180
        Host.RunFor(5500)
        ' After the chase, the enemy must be close to the player's car, between 15 and 100, but
        ' not on top of it.
        Assert.InRange(enemy.Position.DistanceTo(mine.Position), 15, 100)
        Assert.True(Calls("FIRE_SINGLE_BULLET") > 0)
        Dim performed = Host.Calls.Where(Function(c) c.StartsWith("TASK_PERFORM_SEQUENCE(")).ToArray()
        Assert.NotEmpty(performed)
        ' Each TASK_PERFORM_SEQUENCE call must have a last argument other than 0.
        Assert.DoesNotContain(performed, Function(c) c.EndsWith(", 0)"))
        Assert.Contains(Host.Calls, Function(c) c.StartsWith("PLAY_SOUND_FROM_OBJECT") AndAlso c.Contains("rocket_flight_loop"))
    End Sub

    <Fact>
    Public Sub MinigunsKeepTheirTimeAndTheTurretCameraComesInSubmode4()
        StartGame()
        Host.PutPlayerInNewCar("sultan")
        Host.RunFrame()
        ' Real elapsed time is read, so the upper bound follows however long the 300 ms hold
        ' really took.
        Dim t = Now
        Host.Hold("Attack", 300)
        ' For example, with 330 ms elapsed the bound is 2 * (330 \ 30 + 1) = 24 shots; the lower
        ' bound of 2 needs each gun to fire at least once.
        Dim shots = Calls("FIRE_SINGLE_BULLET")
        ' Two guns, each at most one shot per 30 ms.
        Assert.InRange(shots, 2, 2 * (Now.Subtract(t).TotalMilliseconds \ 30 + 1))
        Assert.Contains("DRAW_SPRITE", String.Join(" ", Host.Calls))
        ' With camera submode 4 and Aim held for 1.2 seconds a scripted camera must be active, and
        ' one frame after Aim is released it must be gone.
        Host.CamSubMode = 4
        Host.GameKeysDown.Add(GameKey.Aim)
        Host.RunFor(1200)
        Assert.NotNull(Host.ActiveCamera)
        Host.GameKeysDown.Remove(GameKey.Aim)
        Host.RunFrame()
        Assert.Null(Host.ActiveCamera)
    End Sub

    <Fact>
    Public Sub RocketFlysExplodesAtACarInItsPathAndIsBackOnTheLauncher()
        StartGame()
        Dim mine = Host.PutPlayerInNewCar("sultan")
        Host.RunFor(600)
        ' The taxi stands on the ground 30 ahead of the car and 0.8 off its centre line, in the
        ' rocket's path.
        Dim target = World.CreateVehicle("taxi", mine.GetOffsetPosition(New Vector3(-0.8, 30, 0)).ToGround())
        Keys("Q")
        Assert.Contains("Rockets mode", Screen)
        Host.Hold("Attack", 50)
        ' A 50 ms Attack press in rockets mode launches one rocket, which shows as a rocket object
        ' that is no longer attached.
        Assert.Contains(Objects("cj_rpg_rocket"), Function(o) Not o.isAttachedSomewhere)
        Host.RunFor(1000)
        ' Within one second there is exactly one explosion, the taxi is damaged and pushed, and
        ' every rocket is back on the launcher.
        Assert.Equal(1, Calls("ADD_EXPLOSION"))
        Assert.True(target.Health < 1000)
        Assert.True(target.Velocity.Length() > 0)
        Assert.All(Objects("cj_rpg_rocket"), Sub(o) Assert.True(o.isAttachedSomewhere))
    End Sub

    <Fact>
    Public Sub PartsHotkeysDropTheBackPartEjectSeatsAndResetOnlyAfter15Seconds()
        StartGame()
        Dim car = Host.PutPlayerInNewCar("sultan")
        Host.RunFrame()
        Keys("J")
        Assert.Contains("Reseting car parts...", Screen)
        ' This taxi, 2.6 behind the car and moving at 10, is the car the dropped back plate is
        ' checked against one frame later.
        Dim other = World.CreateVehicle("taxi", car.GetOffsetPosition(New Vector3(0, -2.6, 0)).ToGround())
        other.Speed = 10
        Keys("B")
        Dim back = Objects("dr_backplate").Single()
        Assert.False(back.isAttachedSomewhere)
        Host.RunFrame()
        Assert.True(other.Position.Z > 0)
        ' J right after B is refused, with the 15-second wait still to run.
        Keys("J")
        Assert.Contains("You need to wait for more 15 second(s) to reset your car parts", Screen)
        ' N makes every roof part visible and loose and frees one seat, while the player stays in
        ' the same car.
        Keys("N")
        Host.RunFor(600)
        Assert.All(Objects("dr_roof"), Sub(o) Assert.True(o.Visible AndAlso Not o.isAttachedSomewhere))
        Assert.Equal(1, Objects("dr_seat").Count(Function(o) Not o.isAttachedSomewhere))
        Assert.Same(car, Host.Player.Character.CurrentVehicle)
        ' M ejects the player within 0.6 seconds, and within 1.6 seconds more a console line
        ' naming instant_parachute must appear.
        Keys("M")
        Host.RunFor(600)
        Assert.Null(Host.Player.Character.CurrentVehicle)
        Host.RunFor(1600)
        Assert.Contains(Host.ConsoleLines, Function(l) l.Contains("instant_parachute"))
    End Sub

    <Fact>
    Public Sub ClearStreetsTakesIdleCarsOfCarTypesAwayFromThePlayer()
        StartGame()
        ' The sultan, 30 away and of a car type, is expected to be moved to the origin and
        ' released; the patriot only 5 away and the taxi, which has no car type, keep their
        ' places.
        Dim far = World.CreateVehicle("sultan", New Vector3(30, 0, 0))
        Dim near = World.CreateVehicle("patriot", New Vector3(5, 0, 0))
        Dim other = World.CreateVehicle("taxi", New Vector3(40, 0, 0))
        Host.RunFor(1100)
        Assert.Equal(Vector3.Zero, far.Position)
        Assert.True(far.NoLongerNeededFlag)
        Assert.Equal(New Vector3(5, 0, 0), near.Position)
        Assert.Equal(New Vector3(40, 0, 0), other.Position)
    End Sub

    <Fact>
    Public Sub WreckedEnemyEjectsItsDriverSeatAndExplodesFourSecondsLater()
        StartGame()
        MainMenuItem(2)
        Dim driver = Peds("m_y_prison").Single()
        Dim car = driver.CurrentVehicle
        ' Health 0 wrecks the enemy car: by 0.7 seconds the driver is out and one visible seat is
        ' loose, but the car has not exploded; by 4.2 seconds (700 + 3500 ms) it has.
        car.Health = 0
        Host.RunFor(700)
        Assert.Null(driver.CurrentVehicle)
        Assert.Equal(1, Objects("dr_seat").Count(Function(o) Not o.isAttachedSomewhere AndAlso o.Visible))
        Assert.DoesNotContain("EXPLODE " & car.Model.Name, Host.Calls)
        Host.RunFor(3500)
        Assert.Contains("EXPLODE " & car.Model.Name, Host.Calls)
    End Sub
End Class
