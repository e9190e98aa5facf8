''' <summary>
''' Checks start-up and the main menu: a single texture dictionary load, registration with the mods
''' menu or the console message when there is none, opening and closing the main menu through the
''' mods menu, and moving through the menus by keyboard and pad. Each test starts through Play's
''' StartGame and reads the host's frame text or console lines.
''' </summary>
Public Class StartTests
    Inherits Play

    <Fact>
    Public Sub StartUpReadsSettingsAndCarTypesAndRegistersTheHandlers()
        StartGame()
        Assert.Equal(1, Calls("LOAD_TXD"))
        Assert.DoesNotContain(Host.ConsoleLines, Function(l) l.Contains("Failed to add mods menu item"))
        Keys("F9")
        Assert.Contains("> Death Race car", Screen)
        Keys("Enter")
        Assert.Contains("Interceptor", Screen)
        Assert.Contains("Truck", Screen)
    End Sub

    <Fact>
    Public Sub WithoutTheModsMenuStartUpSaysSoOnTheConsole()
        StartGame(withModsMenu:=False)
        Assert.Contains("DeathRace - Failed to add mods menu item...", Host.ConsoleLines)
        Console("driv")
        Assert.Contains("Death Race car", Screen)
    End Sub

    <Fact>
    Public Sub TheModsMenuOpensAndClosesTheMainMenu()
        StartGame()
        Console("mods")
        ' The entry gives the script's name and its preview picture under the scripts folder.
        Assert.Contains("1 - Death Race (.\scripts\Death Race files\previewImg.png)", Host.ConsoleLines)
        Console("mods open 1")
        Assert.Contains("> Death Race car", Screen)
        Console("mods close")
        Assert.Equal("", Screen)
    End Sub

    <Fact>
    Public Sub MainMenuKeysMoveEnterAndGoBack()
        StartGame()
        Console("?")
        Assert.Contains("driv - Show Death Race IV menu", Host.ConsoleLines)
        Console("driv")
        ' Up from the first item wraps round to the last one, Races.
        Keys("Up")
        Assert.Contains("> Races", Screen)
        Keys("Down")
        Assert.Contains("> Death Race car", Screen)
        Keys("Up", "Enter")
        Assert.StartsWith("Races" & Environment.NewLine & "  Create Race", Screen)
        Keys("Back")
        Assert.Contains("> Races", Screen)
        ' Back from the main menu closes every menu, leaving the frame text empty.
        Keys("Back")
        Assert.Equal("", Screen)
    End Sub

    <Fact>
    Public Sub PadKeysWorkTheMenusOncePerPress()
        StartGame()
        Console("driv")
        Host.Hold("NavUp", 100)
        Assert.Contains("> Races", Screen)
        Host.Hold("NavAccept", 200)
        ' The accept still held when the race list opens doesn't pick its first item.
        Assert.StartsWith("Races", Screen)
        ' A new press picks the race list's first item, Create Race, which opens the editor.
        Host.Hold("NavAccept", 100)
        Assert.StartsWith("Race editor", Screen)
    End Sub
End Class
