Imports WallpaperSwitcher.WS

''' <summary>
''' The start and the rules it rests on: defaults, the favourites' repair, window state and the
''' component check.
''' </summary>
Public Class StartupTests

    <Fact>
    Public Sub Start_WritesDefaults_MakesTheUserFolder_AndHidesTheWindowUntilItWasLeftOpen()
        RunFresh(Sub()
                     Dim context As New Startup()

                     Assert.Equal(2, Registry.GetValue(SettingsKey, "Minimize", Nothing))
                     Assert.Equal("One", Registry.GetValue(SettingsKey, "WallSLC", Nothing))
                     Assert.Equal(1, Registry.GetValue(SettingsKey & "\Config", "Preview", Nothing))
                     Assert.Equal("Ico3", Registry.GetValue(SettingsKey & "\Config", "!Icon", Nothing))
                     Assert.True(Directory.Exists(Path.Combine(AppDataFolder, "Pelronor", "Wallpaper Switcher")))
                     Assert.True(Directory.Exists(Api.Logic.AppData))
                     Assert.NotNull(Startup.WSNotification.Icon)
                     Assert.False(Window.Visible)
                     Assert.Equal("Show", Startup.WSShowMI.Text)
                 End Sub)
    End Sub

    <Fact>
    Public Sub Visibility_StartsAsMinimizeSays_TogglesInModeTwo_AndIgnoresOtherModes()
        RunFresh(Sub()
                     Registry.SetValue(SettingsKey, "Minimize", 2, RegistryValueKind.DWord)
                     Registry.SetValue(SettingsKey, "MinimizeVal", 1, RegistryValueKind.DWord)
                     Startup.Visibility(1)
                     Assert.True(Window.Visible)
                     Assert.Equal("Hide", Startup.WSShowMI.Text)

                     Startup.Visibility(3)
                     Assert.True(Window.Visible)

                     Startup.Visibility(2)
                     Assert.False(Window.Visible)
                     Assert.Equal("Show", Startup.WSShowMI.Text)

                     Registry.SetValue(SettingsKey, "Minimize", 1, RegistryValueKind.DWord)
                     Startup.WSShowMI.Text = "Show"
                     Startup.Visibility(1)
                     Assert.False(Window.Visible)
                 End Sub)
    End Sub

    <Fact>
    Public Sub LoadRegistrySettings_RepairsFavouritesByFour_AndWipesThemUnlessSixEach()
        RunFresh(Sub()
                     ' Two favourites of four values each get _Positioned and _Solid.
                     WriteFavourites(2, "_Dir", "_Style", "_Thumb")
                     Startup.LoadRegistrySettings()
                     Using favourites As RegistryKey = Registry.CurrentUser.OpenSubKey(FavoritesKey)
                         Assert.Equal(12, favourites.ValueCount)
                         Assert.Equal(0, favourites.GetValue("Fav2_Positioned"))
                         Assert.Equal("0 0 0", favourites.GetValue("Fav2_Solid"))
                     End Using

                     ' Five values each are not repaired, and a count that is no multiple of six
                     ' wipes them all.
                     Registry.CurrentUser.DeleteSubKeyTree(FavoritesKey)
                     WriteFavourites(2, "_Dir", "_Style", "_Thumb", "_Solid")
                     Startup.LoadRegistrySettings()
                     Using favourites As RegistryKey = Registry.CurrentUser.OpenSubKey(FavoritesKey)
                         Assert.Equal(0, favourites.ValueCount)
                     End Using
                 End Sub)
    End Sub

    Private Shared Sub WriteFavourites(ByVal count As Integer, ParamArray suffixes As String())
        Using favourites As RegistryKey = Registry.CurrentUser.CreateSubKey(FavoritesKey)
            For index As Integer = 1 To count
                favourites.SetValue("Fav" & index, "\fav" & index & ".png")
                For Each suffix As String In suffixes
                    favourites.SetValue("Fav" & index & suffix, If(suffix = "_Style", CObj(2), "x"))
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub IsCompAvailable_ComparesTheVersionDigitsWithTheMinimum()
        RunFresh(Sub()
                     Dim cypher As String = Path.Combine(OutputFolder, "Cypher.dll")
                     Assert.True(Startup.IsCompAvailable(cypher, 149))
                     Assert.False(Startup.IsCompAvailable(cypher, 150))
                     Assert.True(Startup.IsCompAvailable(Startup.WSComponentList.Launcher))
                     Assert.True(Startup.IsCompAvailable(Startup.WSComponentList.EFH))
                     Assert.False(Startup.IsCompAvailable(Path.Combine(OutputFolder, "Missing.dll"), 1))
                 End Sub)
    End Sub

End Class
