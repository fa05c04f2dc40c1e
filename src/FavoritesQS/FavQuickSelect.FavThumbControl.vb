' Fills the favorite-thumbnail slots from the registry Favorites key, either one page of five or
' up to fifteen slots at once. LoadFavorites reads the value names and goes on only if their count
' divides evenly by FavQuickSelect.FavRegistryValueCount. It collects the numeric suffixes of
' names made of "Fav" plus one or two digits, then walks the shared FavThumbs array. Slots past
' the fifth are cleared and shown or hidden by FavQuickSelect.favExpand, then slots from the first
' get stored thumbnails or the vacant image. The page comes from FavQuickSelect.CurrentSet unless
' a set number is passed, and a page past the saved favorites steps CurrentSet back by one.
Imports System.Collections.Generic
Imports Microsoft.Win32

Namespace FavoritesQS

    Partial Public Class FavThumbControls

        ''' <summary>
        ''' Shared slot array, indexed by slot position; each entry reached is cast to PictureBox
        ''' and given ShowLink late-bound, and entries 0 to 4 are never hidden by LoadFavorites.
        ''' </summary>
        Protected Friend Shared FavThumbs As Object()
        Private Shared FavThumbSize As System.Drawing.Size
        Private Shared FavThumbLocation As System.Drawing.Point
        Private Shared FavThumbNo As Integer
        Private Shared FavStartingPoint As Integer
        Private Shared FavThumbsPerRow As Integer

        ''' <summary>
        ''' Builds the controls through the two-argument overload first, then, only when asked,
        ''' fills them for the page in FavQuickSelect.CurrentSet.
        ''' </summary>
        Public Shared Sub AddControls(favThumbContainer As Control, _
                                      startPoint As System.Drawing.Point, _
                                      loadFavoritesBoolean As Boolean)
            AddControls(favThumbContainer, startPoint)
            If loadFavoritesBoolean Then
                LoadFavorites()
            End If
        End Sub

        ''' <summary>
        ''' Reloads whichever page FavQuickSelect.CurrentSet names.
        ''' </summary>
        Protected Friend Shared Sub LoadFavorites()
            LoadFavorites(FavQuickSelect.CurrentSet)
        End Sub

        Protected Friend Shared Sub LoadFavorites(favSet As Integer)
            Try
                ' The division is floating-point, so the quotient's text parses as an Integer only
                ' for an exact multiple: a quotient of 3 prints "3" and passes, while 3.25 fails
                ' and nothing changes. A missing key makes OpenSubKey return Nothing, and the
                ' resulting exception lands in the Catch.
                If Integer.TryParse((Registry.CurrentUser.OpenSubKey("Software\Pelronor\Wallpaper Switcher\Favorites", False).GetValueNames.Count / FavQuickSelect.FavRegistryValueCount).ToString, 0) Then
                    ' Number of saved favorites, derived from the value count.
                    Dim savedImageCount As Integer = CInt(Registry.CurrentUser.OpenSubKey("Software\Pelronor\Wallpaper Switcher\Favorites", False).GetValueNames.Count / FavQuickSelect.FavRegistryValueCount)

                    Dim favList As New List(Of String)
                    If favList IsNot Nothing Then favList.Clear()
                    For Each valueName As String In Registry.CurrentUser.OpenSubKey("Software\Pelronor\Wallpaper Switcher\Favorites", False).GetValueNames
                        ' Keeps names such as Fav7 or Fav12 and skips companion values such as
                        ' Fav7_Thumb; favList holds the digit suffixes in the order the registry
                        ' returns them.
                        If Text.RegularExpressions.Regex.IsMatch(valueName, "^Fav\d[\d]?$") Then
                            favList.Add(Text.RegularExpressions.Regex.Replace(valueName, "^Fav", ""))
                        End If
                    Next

                    ' addedImageCount is the favList index of the last favorite placed; the fill
                    ' loop increments it before each use.
                    Dim addedImageCount As Integer = -1
                    Dim stopCount As Integer = -1
                    Dim nextThumbIndex As Integer = 0
                    Dim lastSlotIndex As Integer = 4

                    ' Set 2 starts at favorite index 5 and set 3 at index 10; -1, 1 and any other
                    ' value start at index 0.
                    Select Case favSet
                        Case -1
                            addedImageCount = -1
                        Case 1
                            addedImageCount = -1
                        Case 2
                            addedImageCount = 4
                        Case 3
                            addedImageCount = 9
                    End Select
                    'clear all
                    If favSet = -1 Then
                        ' With -1, up to fifteen slots are filled, bounded by the array size;
                        ' otherwise five, so set 2 gives stopCount 9 and favorites 5 to 9 go to
                        ' slots 0 to 4.
                        stopCount = FavThumbs.Count - 1
                        lastSlotIndex = 14
                    Else
                        stopCount = addedImageCount + 5
                        lastSlotIndex = 4
                    End If
                    For i = 0 To FavThumbs.Count - 1
                        ' Only slots above index 4 are reset here; slots 0 to 4 keep their image
                        ' until the fill loop replaces it. The Tag is cleared before Dispose.
                        If FavThumbs(i) IsNot Nothing AndAlso i > 4 Then
                            Dim CurrentBox = CType(FavThumbs(i), PictureBox)

                            If CurrentBox.BackgroundImage IsNot Nothing Then
                                CurrentBox.BackgroundImage.Tag = Nothing
                                CurrentBox.BackgroundImage.Dispose()
                                CurrentBox.BackgroundImage = Nothing
                            End If

                            ' When expanded, the extra slots are shown and enabled; when
                            ' collapsed, they are hidden and disabled.
                            If FavQuickSelect.favExpand Then
                                CurrentBox.Enabled = True
                                CurrentBox.Visible = True
                            Else
                                CurrentBox.Enabled = False
                                CurrentBox.Visible = False
                            End If

                            CurrentBox = Nothing
                        End If
                    Next

                    'loop through all and replace the boxes

                    Console.WriteLine("countTmp - " & addedImageCount)
                    ' Fills when favorites exist past the page start or the page is the first.
                    ' With 5 saved and set 2, 5 > 5 fails, so CurrentSet drops from 2 to 1 and
                    ' this call fills nothing.
                    If savedImageCount > addedImageCount + 1 OrElse addedImageCount < 0 Then
                        For i = 0 To lastSlotIndex
                            ' Once stopCount is reached, the remaining iterations leave their
                            ' slots untouched.
                            If addedImageCount <> stopCount Then
                                addedImageCount = addedImageCount + 1
                                ' Indexes past favList get the vacant image: with 7 favorites on
                                ' set 2, indexes 5 and 6 show thumbnails and 7 to 9 show vacant
                                ' slots.
                                If addedImageCount < favList.Count Then
                                    ' Vacant slots only follow filled ones, so nextThumbIndex
                                    ' equals i here.
                                    Dim CurrentBox = CType(FavThumbs(nextThumbIndex), PictureBox)
                                    ' For slots 0 to 4, which the reset loop skips, this is where
                                    ' the previous image is released.
                                    If CurrentBox.BackgroundImage IsNot Nothing Then
                                        CurrentBox.BackgroundImage.Dispose()
                                    End If
                                    ' The thumbnail bytes come from the value "Fav" plus the
                                    ' suffix plus "_Thumb", beside the matched name.
                                    CurrentBox.BackgroundImage = WS.Wallpaper_Switcher.GetImageFromBytes(CType(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Favorites\", "Fav" & favList(addedImageCount) & "_Thumb", Nothing), Byte()))
                                    ' The "occupied" or "vacant" tag records which kind of image
                                    ' the slot now shows.
                                    CurrentBox.BackgroundImage.Tag = "occupied"
                                    CurrentBox.BackgroundImageLayout = ImageLayout.Center

                                    ' The link shows only when ConfigThumbnailLink is True; vacant
                                    ' slots always hide it.
                                    If WS.Startup.ConfigThumbnailLink = True Then
                                        FavThumbs(i).ShowLink = True
                                    Else
                                        FavThumbs(i).ShowLink = False
                                    End If
                                    CurrentBox = Nothing
                                    nextThumbIndex = nextThumbIndex + 1
                                Else
                                    'blank thumbnail, fill boxes
                                    Dim CurrentBox = CType(FavThumbs(i), PictureBox)
                                    If CurrentBox.BackgroundImage IsNot Nothing Then
                                        CurrentBox.BackgroundImage.Dispose()
                                    End If
                                    CurrentBox.BackgroundImage = My.Resources.VacantWallpaperSlot002
                                    CurrentBox.BackgroundImage.Tag = "vacant"
                                    FavThumbs(i).ShowLink = False
                                    CurrentBox = Nothing
                                End If
                            End If
                        Next
                    ElseIf FavQuickSelect.CurrentSet > 1 Then
                        ' Steps back to the previous page when this one would start past the last
                        ' saved favorite.
                        FavQuickSelect.CurrentSet = FavQuickSelect.CurrentSet - 1
                    End If
                End If
            Catch ex As Exception
                ' Any failure, such as a missing key or a slot that is not a PictureBox, is logged
                ' and swallowed; slots handled before it keep their new state.
                Console.WriteLine(ex.ToString)
            End Try
        End Sub

    End Class

End Namespace
