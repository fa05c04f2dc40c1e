Imports WallpaperSwitcher.WS

''' <summary>
''' Switching and what leads to it: the tray icon's double click, the style buttons, a file drop,
''' the slot's desktop colour, selecting and vacating a slot and the WM_COPYDATA commands.
''' </summary>
Public Class SwitchTests

    ''' <summary>
    ''' Registry key holding the desktop values that applying a slot writes. The tests read
    ''' Wallpaper, TileWallpaper and WallpaperStyle from it and seed Wallpaper before clearing a
    ''' slot.
    ''' </summary>
    Private Const DesktopKey As String = "HKEY_CURRENT_USER\Control Panel\Desktop"

    <Fact>
    Public Sub TrayIcon_DoubleClick_SwitchesToTheOtherSlot_AndAppliesIt()
        RunFresh(Sub()
                     Dim form As Switcher = LoadIntoSlotOne("tray.png")
                     ' Selecting slot Two first makes slot One the other slot, so the double click
                     ' must move to One and apply its bitmap.
                     form.SetWallpaperSlot("Two")
                     ' With the menu item reading Hide, the first Visibility(2) takes the window
                     ' out of view, so the click below lands while it is hidden.
                     Startup.WSShowMI.Text = "Hide"
                     Startup.Visibility(2)

                     ' The handler is called directly with a left-button event whose click count
                     ' is 2, which the handler treats as a double click.
                     CallHidden(GetType(Startup), "WSNotify_ClickHandler", Startup.WSNotification, New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))

                     Assert.Equal("One", Registry.GetValue(SettingsKey, "WallSLC", Nothing))
                     ' The desktop must name slot One's copy in WSAppData, which shows the switch
                     ' was applied and not just recorded.
                     Assert.Equal(Startup.WSAppData & "Current_WallOne.bmp", DesktopWallpaper())
                     ' Shown again, the window shows the slot it switched to while hidden.
                     Startup.Visibility(2)
                     ' The pixel at (60, 30) of slot One's stored thumbnail must match the shown
                     ' thumbnail. This proves the window was refreshed from slot One's bytes and
                     ' did not keep slot Two's image.
                     Dim stored As Bitmap = Wallpaper_Switcher.GetImageFromBytes(Registry.GetValue(SettingsKey, "WallOne_Thumb", Nothing))
                     Assert.Equal(stored.GetPixel(60, 30), CType(Switcher.ThumbnailImage.Image, Bitmap).GetPixel(60, 30))
                 End Sub)
    End Sub

    <Fact>
    Public Sub TileButton_StoresTheSlotsStyle_AndAppliesItWithPreviewOn()
        RunFresh(Sub()
                     LoadIntoSlotOne("styled.png")

                     ' OnClick is invoked with a single left click at (5, 5), as if the tile
                     ' button were pressed.
                     CallHidden(Switcher.WallpaperStyleTile, "OnClick", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))

                     ' The slot keeps its style as the integer 1, while the desktop values below
                     ' are strings.
                     Assert.Equal(1, Registry.GetValue(SettingsKey, "WallOne_Style", Nothing))
                     ' Tiling is written to the desktop as TileWallpaper "1" together with
                     ' WallpaperStyle "0".
                     Assert.Equal("1", Registry.GetValue(DesktopKey, "TileWallpaper", Nothing))
                     Assert.Equal("0", Registry.GetValue(DesktopKey, "WallpaperStyle", Nothing))
                     Assert.Equal(Startup.WSAppData & "Current_WallOne.bmp", DesktopWallpaper())
                 End Sub)
    End Sub

    <Fact>
    Public Sub FileDrop_LoadsAnImageAndSwitches_AndIgnoresOtherFiles()
        RunFresh(Sub()
                     Dim form As Switcher = ShownSwitcher()
                     Dim picture As String = WritePicture("dropped.png", 320, 200)
                     ' The drop carries one path in the FileDrop format, as Explorer would hand it
                     ' over.
                     CallHidden(form, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, {picture}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))

                     ' WallOne stores only the file name with a leading backslash, not the full
                     ' path.
                     Assert.Equal("\dropped.png", Registry.GetValue(SettingsKey, "WallOne", Nothing))
                     Assert.Equal(Startup.WSAppData & "Current_WallOne.bmp", DesktopWallpaper())

                     ' A text file in the same folder is dropped next. The slot must still name
                     ' dropped.png, so a non-image leaves the earlier load untouched.
                     Dim text As String = Path.Combine(PicturesFolder, "notes.txt")
                     File.WriteAllText(text, "not an image")
                     CallHidden(form, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, {text}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
                     Assert.Equal("\dropped.png", Registry.GetValue(SettingsKey, "WallOne", Nothing))
                 End Sub)
    End Sub

    <Fact>
    Public Sub Switch_GivesTheDesktopTheSlotsColour()
        RunFresh(Sub()
                     ShownSwitcher()
                     ' Slot colours are space-separated red, green and blue values, here 10, 20
                     ' and 30.
                     Registry.SetValue(SettingsKey, "WallOne_Solid", "10 20 30")

                     ' SwitchImage is called directly, so no form event is involved.
                     Startup.SwitchImage()

                     Assert.Equal("10 20 30", Registry.GetValue("HKEY_CURRENT_USER\Control Panel\Colors", "Background", Nothing))
                     ' The same colour must also appear as a Background= line in the file at
                     ' DesktopFile, not only in the registry.
                     Assert.Contains("Background=10 20 30", File.ReadAllLines(DesktopFile))
                 End Sub)
    End Sub

    <Fact>
    Public Sub ClearWallpaperSlot_ResetsTheSlot_AndEmptiesTheDesktopWallpaper()
        RunFresh(Sub()
                     Dim form As Switcher = LoadIntoSlotOne("vacated.png")
                     Registry.SetValue(SettingsKey, "WallOne_Solid", "1 2 3")
                     ' The desktop is pointed at slot One's bitmap, so clearing the slot must also
                     ' empty the desktop wallpaper.
                     Registry.SetValue(DesktopKey, "Wallpaper", Startup.WSAppData & "Current_WallOne.bmp")

                     form.ClearWallpaperSlot("One")

                     ' A cleared slot gets empty strings, the colour "0 0 0", style 1 and an empty
                     ' thumbnail byte array.
                     Assert.Equal("", Registry.GetValue(SettingsKey, "WallOne", Nothing))
                     Assert.Equal("", Registry.GetValue(SettingsKey, "WallOne_Dir", Nothing))
                     Assert.Equal("0 0 0", Registry.GetValue(SettingsKey, "WallOne_Solid", Nothing))
                     Assert.Equal(1, Registry.GetValue(SettingsKey, "WallOne_Style", Nothing))
                     Assert.Empty(CType(Registry.GetValue(SettingsKey, "WallOne_Thumb", Nothing), Byte()))
                     Assert.Equal("", Registry.GetValue(DesktopKey, "Wallpaper", Nothing))
                 End Sub)
    End Sub

    <Fact>
    Public Sub ClearWallpaperSlot_LeavesAnotherDesktopWallpaper()
        RunFresh(Sub()
                     Dim form As Switcher = LoadIntoSlotOne("kept.png")
                     ' The desktop shows a different file. Clearing slot One must leave that
                     ' setting alone.
                     Registry.SetValue(DesktopKey, "Wallpaper", "/elsewhere.bmp")

                     form.ClearWallpaperSlot("One")

                     Assert.Equal("", Registry.GetValue(SettingsKey, "WallOne", Nothing))
                     Assert.Equal("/elsewhere.bmp", Registry.GetValue(DesktopKey, "Wallpaper", Nothing))
                 End Sub)
    End Sub

    <Fact>
    Public Sub SetWallpaperSlot_RebuildsAMissingThumbnail()
        RunFresh(Sub()
                     Dim form As Switcher = LoadIntoSlotOne("unseen.png")
                     ' Removing the stored thumbnail forces SetWallpaperSlot to rebuild it from
                     ' the slot's picture.
                     Registry.CurrentUser.OpenSubKey("Software\Pelronor\Wallpaper Switcher", True).DeleteValue("WallOne_Thumb")

                     form.SetWallpaperSlot("One")

                     Assert.NotNull(Registry.GetValue(SettingsKey, "WallOne_Thumb", Nothing))
                     Assert.NotNull(Switcher.ThumbnailImage.Image)
                 End Sub)
    End Sub

    <Fact>
    Public Sub CopyDataMessage_Ws0a01_SwitchesToTheOtherSlot()
        RunFresh(Sub()
                     Dim form As Switcher = LoadIntoSlotOne("message.png")
                     form.SetWallpaperSlot("Two")

                     ' COPYDATASTRUCT: dwData, cbData and lpData, the string as UTF-16 without its NUL.
                     Dim command As Byte() = Text.Encoding.Unicode.GetBytes("ws0a01")
                     Dim data As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(command.Length)
                     ' The block is three pointer-sized fields. On 64-bit that is offsets 0, 8 and
                     ' 16, 24 bytes, with cbData in the low 4 bytes of the middle field; on 32-bit
                     ' it is 0, 4 and 8.
                     Dim copyData As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(3 * IntPtr.Size)
                     Try
                         Runtime.InteropServices.Marshal.Copy(command, 0, data, command.Length)
                         Runtime.InteropServices.Marshal.WriteIntPtr(copyData, 0, IntPtr.Zero)
                         ' The six characters encode to 12 bytes, and that is the length WndProc
                         ' is given.
                         Runtime.InteropServices.Marshal.WriteInt32(copyData, IntPtr.Size, command.Length)
                         Runtime.InteropServices.Marshal.WriteIntPtr(copyData, 2 * IntPtr.Size, data)
                         ' &H4A is WM_COPYDATA, and lParam carries the address of the structure
                         ' built above.
                         Dim arguments As Object() = {Message.Create(form.Handle, &H4A, IntPtr.Zero, copyData)}
                         ' Message is a structure passed by reference, so the Result that WndProc
                         ' sets is read back from arguments(0). A value of 1 reports the command
                         ' as handled.
                         CallHidden(form, "WndProc", arguments)
                         Assert.Equal(New IntPtr(1), CType(arguments(0), Message).Result)
                     Finally
                         ' Both blocks are freed in Finally, even when the assertion inside fails.
                         Runtime.InteropServices.Marshal.FreeHGlobal(copyData)
                         Runtime.InteropServices.Marshal.FreeHGlobal(data)
                     End Try

                     ' The command must leave the same outcome as the tray double click: slot One
                     ' selected and its bitmap on the desktop.
                     Assert.Equal("One", Registry.GetValue(SettingsKey, "WallSLC", Nothing))
                     Assert.Equal(Startup.WSAppData & "Current_WallOne.bmp", DesktopWallpaper())
                 End Sub)
    End Sub

End Class
