Imports WallpaperSwitcher.WS

''' <summary>
''' The start and the rules it rests on: defaults, the favourites' repair, window state, the
''' component check, the theme, benchmark and group modes, the Launcher's menu items, what leaving
''' saves and the InternetWallpaper watcher.
''' </summary>
Public Class StartupTests

    <Fact>
    Public Sub Start_WritesDefaults_MakesTheUserFolder_AndHidesTheWindowUntilItWasLeftOpen()
        RunFresh(Sub()
                     ' RunFresh left only two Config values. Constructing Startup must write the
                     ' other defaults, create the per-user folder under APPDATA and create the
                     ' tray icon.
                     Dim context As New Startup()

                     Assert.Equal(2, Registry.GetValue(SettingsKey, "Minimize", Nothing))
                     Assert.Equal("One", Registry.GetValue(SettingsKey, "WallSLC", Nothing))
                     Assert.Equal(1, Registry.GetValue(SettingsKey & "\Config", "Preview", Nothing))
                     Assert.Equal("Ico3", Registry.GetValue(SettingsKey & "\Config", "!Icon", Nothing))
                     Assert.True(Directory.Exists(Path.Combine(AppDataFolder, "Pelronor", "Wallpaper Switcher")))
                     Assert.True(Directory.Exists(Api.Logic.AppData))
                     Assert.NotNull(Startup.WSNotification.Icon)
                     ' On a fresh start the window stays hidden, and the tray menu item offers
                     ' "Show".
                     Assert.False(Window.Visible)
                     Assert.Equal("Show", Startup.WSShowMI.Text)
                 End Sub)
    End Sub

    <Fact>
    Public Sub Visibility_StartsAsMinimizeSays_TogglesInModeTwo_AndIgnoresOtherModes()
        RunFresh(Sub()
                     ' Minimize 2 with MinimizeVal 1 means the window was left open, so
                     ' Visibility(1) shows it and the menu item turns to "Hide".
                     Registry.SetValue(SettingsKey, "Minimize", 2, RegistryValueKind.DWord)
                     Registry.SetValue(SettingsKey, "MinimizeVal", 1, RegistryValueKind.DWord)
                     Startup.Visibility(1)
                     Assert.True(Window.Visible)
                     Assert.Equal("Hide", Startup.WSShowMI.Text)

                     ' Mode 3 is neither start nor toggle, so the window stays as it was.
                     Startup.Visibility(3)
                     Assert.True(Window.Visible)

                     ' Mode 2 toggles: the shown window hides and the item goes back to "Show".
                     Startup.Visibility(2)
                     Assert.False(Window.Visible)
                     Assert.Equal("Show", Startup.WSShowMI.Text)

                     ' With Minimize 1, Visibility(1) keeps the window hidden, even though the
                     ' item text was reset to "Show".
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
                     ' Two favourites with four values each (path, _Dir, _Style, _Thumb) make 8.
                     ' The repair adds _Positioned = 0 and _Solid = "0 0 0" to each, giving 12 = 2
                     ' × 6.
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
                     ' Five values each make 10. That is neither the four-each case that is
                     ' repaired nor a multiple of six, so every favourite value is deleted and the
                     ' key is left empty.
                     Startup.LoadRegistrySettings()
                     Using favourites As RegistryKey = Registry.CurrentUser.OpenSubKey(FavoritesKey)
                         Assert.Equal(0, favourites.ValueCount)
                     End Using
                 End Sub)
    End Sub

    ''' <summary>
    ''' FavN holds a path. _Style is written as the integer 2, so it is stored as a DWord, and every
    ''' other suffix gets the string "x".
    ''' </summary>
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
                     ' The same file passes at minimum 149 and fails at 150, which pins the
                     ' comparison as "at least the minimum" at that boundary.
                     Assert.True(Startup.IsCompAvailable(cypher, 149))
                     Assert.False(Startup.IsCompAvailable(cypher, 150))
                     ' Components from WSComponentList are checked without a minimum.
                     Assert.True(Startup.IsCompAvailable(Startup.WSComponentList.Launcher))
                     Assert.True(Startup.IsCompAvailable(Startup.WSComponentList.EFH))
                     ' A file that does not exist gives False.
                     Assert.False(Startup.IsCompAvailable(Path.Combine(OutputFolder, "Missing.dll"), 1))
                 End Sub)
    End Sub

    <Fact>
    Public Sub Cypher_IsFound_WhenCoreSTRHasNoTrailingSeparator()
        RunFresh(Sub()
                     ' CoreSTR is written without its trailing separator. Finding Cypher.dll must
                     ' still join the folder and the file name correctly.
                     Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "CoreSTR", OutputFolder.TrimEnd(Path.DirectorySeparatorChar))
                     Using picture As New Bitmap(2, 2)
                         ' Any small bitmap will do. Only a non-null result is checked.
                         Assert.NotNull(Wallpaper_Switcher.Cypher_BytesfromImage(picture))
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub LoadGuiSettings_GivesClassicTitlesAndChange_OnlyWithRetro()
        RunFresh(Sub()
                     Dim form As Switcher = ShownSwitcher()
                     ' Retro is changed after the window loaded, and LoadGuiSettings is called
                     ' again through reflection to pick it up. Its True result is asserted.
                     Registry.SetValue(SettingsKey & "\Config", "Retro", 1, RegistryValueKind.DWord)
                     Assert.True(CallHidden(form, "LoadGuiSettings"))
                     Assert.Equal("Wallpaper Switcher", form.Text)
                     Assert.Equal("Change", form.SwitchButton.Text)

                     Registry.SetValue(SettingsKey & "\Config", "Retro", 0, RegistryValueKind.DWord)
                     Assert.True(CallHidden(form, "LoadGuiSettings"))
                     ' Without Retro, the title is "WS " plus the first three characters of the
                     ' product version.
                     Assert.Equal("WS " & Application.ProductVersion.Substring(0, 3), form.Text)
                     Assert.Equal("Switch", form.SwitchButton.Text)
                 End Sub)
    End Sub

    <Fact>
    Public Sub BenchmarkMode_AppendsATimedLinePerSwitch_ToTheResultsOnTheDesktop()
        RunFresh(Sub()
                     Dim desktop As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                     Dim results As String = Path.Combine(desktop, "Wallpaper Switcher Benchmark Results.txt")
                     ' The folder is made and an old results file deleted, so the line count below
                     ' sees only this run.
                     Directory.CreateDirectory(desktop)
                     File.Delete(results)
                     ShownSwitcher()
                     ' ArgsBenchTest is a Shared flag. It is reset in Finally so that later tests
                     ' do not append to the results.
                     Startup.ArgsBenchTest = True
                     Try
                         Startup.SwitchImage()
                         Startup.SwitchImage()
                     Finally
                         Startup.ArgsBenchTest = False
                     End Try

                     ' The results file is read as Unicode (UTF-16). The header is its first line.
                     Dim lines As String() = File.ReadAllLines(results, Text.Encoding.Unicode)
                     Assert.Equal("Wallpaper Switcher Benchmark Results", lines(0))
                     ' Two switches must give exactly two timed lines.
                     Assert.Equal(2, lines.Count(Function(l) l.Contains(" - Time Elapsed: ") AndAlso l.EndsWith(" millisecond(s)")))
                 End Sub)
    End Sub

    <Fact>
    Public Sub ConfigTimer_HidesTheTrayIcon_WhileLauncherRuns_InGroupMode()
        RunFresh(Sub()
                     Dim context As New Startup()
                     ' Launcher.exe is started through mono, because the group check looks for a
                     ' running Launcher process.
                     Using launcher As Process = Process.Start("mono", """" & Path.Combine(OutputFolder, "Launcher.exe") & """")
                         Try
                             ' With the default settings and Launcher running, a tick hides the
                             ' tray icon.
                             Startup.Config_Timer_Tick(Nothing, EventArgs.Empty)
                             Assert.False(Startup.WSNotification.Visible)

                             ' With Group 0 the icon shows even while Launcher runs. Group is then
                             ' set back to 1, so the last check depends only on the process being
                             ' gone.
                             Registry.SetValue(SettingsKey & "\Config", "Group", 0, RegistryValueKind.DWord)
                             Startup.Config_Timer_Tick(Nothing, EventArgs.Empty)
                             Assert.True(Startup.WSNotification.Visible)
                             Registry.SetValue(SettingsKey & "\Config", "Group", 1, RegistryValueKind.DWord)
                         Finally
                             ' The process is killed and waited for, so that it is gone before the
                             ' next tick looks for it.
                             launcher.Kill()
                             launcher.WaitForExit()
                         End Try
                     End Using
                     ' The icon is hidden by hand. With Launcher no longer running, a tick must
                     ' show it again.
                     Startup.WSNotification.Visible = False
                     Startup.Config_Timer_Tick(Nothing, EventArgs.Empty)
                     Assert.True(Startup.WSNotification.Visible)
                 End Sub)
    End Sub

    <Fact>
    Public Sub HelpCentreAndConfiguration_OpenTheLaunchersWindows()
        RunFresh(Sub()
                     Dim context As New Startup()
                     ' These handlers open Launcher's windows inside this process, so they show up
                     ' in Application.OpenForms.
                     context.WS_HelpCentreMI_Click(Nothing, EventArgs.Empty)
                     context.WS_Configuration_Click(Nothing, EventArgs.Empty)

                     Dim opened As Form() = Application.OpenForms.Cast(Of Form).Where(Function(f) f.Text.StartsWith("Wallpaper Switcher - ")).ToArray()
                     Assert.Equal(2, opened.Length)
                     Assert.Contains(opened, Function(f) f.Text.Contains("Help Centre"))
                     Assert.Contains(opened, Function(f) f.Text.Contains("Configuration"))
                     ' The windows are closed so that later tests do not find stray forms in
                     ' OpenForms or in Answer.
                     For Each launched As Form In opened
                         launched.Close()
                     Next
                 End Sub)
    End Sub

    <Fact>
    Public Sub Leaving_SavesPositionSlotAndVisibility()
        RunFresh(Sub()
                     Dim form As Switcher = ShownSwitcher()
                     form.Location = New Point(123, 45)
                     form.SetWallpaperSlot("Two")
                     ' MinimizeVal is set to 0 first. Since the window is shown, leaving must
                     ' write 1, proving it was saved.
                     Registry.SetValue(SettingsKey, "MinimizeVal", 0, RegistryValueKind.DWord)

                     ' The thread exit handler is what saves the position, slot and visibility
                     ' when the program leaves.
                     Startup.WS_Notification_ThreadExit()

                     Assert.Equal(123, Registry.GetValue(SettingsKey, "X", Nothing))
                     Assert.Equal(45, Registry.GetValue(SettingsKey, "Y", Nothing))
                     Assert.Equal("Two", Registry.GetValue(SettingsKey, "WallSLC", Nothing))
                     Assert.Equal(1, Registry.GetValue(SettingsKey, "MinimizeVal", Nothing))
                 End Sub)
    End Sub

    <Fact>
    Public Sub InternetWallpaper_WrittenIntoTheUserFolder_LoadsIntoTheCurrentSlot_BeforeTheWindowEverLoaded()
        RunFresh(Sub()
                     ' Constructing Startup starts the watcher on the per-user folder.
                     Dim context As New Startup()
                     ' As after a hidden start: the window is on the stored slot and its thumbnail
                     ' box was never made.
                     Window.CurrentWallaperSlot = "One"
                     ' ThumbnailImage is Shared. It is kept and set to Nothing to match a window
                     ' whose thumbnail box was never made, and it is restored in Finally for later
                     ' tests.
                     Dim thumbnail As Object = Switcher.ThumbnailImage
                     Switcher.ThumbnailImage = Nothing
                     Try
                         ' One write raises Changed once; a copy raises it several times at once, and
                         ' the loads left running would show their messages in later tests.
                         Dim defaultThumbnail As Byte() = Registry.GetValue(SettingsKey, "WallOne_Thumb", Nothing)
                         ' The bytes are read first and written with one WriteAllBytes call, so
                         ' the watcher sees a single write.
                         File.WriteAllBytes(Path.Combine(Api.Logic.AppData, "InternetWallpaper.png"), File.ReadAllBytes(WritePicture("internet.png", 320, 200)))
                         ' Polling stops once the stored thumbnail differs from the default, or
                         ' after 5 seconds. Pump lets the load that was marshalled to the window
                         ' run in the meantime.
                         Dim clock As Stopwatch = Stopwatch.StartNew()
                         ' The stored thumbnail comes last, after the path and the bitmap copy.
                         While CType(Registry.GetValue(SettingsKey, "WallOne_Thumb", Nothing), Byte()).SequenceEqual(defaultThumbnail) AndAlso clock.ElapsedMilliseconds < 5000
                             Pump(100)
                         End While
                         ' The path is stored in the short form: a backslash and the file name,
                         ' without the folder.
                         Assert.Equal("\InternetWallpaper.png", Registry.GetValue(SettingsKey, "WallOne", Nothing))
                         Assert.True(File.Exists(Startup.WSAppData & "Current_WallOne.bmp"))
                         ' Loaded by the window itself, on its own thread.
                         Assert.Equal(Startup.WSAppData & "Current_WallOne.bmp", Window.WallpaperLocationString)
                     Finally
                         Switcher.ThumbnailImage = thumbnail
                     End Try
                 End Sub)
    End Sub

End Class
