Imports WallpaperSwitcher.FavoritesQS
Imports WallpaperSwitcher.Pelronor.GUI
Imports WallpaperSwitcher.WS

''' <summary>
''' Favourites: the window's favourite button, the balloon and the rules behind them.
''' </summary>
Public Class FavouriteTests

    ''' <summary>
    ''' Reads every value under FavoritesKey into a name-to-value map. ToDictionary runs eagerly, so
    ''' the map is complete before Using closes the key.
    ''' </summary>
    Private Shared Function FavouriteValues() As Dictionary(Of String, Object)
        Using favourites As RegistryKey = Registry.CurrentUser.OpenSubKey(FavoritesKey)
            Return favourites.GetValueNames().ToDictionary(Function(n) n, Function(n) favourites.GetValue(n))
        End Using
    End Function

    ''' <summary>
    ''' Writes complete favourites (six values each) under the given numbers.
    ''' </summary>
    Private Shared Sub WriteFavourites(ParamArray numbers As Integer())
        ' A blank 115 x 65 bitmap, the size the favourite thumbnails are laid out at. CreateSubKey
        ' opens the key if it already exists, so numbers written by an earlier call are kept.
        Dim thumbnail As Byte() = Wallpaper_Switcher.Cypher_BytesfromImage(New Bitmap(115, 65))
        Using favourites As RegistryKey = Registry.CurrentUser.CreateSubKey(FavoritesKey)
            For Each number As Integer In numbers
                favourites.SetValue("Fav" & number, "\fav" & number & ".png")
                favourites.SetValue("Fav" & number & "_Dir", PicturesFolder)
                favourites.SetValue("Fav" & number & "_Style", 2, RegistryValueKind.DWord)
                favourites.SetValue("Fav" & number & "_Solid", "0 0 0")
                favourites.SetValue("Fav" & number & "_Positioned", 0, RegistryValueKind.DWord)
                favourites.SetValue("Fav" & number & "_Thumb", thumbnail, RegistryValueKind.Binary)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The first click writes exactly six values for Fav1. The file is stored as "\first.png", with
    ''' its folder in Fav1_Dir, and the button's Tag becomes "UnFavorite". A second click on the
    ''' same slot wallpaper removes every value and puts the Tag back to "Favorite".
    ''' </summary>
    <Fact>
    Public Sub FavouriteButton_AddsTheSlotsWallpaper_AndRemovesItOnTheNextClick()
        RunFresh(Sub()
                     Dim form As Switcher = LoadIntoSlotOne("first.png")

                     form.SetFavorite(Switcher.WallpaperFavorite, EventArgs.Empty)
                     Dim values As Dictionary(Of String, Object) = FavouriteValues()
                     Assert.Equal(6, values.Count)
                     Assert.Equal("\first.png", values("Fav1"))
                     Assert.Equal(PicturesFolder, values("Fav1_Dir"))
                     Assert.Equal("UnFavorite", Switcher.WallpaperFavorite.Tag)

                     form.SetFavorite(Switcher.WallpaperFavorite, EventArgs.Empty)
                     Assert.Empty(FavouriteValues())
                     Assert.Equal("Favorite", Switcher.WallpaperFavorite.Tag)
                 End Sub)
    End Sub

    ''' <summary>
    ''' Slot one is favourited while it holds kept.png with style 3, then reloaded with other.png
    ''' and style 1. A right click on the thumbnail opens one balloon with 15 FavThumb controls and
    ''' a capacity of 1 / 15; only thumbnail 0 shows as occupied. Clicking it must close the balloon
    ''' and restore both the file and style 3 to the slot. The desktop then shows the slot's
    ''' Current_WallOne.bmp from WSAppData.
    ''' </summary>
    <Fact>
    Public Sub BalloonThumbnail_LoadsTheFavouriteIntoTheSlot_WithItsStyle_AndSwitches()
        RunFresh(Sub()
                     Dim form As Switcher = LoadIntoSlotOne("kept.png")
                     Registry.SetValue(SettingsKey, "WallOne_Style", 3, RegistryValueKind.DWord)
                     form.SetFavorite(Switcher.WallpaperFavorite, EventArgs.Empty)
                     LoadIntoSlotOne("other.png")
                     Registry.SetValue(SettingsKey, "WallOne_Style", 1, RegistryValueKind.DWord)

                     form.Control_MouseClick(Switcher.ThumbnailImage, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))
                     Dim balloon As BalloonPopup = Application.OpenForms.OfType(Of BalloonPopup).Single()
                     Dim thumbnails As Control() = balloon.Controls.Cast(Of Control).Where(Function(c) c.Name.StartsWith("FavThumb")).ToArray()
                     Assert.Equal(15, thumbnails.Length)
                     Assert.Equal("Showing Set 1 of 3 | Capacity 1 / 15", FavQuickSelect.FavStatistics())
                     Assert.Equal("occupied", thumbnails(0).BackgroundImage.Tag)
                     Assert.Equal("vacant", thumbnails(1).BackgroundImage.Tag)

                     ' OnMouseClick is protected, so it is reached through CallHidden. Pump(500)
                     ' then gives the balloon time to close and the switch time to finish before
                     ' the asserts run.
                     CallHidden(thumbnails(0), "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                     Pump(500)

                     Assert.Empty(Application.OpenForms.OfType(Of BalloonPopup))
                     Assert.Equal("\kept.png", Registry.GetValue(SettingsKey, "WallOne", Nothing))
                     Assert.Equal(3, Registry.GetValue(SettingsKey, "WallOne_Style", Nothing))
                     Assert.Equal("\kept.png", form.Controls("Wall_One_File").Text)
                     Assert.Equal(Startup.WSAppData & "Current_WallOne.bmp", DesktopWallpaper())
                 End Sub)
    End Sub

    ''' <summary>
    ''' The slot is marked positioned, but its source file is deleted before favouriting. The
    ''' favourite must still get all six values, and its Fav1_Positioned is 0, not the slot's 1.
    ''' </summary>
    <Fact>
    Public Sub AddFavorite_OfAPositionedSlotWhoseSourceIsGone_StillWritesAllSixValues()
        RunFresh(Sub()
                     Dim form As Switcher = LoadIntoSlotOne("moved.png")
                     Registry.SetValue(SettingsKey, "WallOne_Positioned", 1, RegistryValueKind.DWord)
                     File.Delete(Path.Combine(PicturesFolder, "moved.png"))

                     form.SetFavorite(Switcher.WallpaperFavorite, EventArgs.Empty)

                     Assert.Equal(6, FavouriteValues().Count)
                     Assert.Equal(0, FavouriteValues()("Fav1_Positioned"))
                 End Sub)
    End Sub

    ''' <summary>
    ''' With 1, 2 and 4 taken, the new favourite lands in 3, the first gap. Range(5, 11) then writes
    ''' 5 through 15, filling all fifteen numbers, which is 15 x 6 = 90 values. A sixteenth
    ''' favourite is refused behind one dialog answered OK, and nothing is added.
    ''' </summary>
    <Fact>
    Public Sub AddFavorite_TakesTheFirstFreeNumber_AndRefusesASixteenth()
        RunFresh(Sub()
                     WriteFavourites(1, 2, 4)
                     Dim form As Switcher = LoadIntoSlotOne("third.png")
                     form.SetFavorite(Switcher.WallpaperFavorite, EventArgs.Empty)
                     Assert.Equal("\third.png", FavouriteValues()("Fav3"))

                     WriteFavourites(Enumerable.Range(5, 11).ToArray())
                     LoadIntoSlotOne("sixteenth.png")
                     Answer("OK", Sub() form.SetFavorite(Switcher.WallpaperFavorite, EventArgs.Empty))
                     Assert.Equal(90, FavouriteValues().Count)
                     Assert.DoesNotContain("\sixteenth.png", FavouriteValues().Values)
                     Assert.Single(AnsweredDialogs)
                 End Sub)
    End Sub

    ''' <summary>
    ''' AddControls comes first because LoadFavorites fills the FavThumbs array it creates. With 11
    ''' favourites, set 3 stays selected, and only thumbnail 0 is occupied; thumbnail 5 is disabled.
    ''' With 10 favourites, the same CurrentSet of 3 falls back to 2.
    ''' </summary>
    <Fact>
    Public Sub LoadFavorites_ShowsSetThree_OnlyWithMoreThanTenFavourites()
        RunFresh(Sub()
                     FavThumbControls.AddControls(New Panel(), Point.Empty)
                     WriteFavourites(Enumerable.Range(1, 11).ToArray())
                     FavQuickSelect.CurrentSet = 3
                     FavThumbControls.LoadFavorites()
                     Assert.Equal(3, FavQuickSelect.CurrentSet)
                     Assert.Equal("occupied", CType(FavThumbControls.FavThumbs(0), PictureBox).BackgroundImage.Tag)
                     Assert.Equal("vacant", CType(FavThumbControls.FavThumbs(1), PictureBox).BackgroundImage.Tag)
                     Assert.False(CType(FavThumbControls.FavThumbs(5), PictureBox).Enabled)

                     Registry.CurrentUser.DeleteSubKeyTree(FavoritesKey)
                     WriteFavourites(Enumerable.Range(1, 10).ToArray())
                     FavThumbControls.LoadFavorites()
                     Assert.Equal(2, FavQuickSelect.CurrentSet)
                 End Sub)
    End Sub

    ''' <summary>
    ''' Four favourites make 24 values, read as a capacity of 4 / 15. A CurrentSet of -1 is reported
    ''' as "All Sets". Adding the stray Fav9 makes 25 values.
    ''' </summary>
    <Fact>
    Public Sub FavStatistics_NamesTheSetAndTheCapacity()
        RunFresh(Sub()
                     WriteFavourites(1, 2, 3, 4)
                     FavQuickSelect.CurrentSet = 2
                     Assert.Equal("Showing Set 2 of 3 | Capacity 4 / 15", FavQuickSelect.FavStatistics())
                     FavQuickSelect.CurrentSet = -1
                     Assert.Equal("Showing All Sets | Capacity 4 / 15", FavQuickSelect.FavStatistics())

                     ' A count of values that is no multiple of six reads as no favourites.
                     Registry.SetValue("HKEY_CURRENT_USER\" & FavoritesKey, "Fav9", "\stray.png")
                     Assert.Equal("Showing All Sets | Capacity 0 / 15", FavQuickSelect.FavStatistics())
                     ' CurrentSet is Shared, so it is set back to 1 here; otherwise -1 would
                     ' remain for whatever runs next.
                     FavQuickSelect.CurrentSet = 1
                 End Sub)
    End Sub

End Class
