Imports System.Drawing.Drawing2D
Imports System.IO
Imports Microsoft.Win32
Imports WallpaperSwitcher.Pelronor.GUI

Namespace WS.PositionWallpaper

    ''' <summary>
    ''' The Position Wallpaper balloon: the slot's source image scaled into a preview, with a frame
    ''' of the primary screen's size at the same scale that the left mouse drags. Apply saves the
    ''' framed part as the slot's current wallpaper, marks the slot positioned and switches; the
    ''' close button and Escape leave everything as it was.
    ''' </summary>
    Public Class Main

        Public Shared ReadOnly positionGradientDarkColor As Color = Color.FromArgb(210, 210, 210)

        Private Const PreviewMaxWidth As Integer = 320
        Private Const PreviewMaxHeight As Integer = 180

        Protected Friend positionBalloon As New BalloonPopup
        Private ReadOnly headerLabel As New Label
        Private ReadOnly previewBox As New PictureBox
        Private ReadOnly applyButton As New Label
        Private ReadOnly sourceImage As Bitmap
        Private ReadOnly previewScale As Double
        Private ReadOnly wallpaperSlot As String
        ''' <summary>
        ''' The screen-sized frame, in preview coordinates.
        ''' </summary>
        Private frame As Rectangle
        Private dragOffset As Point
        Private dragging As Boolean

        ''' <param name="imageLocation">The image to position; Nothing takes the current slot's
        ''' source.</param>
        Public Sub New(ByVal imageLocation As String)
            wallpaperSlot = Switcher.CurrentWallaperSlot
            If imageLocation Is Nothing Then imageLocation = Switcher.GetWallpaperLocation(True)
            ' GDI+ under Mono opens only '/'-separated paths; on Windows this changes nothing.
            sourceImage = New Bitmap(imageLocation.Replace("\"c, Path.DirectorySeparatorChar))

            previewScale = Math.Min(PreviewMaxWidth / sourceImage.Width, PreviewMaxHeight / sourceImage.Height)
            Dim previewSize As New Size(CInt(sourceImage.Width * previewScale), CInt(sourceImage.Height * previewScale))
            Dim screenSize As Size = Screen.PrimaryScreen.Bounds.Size
            frame.Size = New Size(Math.Min(previewSize.Width, CInt(screenSize.Width * previewScale)), _
                                  Math.Min(previewSize.Height, CInt(screenSize.Height * previewScale)))
            frame.Location = New Point((previewSize.Width - frame.Width) \ 2, (previewSize.Height - frame.Height) \ 2)

            With headerLabel
                .AutoSize = False
                .BackColor = Color.Transparent
                .ForeColor = Color.DimGray
                .Location = New Point(8, 5)
                .Size = New Size(previewSize.Width - 20, 16)
                .Text = "Position Wallpaper"
            End With

            With previewBox
                .Location = New Point(10, 25)
                .Size = previewSize
                .SizeMode = PictureBoxSizeMode.StretchImage
                .Image = sourceImage
                .Cursor = Cursors.SizeAll
                AddHandler .Paint, AddressOf PreviewBox_Paint
                AddHandler .MouseDown, AddressOf PreviewBox_MouseDown
                AddHandler .MouseMove, AddressOf PreviewBox_MouseMove
                AddHandler .MouseUp, Sub() dragging = False
            End With

            With applyButton
                .AutoSize = False
                .BackColor = Color.Gainsboro
                .BorderStyle = BorderStyle.FixedSingle
                .Size = New Size(65, 21)
                .Location = New Point(previewBox.Right - .Width, previewBox.Bottom + 8)
                .Text = "Apply"
                .TextAlign = ContentAlignment.MiddleCenter
                AddHandler .Click, Sub() Apply()
            End With

            With positionBalloon
                .AllowMovementX = False
                .AllowMovementY = False
                .ExitOnDeactivate = True
                .BalloonWidth = previewSize.Width + 20
                .BalloonHeight = applyButton.Bottom + 8
                .BalloonFillBrush = New LinearGradientBrush(New Point(0, 0), New Point(0, .BalloonHeight + 30), Color.WhiteSmoke, positionGradientDarkColor)
                .BalloonFillBorder = Pens.Gainsboro
                .BalloonCaller = Switcher.ThumbnailPanel
                .Controls.AddRange(New Control() {headerLabel, previewBox, applyButton})
                .AddEscapeHandler(New Control() {positionBalloon, previewBox, applyButton})
                AddHandler .FormClosed, Sub() sourceImage.Dispose()
                .Show(Switcher)
            End With
        End Sub

        Private Sub PreviewBox_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
            Using framePen As New Pen(Color.OrangeRed, 2)
                e.Graphics.DrawRectangle(framePen, frame.X + 1, frame.Y + 1, frame.Width - 2, frame.Height - 2)
            End Using
        End Sub

        ''' <summary>
        ''' A press inside the frame grabs it where it is; a press outside centres it there first.
        ''' </summary>
        Private Sub PreviewBox_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
            If e.Button <> MouseButtons.Left Then Return
            If Not frame.Contains(e.Location) Then
                MoveFrame(New Point(e.X - frame.Width \ 2, e.Y - frame.Height \ 2))
            End If
            dragOffset = New Point(e.X - frame.X, e.Y - frame.Y)
            dragging = True
        End Sub

        Private Sub PreviewBox_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
            If dragging AndAlso e.Button = MouseButtons.Left Then
                MoveFrame(New Point(e.X - dragOffset.X, e.Y - dragOffset.Y))
            End If
        End Sub

        ''' <summary>
        ''' Places the frame at location, kept inside the image.
        ''' </summary>
        Protected Friend Sub MoveFrame(ByVal location As Point)
            frame.Location = New Point(Math.Max(0, Math.Min(location.X, previewBox.Width - frame.Width)), _
                                       Math.Max(0, Math.Min(location.Y, previewBox.Height - frame.Height)))
            previewBox.Invalidate()
        End Sub

        ''' <summary>
        ''' Crops the source at the frame to the screen's size, saves it as the slot's
        ''' Current_Wall bitmap, marks the slot positioned and switches.
        ''' </summary>
        Protected Friend Sub Apply()
            Try
                Dim screenSize As Size = Screen.PrimaryScreen.Bounds.Size
                Dim cropSize As New Size(Math.Min(screenSize.Width, sourceImage.Width), Math.Min(screenSize.Height, sourceImage.Height))
                ' The frame's free travel in the preview maps onto the crop's in the source, so a
                ' frame at an edge crops at that edge.
                Dim freeTravel As New Size(previewBox.Width - frame.Width, previewBox.Height - frame.Height)
                Dim cropLocation As New Point(If(freeTravel.Width > 0, CInt(frame.X / freeTravel.Width * (sourceImage.Width - cropSize.Width)), 0), _
                                              If(freeTravel.Height > 0, CInt(frame.Y / freeTravel.Height * (sourceImage.Height - cropSize.Height)), 0))

                Using crop As New Bitmap(cropSize.Width, cropSize.Height)
                    Using grp As Graphics = Graphics.FromImage(crop)
                        grp.DrawImage(sourceImage, New Rectangle(Point.Empty, cropSize), New Rectangle(cropLocation, cropSize), GraphicsUnit.Pixel)
                    End Using
                    crop.Save(Api.Logic.AppData & "Current_Wall" & wallpaperSlot & ".bmp", Imaging.ImageFormat.Bmp)
                End Using

                Registry.SetValue(Startup.RegSTR, "Wall" & wallpaperSlot & "_Positioned", 1, RegistryValueKind.DWord)
                Startup.SwitchImage()
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
            positionBalloon.BalloonClose(Nothing)
        End Sub

    End Class

End Namespace
