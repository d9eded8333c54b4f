Imports System.IO
Imports Xunit

Public Class StartTests
    ''' <summary>
    ''' Paths are relative to the game folder and are resolved through g.Path before any file check.
    ''' </summary>
    Private Const Config As String = "scripts/App/App.ini"
    ''' <summary>
    ''' The tests use this file to send requests to the running script: each key written here must
    ''' come back empty once it has been handled.
    ''' </summary>
    Private Const Settings As String = "scripts/settings.ini"

    ''' <summary>A suit file with its own model, one component variation and a hotkey.</summary>
    Private Shared Sub WriteSuit(g As Game)
        Dim file As String = "scripts/App/suits/stone.ini"
        ' The model name here is the one AssertWearing later expects once the suit is worn.
        g.SetIni(file, AnimNames.ᥛᙆ, AnimNames.ᥳᙆ, "mp_m_freemode_01")
        g.SetIni(file, AnimNames.ᥡᙆ, AnimNames.ᥟᙆ, "Stone")
        ' F7 is the hotkey pressed in the suit test to take the suit off again.
        g.SetIni(file, AnimNames.akg, AnimNames.ᥭᙆ, "F7")
        ' Appending 1 to each section name targets the first component variation.
        g.SetIni(file, AnimNames.នᙇ & 1, AnimNames.ទᙇ, "on")
        ' With the 5 and 2 below, the suit test expects component 3 to read {5, 2, 0} once the
        ' suit is worn.
        g.SetIni(file, AnimNames.ជᙇ & 1, AnimNames.ចᙇ, "3")
        g.SetIni(file, AnimNames.ឋᙇ & 1, AnimNames.ញᙇ, "5")
        g.SetIni(file, AnimNames.តᙇ & 1, AnimNames.ឍᙇ, "2")
    End Sub

    Private Shared Function SuitPath(g As Game) As String
        ' The lowercased full path is the value written into the settings-file requests.
        Return g.Path("scripts/App/suits/stone.ini").ToLower()
    End Function

    Private Shared Sub AssertWearing(g As Game, model As String)
        ' The model name is compared by hash because the player's model is held as a hash.
        Assert.Equal(New GTA.Model(model).Hash, g.Host.Player.Model)
    End Sub

    <Fact>
    Public Sub StartWritesItsFilesShowsLoadedAndQuitCleansUp()
        Using g As New Game()
            Assert.True(File.Exists(g.Path(Settings)))
            Assert.Equal("1.0", g.Ini(Config, "Version", "Config"))
            Assert.Equal("App", File.ReadAllText(g.Path("scripts/App.txt")))
            Assert.True(File.Exists(g.Path("scripts/App/suits/*.ini")))
            Assert.Contains("text: " & AnimNames.ly, g.Host.Output)
            Assert.Contains("notify: Animation Script loaded", g.Host.Output)
            ' F5 opens the main menu, and the wait lets the open take effect before it is checked.
            g.Run("key F5", "wait 50")
            Assert.True(AnimationScript.MainMenu.IsOpen)
            ' Quitting must close the menu without logging any error.
            g.Host.Quit()
            Assert.False(AnimationScript.MainMenu.IsOpen)
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub ToggleKeyOpensAndClosesTheMainMenuWhichKeepsItsPlace()
        Using g As New Game()
            ' Two down presses move the selection so the test can check that it is kept after the
            ' menu is closed and reopened.
            g.Run("key F5", "key NumPad2", "key NumPad2")
            Assert.Equal(AnimNames.MainItem1Key, AnimationScript.MainMenu.GetCurrentItem().name)
            g.Run("key F5")
            Assert.False(AnimationScript.MainMenu.IsOpen)
            g.Run("key F5", "wait 100")
            Assert.True(AnimationScript.MainMenu.IsOpen)
            Assert.Equal(AnimNames.MainItem1Key, AnimationScript.MainMenu.GetCurrentItem().name)
            Assert.Contains("text: " & AnimNames.MainItem8Text, g.Host.Screen)
        End Using
    End Sub

    <Fact>
    Public Sub FailedUpdateCheckIsShownAndTheMenuStaysUsable()
        Using g As New Game()
            ' With an invalid URI, the update check must only report a notification and leave
            ' navigation working.
            g.SelectMainItem(7)
            Assert.Contains("notify: Animation Script: Invalid URI", g.Host.Output)
            g.Run("key NumPad2", "wait 50")
            Assert.Equal(AnimNames.MainItem7Key, AnimationScript.MainMenu.GetCurrentItem().name)
            Assert.Empty(g.Host.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub OptionToggledIsSavedAndShownAndBackReturnsToTheMainMenu()
        Using g As New Game()
            Assert.Equal("False", g.Ini(Config, "AutoHeal", "Settings"))
            g.SelectMainItem(2)
            ' The third options entry is the AutoHeal toggle, so selecting it should flip the
            ' saved value from False to True.
            g.Run("key NumPad2", "key NumPad2", "key NumPad5", "wait 50")
            Assert.Equal("True", g.Ini(Config, "AutoHeal", "Settings"))
            Assert.Equal("True", AnimationScript.OptionsMenu.GetCurrentItem().value)
            g.Run("key Back", "wait 50")
            Assert.False(AnimationScript.OptionsMenu.IsOpen)
            Assert.True(AnimationScript.MainMenu.IsOpen)
        End Using
    End Sub

    <Fact>
    Public Sub SuitChosenFromTheMenuIsWornAndItsHotkeyTakesItOff()
        Using g As New Game(AddressOf WriteSuit)
            g.SelectMainItem(1)
            Assert.Contains("text: 1. Stone", g.Host.Screen)
            ' Selecting the suit loads its model, and the wait gives the swap time to finish.
            g.Run("key NumPad5", "wait 300")
            AssertWearing(g, "mp_m_freemode_01")
            Assert.Equal({5, 2, 0}, g.Host.Player.Components(3))
            Assert.Contains("text: Power: Eat head", g.Host.Screen)
            ' F5 closes the menu first, so F7 reaches the suit hotkey, which restores player_zero.
            g.Run("key F5", "key F7", "wait 800")
            AssertWearing(g, "player_zero")
            Assert.DoesNotContain("text: Power: Eat head", g.Host.Screen)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsFileRequestsAreConsumedOnce()
        Using g As New Game(AddressOf WriteSuit)
            ' Each request is checked twice: its effect on the player and that its key was
            ' cleared.
            g.SetIni(Settings, "File", "Suit", SuitPath(g))
            g.Run("wait 1500")
            AssertWearing(g, "mp_m_freemode_01")
            Assert.Equal("", g.Ini(Settings, "File", "Suit"))

            g.SetIni(Settings, "File", "Reset", SuitPath(g))
            g.Run("wait 1800")
            AssertWearing(g, "player_zero")
            Assert.Equal("", g.Ini(Settings, "File", "Reset"))

            ' A file of the mod folder that is no suit is consumed and ignored.
            g.SetIni(Settings, "File", "Suit", g.Path(Config).ToLower())
            g.Run("wait 1500")
            Assert.Equal("", g.Ini(Settings, "File", "Suit"))
            AssertWearing(g, "player_zero")

            ' Asking for a reload of App is expected to bring the main menu back open.
            g.SetIni(Settings, "Script", "Reload", "App")
            g.Run("wait 1500")
            Assert.True(AnimationScript.MainMenu.IsOpen)
            Assert.Equal("", g.Ini(Settings, "Script", "Reload"))
        End Using
    End Sub

    <Fact>
    Public Sub LicenceItemWithoutAReplyStaysLocked()
        Using g As New Game()
            g.SelectMainItem(8)
            g.Run("wait 500")
            ' Without a reply, no special item may appear and item 7 must still be there.
            Assert.False(AnimationScript.MainMenu.ContainsSpecialItem())
            Assert.NotNull(AnimationScript.MainMenu.CurrentPage.findItem(AnimNames.MainItem7Key))
            Assert.Contains("text: " & AnimNames.ᥭ, g.Host.Screen)
            ' Going back must also remove the text that the licence item showed.
            g.Run("key Back", "wait 100")
            Assert.DoesNotContain("text: " & AnimNames.ᥭ, g.Host.Screen)
        End Using
    End Sub
End Class
