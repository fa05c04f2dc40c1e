Imports WallpaperSwitcher.Pelronor.GUI
Imports WallpaperSwitcher.WS

''' <summary>
''' The Position Wallpaper balloon, reached as the window reaches it.
''' </summary>
Public Class PositionTests

    ''' <summary>
    ''' The primary screen's size is read once. Every crop is expected to come out at exactly this
    ''' size.
    ''' </summary>
    Private Shared ReadOnly ScreenSize As Size = Screen.PrimaryScreen.Bounds.Size

    ''' <summary>
    ''' Loads a picture larger than the screen into slot One, opens the balloon with a middle click
    ''' on the thumbnail, drags its frame by (dx, dy) and applies. Returns the crop file.
    ''' </summary>
    Private Shared Function PositionLargePicture(ByVal dx As Integer, ByVal dy As Integer, Optional ByVal name As String = "large.png") As String
        ' The picture is 400 pixels wider and 300 taller than the screen, so the frame can move on
        ' both axes. PixelAt encodes each pixel's coordinates, so a crop's corner pixels show
        ' where it was taken from.
        Dim form As Switcher = LoadIntoSlotOne(name, ScreenSize.Width + 400, ScreenSize.Height + 300)
        ' A middle click on the thumbnail is the way the window opens the balloon.
        form.Control_MouseClick(Switcher.ThumbnailImage, New MouseEventArgs(MouseButtons.Middle, 1, 0, 0, 0))

        ' Single also checks that exactly one balloon is open.
        Dim balloon As BalloonPopup = Application.OpenForms.OfType(Of BalloonPopup).Single()
        Dim preview As PictureBox = balloon.Controls.OfType(Of PictureBox).Single()
        ' The drag starts at the preview's centre. The protected mouse methods are called through
        ' CallHidden to move the frame by (dx, dy) without real input.
        Dim grip As New Point(preview.Width \ 2, preview.Height \ 2)
        CallHidden(preview, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, grip.X, grip.Y, 0))
        CallHidden(preview, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, grip.X + dx, grip.Y + dy, 0))
        CallHidden(preview, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, grip.X + dx, grip.Y + dy, 0))
        ' Apply is a Label, not a button, so its protected OnClick is invoked directly.
        CallHidden(balloon.Controls.OfType(Of Label).Single(Function(l) l.Text = "Apply"), "OnClick", EventArgs.Empty)
        ' Pumping lets the apply finish and the balloon close. The next line checks that no
        ' balloon is left.
        Pump(500)
        Assert.Empty(Application.OpenForms.OfType(Of BalloonPopup))
        ' The crop is written over slot One's current bitmap copy, so that path is returned.
        Return Startup.WSAppData & "Current_WallOne.bmp"
    End Function

    <Fact>
    Public Sub Apply_SavesTheFramedPartAtScreenSize_MarksTheSlot_AndSwitches()
        RunFresh(Sub()
                     ' Dragging by (-1000, -1000) pushes the frame past the top left, where it
                     ' must stop at (0, 0). The crop's first pixel is then source (0, 0), and its
                     ' last is source (width-1, height-1) of the screen.
                     Dim cropFile As String = PositionLargePicture(-1000, -1000)

                     Using crop As New Bitmap(cropFile)
                         Assert.Equal(ScreenSize, crop.Size)
                         Assert.Equal(PixelAt(0, 0).ToArgb(), crop.GetPixel(0, 0).ToArgb())
                         Assert.Equal(PixelAt(ScreenSize.Width - 1, ScreenSize.Height - 1).ToArgb(), crop.GetPixel(ScreenSize.Width - 1, ScreenSize.Height - 1).ToArgb())
                     End Using
                     Assert.True(Switcher.IsWallpaperPositioned("One"))
                     ' Applying also switches, so the desktop now points at the crop.
                     Assert.Equal(cropFile, DesktopWallpaper())

                     ' A .bmp source, used as it is until positioned, gives way to its crop too.
                     Assert.Equal(PositionLargePicture(0, 0, "large.bmp"), DesktopWallpaper())
                 End Sub)
    End Sub

    <Fact>
    Public Sub Frame_StaysInsideThePicture()
        RunFresh(Sub()
                     ' Dragging by (+1000, +1000) must stop the frame at the bottom right, at
                     ' offset (400, 300). Crop pixel (0, 0) is then source (400, 300), and the
                     ' crop's last pixel is source (screen width+399, screen height+299).
                     Using crop As New Bitmap(PositionLargePicture(1000, 1000))
                         Assert.Equal(PixelAt(400, 300).ToArgb(), crop.GetPixel(0, 0).ToArgb())
                         Assert.Equal(PixelAt(ScreenSize.Width + 399, ScreenSize.Height + 299).ToArgb(), crop.GetPixel(ScreenSize.Width - 1, ScreenSize.Height - 1).ToArgb())
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub ResetPosition_PutsTheWholePictureBack_AndClearsTheFlag()
        RunFresh(Sub()
                     Dim cropFile As String = PositionLargePicture(0, 0)
                     ' WoResetPositionMi is a private instance field, read by reflection from
                     ' Window, the same form LoadIntoSlotOne showed.
                     Dim resetItem As MenuItem = CType(GetType(Switcher).GetField("WoResetPositionMi", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Window), MenuItem)
                     resetItem.PerformClick()

                     ' After the reset the flag is cleared. The same file now holds the whole
                     ' picture at its full size (screen + 400 by screen + 300), and the desktop
                     ' still points at it.
                     Assert.False(Switcher.IsWallpaperPositioned("One"))
                     Using wallpaper As New Bitmap(cropFile)
                         Assert.Equal(New Size(ScreenSize.Width + 400, ScreenSize.Height + 300), wallpaper.Size)
                     End Using
                     Assert.Equal(cropFile, DesktopWallpaper())
                 End Sub)
    End Sub

End Class
