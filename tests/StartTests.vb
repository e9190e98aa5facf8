Public Class StartTests
    Inherits Play

    <Fact>
    Public Sub StartUpLoadsSettingsCarTypesAndRaces()
        StartGame()
        Assert.Equal(1, Calls("LOAD_TXD"))
        Host.ConsoleCommand("driv")
        Assert.Contains("> Death Race car", Screen)
    End Sub
End Class
