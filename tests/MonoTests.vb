Imports WallpaperSwitcher.WS

''' <summary>
''' What Windows takes and Mono needed mended: '\'-joined slot paths reaching an image load, and
''' the tray icon's single click.
''' </summary>
Public Class MonoTests

    <Fact>
    Public Sub BrowseWallpaper_LoadsASlotPathJoinedWithABackslash()
        RunFresh(Sub()
                     WritePicture("joined.png", 320, 200)
                     ' The folder and file are joined with a literal backslash, not
                     ' Path.DirectorySeparatorChar. Where the separator is '/', the load must
                     ' still find the file. The two True flags and OVERRIDE_SKIP are the arguments
                     ' LoadIntoSlotOne uses to load without dialogs.
                     Assert.True(ShownSwitcher().BrowseWallpaper(PicturesFolder & "\joined.png", True, True, Switcher.OverrideImmediateSwitch.OVERRIDE_SKIP))
                     ' A successful load leaves the slot's bitmap copy in the user folder.
                     Assert.True(File.Exists(Startup.WSAppData & "Current_WallOne.bmp"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub GetWallpaperLocation_ExportsAMissingCopyAgain()
        RunFresh(Sub()
                     Dim form As Switcher = LoadIntoSlotOne("exported.png")
                     ' The copy is removed behind the program's back. GetWallpaperLocation(False)
                     ' must still return its path and write the file again.
                     File.Delete(Startup.WSAppData & "Current_WallOne.bmp")

                     Assert.Equal(Startup.WSAppData & "Current_WallOne.bmp", form.GetWallpaperLocation(False))
                     Assert.True(File.Exists(Startup.WSAppData & "Current_WallOne.bmp"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub AddFavorite_OfAPositionedSlot_KeepsItsThumbnailAndBitmap()
        RunFresh(Sub()
                     Dim form As Switcher = LoadIntoSlotOne("positioned.png")
                     ' The slot is marked as positioned straight in the registry, as the balloon's
                     ' Apply would leave it.
                     Registry.SetValue(SettingsKey, "WallOne_Positioned", 1, RegistryValueKind.DWord)

                     ' SetFavorite is called as a handler, with WallpaperFavorite as the sender
                     ' that picks what to save.
                     form.SetFavorite(Switcher.WallpaperFavorite, EventArgs.Empty)

                     ' The Favorites key is empty, so the new favourite is Fav1. It carries the
                     ' slot's positioned flag, a thumbnail and its own PositionedFav1.bmp.
                     Assert.Equal(1, Registry.GetValue(SettingsKey & "\Favorites", "Fav1_Positioned", Nothing))
                     Assert.NotNull(Registry.GetValue(SettingsKey & "\Favorites", "Fav1_Thumb", Nothing))
                     Assert.True(File.Exists(Path.Combine(Startup.WSAppData.ToString(), "PositionedFav1.bmp")))
                 End Sub)
    End Sub

    <Fact>
    Public Sub TrayIcon_SingleClick_ShowsTheHiddenWindow()
        RunFresh(Sub()
                     ' The Startup constructor sets up the tray icon and, with the settings fresh,
                     ' leaves the window hidden.
                     Dim context As New Startup()
                     Assert.False(Window.Visible)

                     ' The handler is Shared, so CallHidden is given the type and invokes it with
                     ' no instance. The sender is the tray icon and the event is a single left
                     ' click.
                     CallHidden(GetType(Startup), "WSNotify_ClickHandler", Startup.WSNotification, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
                     ' The window is not shown at once on a single click. Messages are pumped for
                     ' 800 ms before visibility is checked.
                     Pump(800)
                     Assert.True(Window.Visible)
                 End Sub)
    End Sub

End Class
