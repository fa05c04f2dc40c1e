Imports WallpaperSwitcher.WS.Api
Imports WallpaperSwitcher.WS.Forms

''' <summary>
''' Favorite Locations: the dialog and the stored "name|path[|disabled]" values behind it.
''' </summary>
Public Class LocationTests

    ''' <summary>
    ''' LocationsKey is relative to HKEY_CURRENT_USER. WriteLocations and the assertions put the
    ''' hive name in front of it for Registry.SetValue and GetValue, while the Locations methods and
    ''' the dialog take it as it stands. RunFresh deletes the whole settings tree above it, so each
    ''' test starts with no location values.
    ''' </summary>
    Private Const LocationsKey As String = "Software\Pelronor\Wallpaper Switcher\Locations"

    Private Shared Sub WriteLocations(ParamArray nameAndValue As String())
        ' The arguments come in name, value pairs, so the index steps by two: ("x", "1", "y", "2")
        ' writes x=1 and y=2.
        For index As Integer = 0 To nameAndValue.Length - 1 Step 2
            Registry.SetValue("HKEY_CURRENT_USER\" & LocationsKey, nameAndValue(index), nameAndValue(index + 1))
        Next
    End Sub

    <Fact>
    Public Sub AddFavoriteLocation_StoresTheChosenFolder_AndListsIt()
        RunFresh(Sub()
                     ' The desktop folder may not exist on the test machine. It is created so that
                     ' the folder dialog has a real folder to return.
                     Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                     Directory.CreateDirectory(folder)
                     Using dialog As New WSFavoriteLocations("Favorite Locations", "Wallpaper", LocationsKey, "wallpaper")
                         Dim added As Boolean = False
                         ' AddFavoriteLocation opens a modal folder dialog and returns only after
                         ' it closes. Answer keeps clicking OK in any modal dialog, so the call
                         ' returns with the dialog's starting folder. The asserts show that this
                         ' is the desktop.
                         Answer("OK", Sub() added = dialog.AddFavoriteLocation())

                         Assert.True(added)

                         ' The key is empty, so the first suffix is 000. The stored value is the
                         ' folder's name, a pipe, and the full path, with no disabled field.
                         Assert.Equal(Path.GetFileName(folder) & "|" & folder, Registry.GetValue("HKEY_CURRENT_USER\" & LocationsKey, "wallpaper_location000", Nothing))
                         ' The dialog's single ListView shows the name as the item text and the
                         ' path in sub item 1. Checked means enabled.
                         Dim item As ListViewItem = dialog.Controls.OfType(Of ListView).Single().Items.Cast(Of ListViewItem).Single()
                         Assert.Equal(Path.GetFileName(folder), item.Text)
                         Assert.Equal(folder, item.SubItems(1).Text)
                         Assert.True(item.Checked)
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub Locations_TakeThreeDigitNamesOnly_ReadDisabledInAnyCase_AndLeaveDisabledOut()
        RunFresh(Sub()
                     ' Only 000 and 002 match the prefix with three digits. "07" has two digits
                     ' and "other_location001" has another prefix, so both are skipped. The
                     ' uppercase DISABLED on c still counts as the disabled mark.
                     WriteLocations("wallpaper_location000", "a|/a", "wallpaper_location07", "b|/b",
                                    "wallpaper_location002", "c|/c|DISABLED", "other_location001", "d|/d")
                     Dim list As New ListView()
                     Assert.True(Locations.LoadFavoriteLocations(list, LocationsKey, "wallpaper"))

                     ' The items are sorted by text, so the asserts depend only on what is loaded,
                     ' not on the order in which the registry returns value names.
                     Dim items As ListViewItem() = list.Items.Cast(Of ListViewItem).OrderBy(Function(i) i.Text).ToArray()
                     Assert.Equal({"a", "c"}, items.Select(Function(i) i.Text))
                     Assert.True(items(0).Checked)
                     Assert.False(items(1).Checked)
                     ' A disabled entry is unchecked and drawn in DisabledColor. Its Tag keeps the
                     ' value name, which SetEnabledState needs later to rewrite that value.
                     Assert.Equal(Locations.DisabledColor, items(1).ForeColor)
                     Assert.Equal("wallpaper_location002", items(1).Tag)

                     ' With no third argument, disabled entries are left out. Passing True
                     ' includes /c.
                     Assert.Equal({"/a"}, Locations.GetFavoriteLocations(LocationsKey, "wallpaper"))
                     Assert.Equal({"/a", "/c"}, Locations.GetFavoriteLocations(LocationsKey, "wallpaper", True))
                 End Sub)
    End Sub

    <Fact>
    Public Sub GetFavoriteLocations_KeepsEveryLocationOfTheSameName()
        RunFresh(Sub()
                     WriteLocations("wallpaper_location000", "walls|/b/walls", "wallpaper_location001", "art|/art", "wallpaper_location002", "walls|/a/walls")
                     ' The expected list follows neither value order (b, art, a) nor path order.
                     ' It is ordered by name, art before walls, and the two "walls" entries keep
                     ' their value order, 000 before 002. Neither duplicate is dropped.
                     Assert.Equal({"/art", "/b/walls", "/a/walls"}, Locations.GetFavoriteLocations(LocationsKey, "wallpaper"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub SetFavoriteLocation_TakesTheNextFreeSuffix()
        RunFresh(Sub()
                     ' Suffix 001 is free but skipped. The asserts require the new value to go
                     ' after the highest suffix in use (002 → 003), and 002 must stay unchanged.
                     WriteLocations("wallpaper_location000", "a|/a", "wallpaper_location002", "c|/c")
                     Assert.True(Locations.SetFavoriteLocation(LocationsKey, "wallpaper", "e|/e"))

                     Assert.Equal("c|/c", Registry.GetValue("HKEY_CURRENT_USER\" & LocationsKey, "wallpaper_location002", Nothing))
                     Assert.Equal("e|/e", Registry.GetValue("HKEY_CURRENT_USER\" & LocationsKey, "wallpaper_location003", Nothing))
                 End Sub)
    End Sub

    <Fact>
    Public Sub SetEnabledState_RewritesNameAndPath_WithOrWithoutTheDisabledMark()
        RunFresh(Sub()
                     ' Only the name and path fields survive a rewrite. "old|mark" is replaced by
                     ' a lowercase "disabled" on disable, and the field is dropped on enable.
                     WriteLocations("wallpaper_location000", "a|/a|old|mark")
                     Assert.True(Locations.SetEnabledState(LocationsKey, "wallpaper_location000", False))
                     Assert.Equal("a|/a|disabled", Registry.GetValue("HKEY_CURRENT_USER\" & LocationsKey, "wallpaper_location000", Nothing))
                     Assert.True(Locations.SetEnabledState(LocationsKey, "wallpaper_location000", True))
                     Assert.Equal("a|/a", Registry.GetValue("HKEY_CURRENT_USER\" & LocationsKey, "wallpaper_location000", Nothing))
                     ' A value name that does not exist returns False.
                     Assert.False(Locations.SetEnabledState(LocationsKey, "wallpaper_location009", True))
                 End Sub)
    End Sub

End Class
