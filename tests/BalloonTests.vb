Imports WallpaperSwitcher.Pelronor.GUI

''' <summary>
''' Where the balloon places itself against its caller, the window's thumbnail.
''' </summary>
Public Class BalloonTests

    ''' <summary>
    ''' A 200 x 100 balloon shown over the window, with the thumbnail as its caller.
    ''' </summary>
    Private Shared Function ShownBalloon() As BalloonPopup
        ' BalloonWidth 200 gives the half-width of 100 that the centring test adds to Location.X.
        ' The caller is the window's thumbnail panel, so every placement below is measured against
        ' that panel in screen coordinates.
        Dim balloon As New BalloonPopup With {.BalloonWidth = 200, .BalloonHeight = 100, .BalloonCaller = Switcher.ThumbnailPanel}
        balloon.Show(ShownSwitcher())
        Return balloon
    End Function

    ''' <summary>
    ''' The balloon's middle (Location.X + 100) must lie within 1 px of the caller's horizontal
    ''' middle, which allows for integer halving. For example, a caller at screen X 500 with a
    ''' client width of 300 has its middle at 650, so Location.X may be 549 to 551. The top must sit
    ''' exactly 80 px above the caller's top.
    ''' </summary>
    <Fact>
    Public Sub CenterBalloontoParent_CentresTheBalloonOverTheCaller()
        RunFresh(Sub()
                     Using balloon As BalloonPopup = ShownBalloon()
                         Dim caller As Point = Switcher.ThumbnailPanel.PointToScreen(Point.Empty)
                         balloon.CenterBalloontoParent(Switcher.ThumbnailPanel)
                         Assert.InRange(balloon.Location.X + 100 - (caller.X + Switcher.ThumbnailPanel.ClientSize.Width \ 2), -1, 1)
                         Assert.Equal(caller.Y - 80, balloon.Location.Y)
                     End Using
                 End Sub)
    End Sub

    ''' <summary>
    ''' The balloon is never shown and has no caller. Reading BalloonLocation and writing the same
    ''' value back must leave the Y of 400 unchanged.
    ''' </summary>
    <Fact>
    Public Sub BalloonLocation_SetToTheValueItReads_KeepsTheBalloonAtItsHeight()
        RunFresh(Sub()
                     Using balloon As New BalloonPopup With {.BalloonWidth = 200, .BalloonHeight = 100, .Location = New Point(300, 400)}
                         balloon.BalloonLocation = balloon.BalloonLocation
                         Assert.Equal(400, balloon.Location.Y)
                     End Using
                 End Sub)
    End Sub

    ''' <summary>
    ''' Left is applied first so its Location can be recorded. After switching to Right, the arrow
    ''' tip (Location.X + 17 + ArrowLocationX) must land between the caller's horizontal middle and
    ''' its right edge, and Y must be unchanged.
    ''' </summary>
    <Fact>
    Public Sub AboveCallingControlRight_PutsTheArrowOverTheCallersRightHalf_AtTheHeightOfTheLeftOne()
        RunFresh(Sub()
                     Using balloon As BalloonPopup = ShownBalloon()
                         balloon.BalloonStartPosition = BalloonPopup.BalloonStartPositionStates.AboveCallingControlLeft
                         Dim left As Point = balloon.Location
                         balloon.BalloonStartPosition = BalloonPopup.BalloonStartPositionStates.AboveCallingControlRight
                         Dim caller As Rectangle = Switcher.ThumbnailPanel.RectangleToScreen(Switcher.ThumbnailPanel.ClientRectangle)
                         ' The arrow's tip is 17 px right of ArrowLocationX in the balloon.
                         Assert.InRange(balloon.Location.X + 17 + balloon.ArrowLocationX, caller.Left + caller.Width \ 2, caller.Right)
                         Assert.Equal(left.Y, balloon.Location.Y)
                     End Using
                 End Sub)
    End Sub

End Class
