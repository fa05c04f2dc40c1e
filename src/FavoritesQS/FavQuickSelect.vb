' Builds and drives a popup balloon that shows favorite wallpapers as thumbnails. The user can
' page through sets, expand the view to show all sets, load a favorite with a left click or remove
' it with a right click. The constructor lays out the balloon, its header and its arrows, then
' indexes favorites from registry value names into the shared FavList. Shared state favCurrentSet
' (1 to 3, or -1 for all sets) and favExpand decide what FavThumbControls.LoadFavorites shows and
' what the header text says. A thumbnail's slot tag plus the current set picks a FavList entry,
' which SelectFavorite or ClearFavorite then acts on through the registry and Switcher.
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports WallpaperSwitcher.Pelronor.GUI

Namespace FavoritesQS

Public Class FavQuickSelect
    Implements IDisposable

    ''' <summary>
    ''' Popup window that hosts every control of this class; FavoritesExpand changes its height,
    ''' fill brush and tooltips at run time.
    ''' </summary>
    Public FavQuickSelectBalloon As New WallpaperSwitcher.Pelronor.GUI.BalloonPopup

#Region "Controls"

    Protected Friend FavNavigationPrev As New Label
    Protected Friend FavNavigationNext As New Label
    Protected Friend FavStatisticsPanel As New Panel
    Protected Friend FavStatisticsLabel As New Label
    Protected Friend FavExpandModeLabel As New Label

#End Region

#Region "Event Handlers & Methods"

#Region "Constructor"

    ''' <summary>
    ''' Lays out and shows the balloon first, then rebuilds the shared FavList so later thumbnail
    ''' clicks index the favorites currently in the registry.
    ''' </summary>
    Public Sub New()

        EngageControls()
        BuildFavoriteList()

    End Sub

#End Region

#Region "Favorites Images Panel Controls"

    ''' <summary>
    ''' Dark end of the vertical fill gradient that FavoritesExpand applies when it resizes the
    ''' balloon.
    ''' </summary>
    Public Shared ReadOnly FavGradientDarkColor As Color = Color.FromArgb(210, 210, 210)
    Public Shared ReadOnly FavThumbBorderColor As Color = Color.FromArgb(215, 215, 215)

    ''' <summary>
    ''' Each gradient length is 30 pixels more than its balloon height (120/150 regular, 267/297
    ''' expanded).
    ''' </summary>
    Private Const FavBalloonRegularHeight As Integer = 120
    Private Const FavBalloonExpandedHeight As Integer = 267
    Private Const FavBalloonRegularGradientHeight As Integer = 150
    Private Const FavBalloonExpandedGradientHeight As Integer = 297

    ''' <summary>
    ''' Favorite numbers parsed from "FavN" value names, in the order GetValueNames returns them; it
    ''' is shared, so every instance indexes the same list.
    ''' </summary>
    Protected Friend Shared FavList As List(Of Integer)

#Region "Variables/Properties"

    ''' <summary>
    ''' Number of registry values stored per favorite; GetFavoritesCount divides the total
    ''' value-name count by it.
    ''' </summary>
    Protected Friend Const FavRegistryValueCount As Integer = 6
    ''' <summary>
    ''' Number of pages in the contracted view; sets 2 and 3 offset thumbnail tags by 5 and 10, so
    ''' three sets of five make up the capacity of 15.
    ''' </summary>
    Protected Friend Const FavMaxSetCapacity As Integer = 3
    Protected Friend Const FavMaxFavoriteCapacity As Integer = 15
    ''' <summary>
    ''' Current page, 1 to 3, or -1 for the expanded view that shows all sets.
    ''' </summary>
    Private Shared favCurrentSet As Integer = 1
    ''' <summary>
    ''' Cache refreshed as a side effect of reading GetFavoritesCount; -1 marks a failed or
    ''' non-whole count.
    ''' </summary>
    Private Shared favCount As Integer = 0
    ''' <summary>
    ''' Read once when the type initializes; a missing value falls back to 0, which converts to
    ''' False.
    ''' </summary>
    Friend Shared favExpand As Boolean = Registry.GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Config\", "ExpandFavorites", 0)

    ''' <summary>
    ''' Guards both ways. A read repairs an out-of-range backing field to 1 and logs it. A write
    ''' outside -1 or 1..3 stores 1, so setting 4 leaves the set at 1.
    ''' </summary>
    Protected Friend Shared Property CurrentSet() As Integer
        Get
            If Not (favCurrentSet = -1 Or (favCurrentSet > 0 AndAlso favCurrentSet <= FavMaxSetCapacity)) Then
                Console.WriteLine("Had to reign in 'favCurrentSet' - " + favCurrentSet.ToString)
                favCurrentSet = 1
            End If
            Return favCurrentSet
        End Get

        Set(ByVal Value As Integer)
            If Value = -1 OrElse (Value > 0 AndAlso Value <= FavMaxSetCapacity) Then
                favCurrentSet = Value
            Else
                favCurrentSet = 1
            End If
        End Set
    End Property

    ''' <summary>
    ''' Divides the number of value names under Favorites by six. The string parses as an integer
    ''' only when the division is whole: 18 names gives "3" and a count of 3, while 17 gives a
    ''' fraction and -1. A missing key throws and also gives -1.
    ''' </summary>
    Protected Friend Shared ReadOnly Property GetFavoritesCount() As Integer
        Get
            Try
                Dim intString As String = ((Registry.CurrentUser.OpenSubKey("Software\Pelronor\Wallpaper Switcher\Favorites", False)).GetValueNames.Count / FavRegistryValueCount).ToString
                Dim i As Integer = 0
                If Integer.TryParse(intString, i) Then
                    favCount = CInt((Registry.CurrentUser.OpenSubKey("Software\Pelronor\Wallpaper Switcher\Favorites", False)).GetValueNames.Count / FavRegistryValueCount)
                Else
                    favCount = -1

                End If
            Catch ax As Exception
                Console.WriteLine(ax.ToString)
                favCount = -1
            End Try
            Return favCount
        End Get
    End Property

    ''' <summary>
    ''' The getter prefers an "ExpandFav" value under Config when one exists and caches it in
    ''' favExpand. The setter applies the chosen mode to the balloon and reloads the thumbnails.
    ''' </summary>
    Protected Friend Property FavoritesExpand() As Boolean
        Get
            Dim f As Object = Registry.GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Config\", "ExpandFav", Nothing)
            If Not IsNothing(f) Then
                If Not favExpand = CBool(f) Then favExpand = CBool(f)
            End If
            Return favExpand
        End Get
        Set(ByVal Value As Boolean)
            Try
                Dim currentLoc As Point = FavQuickSelectBalloon.Location
                If Not FavQuickSelectBalloon Is Nothing Then
                    With FavQuickSelectBalloon
                        favExpand = Value
                        ' Startup mode 2 means the last mode is remembered, so the new mode is
                        ' written as a DWord and mirrored in ConfigFavoritesExpandVal; CInt gives
                        ' -1 for True and 0 for False.
                        If WallpaperSwitcher.WS.Startup.ConfigFavoritesExpand = 2 Then
                            Registry.SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Config\", "FavoritesExpandVal", favExpand, RegistryValueKind.DWord)
                            WallpaperSwitcher.WS.Startup.ConfigFavoritesExpandVal = CInt(favExpand)
                        End If
                        ' Expanded mode hides and disables both arrows, grows the balloon to 267
                        ' pixels with a matching gradient, and sets the page to -1 so every set is
                        ' shown.
                        If Value Then
                            If Not FavExpandModeLabel Is Nothing Then .BalloonToolTip.SetToolTip(FavExpandModeLabel, "Contract Favorites")
                            If Not FavNavigationPrev Is Nothing Then
                                With FavNavigationPrev
                                    .Visible = False
                                    .Enabled = False
                                End With
                            End If
                            If Not FavNavigationNext Is Nothing Then
                                With FavNavigationNext
                                    .Visible = False
                                    .Enabled = False
                                End With
                            End If
                            If Not FavQuickSelectBalloon Is Nothing Then
                                With FavQuickSelectBalloon
                                    .BalloonHeight = FavBalloonExpandedHeight
                                    .BalloonFillBrush = New LinearGradientBrush(New Point(0, 0), New Point(0, FavBalloonExpandedGradientHeight), Color.WhiteSmoke, FavGradientDarkColor)
                                End With
                            End If
                            CurrentSet = -1
                        Else
                            ' Contracted mode brings the arrows back, returns the balloon to 120
                            ' pixels and goes back to set 1.
                            If Not FavExpandModeLabel Is Nothing Then .BalloonToolTip.SetToolTip(FavExpandModeLabel, "Expand Favorites")
                            If Not FavNavigationPrev Is Nothing Then
                                With FavNavigationPrev
                                    .Enabled = True
                                    .Visible = True
                                End With
                            End If
                            If Not FavNavigationNext Is Nothing Then
                                With FavNavigationNext
                                    .Enabled = True
                                    .Visible = True
                                End With
                            End If
                            With FavQuickSelectBalloon
                                .BalloonHeight = FavBalloonRegularHeight
                                .BalloonFillBrush = New LinearGradientBrush(New Point(0, 0), New Point(0, FavBalloonRegularGradientHeight), Color.WhiteSmoke, FavGradientDarkColor)
                            End With
                            CurrentSet = 1
                        End If
                        ' Repaints, reloads the thumbnails for the page chosen above and refreshes
                        ' the header text before changing the start position.
                        .Refresh()
                        FavThumbControls.LoadFavorites(CurrentSet)
                        FavStatisticsLabel.Text = FavStatistics()
                        .BalloonStartPosition = BalloonPopup.BalloonStartPositionStates.AboveCallingControl
                    End With
                End If
                ' Restores the horizontal position from before the change, so only the vertical
                ' position can move as the height changes.
                FavQuickSelectBalloon.Location = New Point(currentLoc.X, FavQuickSelectBalloon.Location.Y)
            Catch ax As Exception
                Console.WriteLine(ax.ToString)
                ' Errors are logged and also shown to the user in a message box.
                MsgBox(ax.ToString)
            End Try
        End Set
    End Property

#End Region

    ''' <summary>
    ''' ShowFav set to False builds everything without showing the balloon. The order matters:
    ''' labels read .Parent, so they must already be added to the header, and the expand mode is
    ''' applied only after every control it toggles exists.
    ''' </summary>
    Private Sub EngageControls(Optional ByVal ShowFav As Boolean = True)
        Try
            'Balloon Declarations
            With FavQuickSelectBalloon

                'Behavior
                .AllowMovementY = False
                ' The balloon can be dragged only sideways.
                .AllowMovementX = True

                ' Closes when focus is lost; the thumbnail click handler turns this off while it
                ' loads a favorite or shows a message box.
                .ExitOnDeactivate = True
                .ShowMovementCursor = False

                'Appearance
                .BalloonWidth = 701
                .BalloonHeight = FavBalloonRegularHeight
                .ArrowLocationX = 95

                .BalloonFillBrush = New LinearGradientBrush(New Point(0, 0), New Point(0, FavBalloonRegularGradientHeight), Color.WhiteSmoke, WallpaperSwitcher.WS.PositionWallpaper.Main.positionGradientDarkColor)
                .BalloonFillBorder = Pens.Gainsboro
                ' Control the balloon is positioned against when its start position is relative to
                ' the calling control.
                .BalloonCaller = Switcher.ThumbnailPanel

                'Component Layout
                .Controls.AddRange(New Control() {FavStatisticsPanel, FavNavigationPrev, FavNavigationNext})

                'Event Handlers
                AddHandler .MouseDoubleClick, AddressOf Control_MouseDoubleClick
                ' Closing the balloon disposes this instance, which frees the thumbnail images.
                AddHandler .FormClosed, AddressOf Me.Dispose

            End With


#Region "Panels"

            With FavStatisticsPanel
                .BackColor = Color.Transparent
                .Location = New Point(2, 3)
                ' The header spans the balloon width less 2 pixels on each side.
                .Size = New Size(FavQuickSelectBalloon.BalloonWidth - 4, 17)
                .Controls.AddRange(New Control() {FavStatisticsLabel, FavExpandModeLabel, FavQuickSelectBalloon.BalloonCloseButton})
                'Event Handlers
                AddHandler .MouseDoubleClick, AddressOf Control_MouseDoubleClick
            End With

#End Region

            With FavStatisticsLabel
                .AutoSize = False
                .BackColor = Color.Transparent
                .ForeColor = Color.DarkGray
                .Font = New Font("Arial", 8.25!, FontStyle.Regular, GraphicsUnit.Point)
                .TextAlign = ContentAlignment.MiddleLeft
                .Size = New Size(195, 17)
                ' Positions come from the parent's client area, so this label must already be
                ' inside FavStatisticsPanel, as the AddRange above ensures.
                .Location = New Point(.Parent.ClientRectangle.Left + 3, .Parent.ClientRectangle.Top + 1)
                .Text = FavStatistics()
                'Event Handlers
                AddHandler .MouseDoubleClick, AddressOf Control_MouseDoubleClick
            End With

            With FavQuickSelectBalloon.BalloonCloseButton
                ' Right-aligns the close button 3 pixels inside the header.
                .Location = New Point((.Parent.ClientRectangle.Right - 3) - .ClientSize.Width, .Parent.ClientRectangle.Top + 1)
            End With

            With FavExpandModeLabel
                .BackColor = Color.Transparent
                .Image = My.Resources.bFavFullResNorm
                ' Sits 37 pixels from the header's right edge, left of the close button and level
                ' with it.
                .Location = New Point(.Parent.ClientRectangle.Right - 37, FavQuickSelectBalloon.BalloonCloseButton.Location.Y)
                .Size = New Size(16, 16)
                ' The mouse handlers check this tag and swap the pressed or normal image only
                ' while it reads "expand".
                .Tag = "expand"
                FavQuickSelectBalloon.BalloonToolTip.SetToolTip(FavExpandModeLabel, "Expand Favorites")
                'Event Handlers
                AddHandler .MouseDown, AddressOf Control_MouseDown
                AddHandler .MouseUp, AddressOf Control_MouseUp
                AddHandler .MouseLeave, AddressOf Control_MouseLeave
                AddHandler .MouseClick, AddressOf Control_MouseClick
            End With

            With FavNavigationPrev
                .Anchor = CType((AnchorStyles.Top Or AnchorStyles.Bottom) _
                            Or AnchorStyles.Left, System.Windows.Forms.AnchorStyles)
                .BackColor = Color.Transparent
                .BackgroundImage = My.Resources.FavNavigationPrevNorm
                .BackgroundImageLayout = ImageLayout.Center
                .Location = New Point(2, 3)
                ' The arrow height follows the balloon height at setup (120 - 11 = 109); anchoring
                ' to top and bottom then stretches it when the balloon expands.
                .Size = New Size(16, FavQuickSelectBalloon.BalloonHeight - 11)
                ' Substring(3) of this name gives "Prev", which the mouse handlers use to build
                ' resource names such as FavNavigationPrevPres.
                .Name = "NavPrev"
                FavQuickSelectBalloon.BalloonToolTip.SetToolTip(FavNavigationPrev, "Show Previous Set")
                'Event Handlers
                AddHandler .MouseDown, AddressOf Control_MouseDown
                AddHandler .MouseUp, AddressOf Control_MouseUp
                AddHandler .MouseClick, AddressOf Control_MouseClick
                AddHandler .MouseLeave, AddressOf Control_MouseLeave
            End With

            With FavNavigationNext
                .Anchor = CType((AnchorStyles.Top Or AnchorStyles.Bottom) _
                            Or AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
                .BackColor = Color.Transparent
                .BackgroundImage = My.Resources.FavNavigationNextNorm
                .BackgroundImageLayout = ImageLayout.Center
                ' Right - 20 puts the 16-pixel arrow 4 pixels from the balloon's right edge.
                .Location = New Point(FavQuickSelectBalloon.ClientRectangle.Right - 20, 3)
                .Size = New Size(16, FavQuickSelectBalloon.BalloonHeight - 11)
                .Name = "NavNext"
                FavQuickSelectBalloon.BalloonToolTip.SetToolTip(FavNavigationNext, "Show Next Set")
                'Event Handlers
                AddHandler .MouseDown, AddressOf Control_MouseDown
                AddHandler .MouseUp, AddressOf Control_MouseUp
                AddHandler .MouseClick, AddressOf Control_MouseClick
                AddHandler .MouseLeave, AddressOf Control_MouseLeave
            End With

            ' Thumbnails start right of the previous arrow (2 + 16 + 10 = 28) and below the header
            ' (3 + 17 + 5 = 25); both arrows are 16 pixels wide.
            Dim thumbsLocation As New Point(FavNavigationPrev.Location.X + FavNavigationNext.Width + 10, FavStatisticsPanel.Location.Y + FavStatisticsPanel.Height + 5)

            'Thumbnails
            FavThumbControls.AddControls(FavQuickSelectBalloon, thumbsLocation, True)

            With FavQuickSelectBalloon
                ' Lets Escape close the balloon from the header, its labels and the arrows.
                .AddEscapeHandler(New Control() {FavStatisticsPanel, FavStatisticsLabel, FavExpandModeLabel, FavNavigationPrev, FavNavigationNext})
                ' Dragging the header or its statistics label moves the balloon.
                .AddMovementHandler(New Control() {FavStatisticsPanel, FavStatisticsLabel})
            End With

            For Each Thumb As Control In FavQuickSelectBalloon.Controls
                ' Matches "FavThumb" followed by one or two digits, so only thumbnails get the
                ' click handler that loads or removes a favorite.
                If Text.RegularExpressions.Regex.IsMatch(Thumb.Name, "^FavThumb\d[\d]?$") Then
                    AddHandler Thumb.MouseClick, AddressOf FavThumb_MouseClick
                    FavQuickSelectBalloon.AddEscapeHandler(Thumb)
                End If
            Next
            ' Every direct child of the balloon and of the header panel also gets the Escape
            ' handler.
            For Each i As Control In FavQuickSelectBalloon.Controls
                FavQuickSelectBalloon.AddEscapeHandler(i)
            Next
            For Each s As Control In FavStatisticsPanel.Controls
                FavQuickSelectBalloon.AddEscapeHandler(s)
            Next

            ' Mode 2 restores the remembered value, and 0 or 1 force that mode by converting the
            ' integer to Boolean. Any other setting starts expanded.
            If WallpaperSwitcher.WS.Startup.ConfigFavoritesExpand = 2 Then
                Me.FavoritesExpand = WallpaperSwitcher.WS.Startup.ConfigFavoritesExpandVal
            ElseIf WallpaperSwitcher.WS.Startup.ConfigFavoritesExpand = 0 Or WallpaperSwitcher.WS.Startup.ConfigFavoritesExpand = 1 Then
                Me.FavoritesExpand = WallpaperSwitcher.WS.Startup.ConfigFavoritesExpand
            Else
                Me.FavoritesExpand = True
            End If

            If ShowFav = True Then
                ' Shown with Switcher as owner; the start position is changed only after Show.
                FavQuickSelectBalloon.Show(Switcher)
                FavQuickSelectBalloon.BalloonStartPosition = BalloonPopup.BalloonStartPositionStates.AboveCallingControlLeft
            End If

            ' Set up Escape Event
            FavQuickSelectBalloon.AddEscapeHandler(FavQuickSelectBalloon)

        Catch ax As Exception
            Console.WriteLine(ax.ToString)
        End Try
    End Sub


#Region "Favorites List"

    ''' <summary>
    ''' Reuses the shared list: it clears it, then adds the number from each value name that is
    ''' exactly "Fav" plus one or two digits, so "Fav7" adds 7 and "Fav7_Dir" is skipped. Returns
    ''' False, after logging, when the key cannot be read.
    ''' </summary>
    Protected Friend Shared Function BuildFavoriteList() As Boolean
        Try
            If Not FavList Is Nothing Then
                FavList.Clear()
            Else
                FavList = New List(Of Integer)
            End If
            For Each s As String In Registry.CurrentUser.OpenSubKey("Software\Pelronor\Wallpaper Switcher\Favorites", False).GetValueNames
                If Text.RegularExpressions.Regex.IsMatch(s, "^Fav\d[\d]?$") Then FavList.Add(CInt(Text.RegularExpressions.Regex.Replace(s, "^Fav", "")))
            Next
            Return True
        Catch ax As Exception
            Console.WriteLine(ax.ToString())
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Shows the pressed look on a left button press: the expand label swaps its image, and an
    ''' arrow loads "FavNavigation" + "Prev" or "Next" + "Pres" from resources.
    ''' </summary>
    Protected Friend Sub Control_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then
                If sender Is FavExpandModeLabel Then
                    With FavExpandModeLabel
                        ' Disposes the old image before replacing it; a new image is set only
                        ' while the tag reads "expand".
                        If Not .Image Is Nothing Then .Image.Dispose()
                        If .Tag.ToString.ToLower = "expand" Then
                            .Image = My.Resources.bFavFullResPres
                        End If
                    End With
                ElseIf sender Is FavNavigationPrev Or sender Is FavNavigationNext Then
                    With CType(sender, System.Windows.Forms.Label)
                        .BackgroundImage = My.Resources.ResourceManager.GetObject("FavNavigation" + _
                                                                                .Name.Substring(3) + "Pres")
                    End With
                End If
            End If
        Catch ax As Exception
            Console.WriteLine(ax.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the normal images when the left button is released, mirroring Control_MouseDown.
    ''' </summary>
    Protected Friend Sub Control_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then
                If sender Is FavExpandModeLabel Then
                    With FavExpandModeLabel
                        If Not .Image Is Nothing Then .Image.Dispose()
                        If .Tag.ToString.ToLower = "expand" Then
                            .Image = My.Resources.bFavFullResNorm
                        End If
                    End With
                ElseIf sender Is FavNavigationPrev Or sender Is FavNavigationNext Then
                    With CType(sender, Windows.Forms.Label)
                        .BackgroundImage = My.Resources.ResourceManager.GetObject("FavNavigation" + _
                                                                                .Name.Substring(3) + "Norm")
                    End With
                End If
            End If
        Catch ax As Exception
            Console.WriteLine(ax.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' A left click on the expand label toggles the mode; a click on an arrow steps the page and
    ''' reloads the thumbnails.
    ''' </summary>
    Protected Friend Sub Control_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then
                If sender Is FavExpandModeLabel Then
                    If favExpand = True Then
                        FavoritesExpand = False
                    Else
                        FavoritesExpand = True
                    End If
                ElseIf sender Is FavNavigationPrev Then
                    ' Steps back only from set 2 or 3. At set 1 or in the expanded view nothing
                    ' reloads, but the header text is refreshed anyway.
                    If Not CurrentSet = -1 And CurrentSet > 1 AndAlso CurrentSet <= FavMaxSetCapacity Then
                        CurrentSet = CurrentSet - 1
                        FavThumbControls.LoadFavorites(CurrentSet)

                    End If
                    FavStatisticsLabel.Text = FavStatistics()
                ElseIf sender Is FavNavigationNext Then
                    ' Steps forward only from set 1 or 2, so 2 goes to 3 and 3 stays put.
                    If Not CurrentSet = -1 And CurrentSet > 0 AndAlso CurrentSet < FavMaxSetCapacity Then
                        CurrentSet = CurrentSet + 1
                        FavThumbControls.LoadFavorites(CurrentSet)
                    End If
                    FavStatisticsLabel.Text = FavStatistics()
                End If
            End If
        Catch ax As Exception
            Console.WriteLine(ax.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' A double click on the balloon background, the header or its statistics label toggles between
    ''' the expanded and contracted view.
    ''' </summary>
    Protected Friend Sub Control_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If sender Is FavQuickSelectBalloon Or sender Is FavStatisticsPanel Or sender Is FavStatisticsLabel Then
                If favExpand = True Then
                    FavoritesExpand = False
                Else
                    FavoritesExpand = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Restores the normal images when the pointer leaves, so a press that ends outside the control
    ''' does not leave it looking pressed.
    ''' </summary>
    Protected Friend Sub Control_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If sender Is FavExpandModeLabel Then
                With FavExpandModeLabel
                    If Not .Image Is Nothing Then .Image.Dispose()
                    If .Tag.ToString.ToLower = "expand" Then
                        .Image = My.Resources.bFavFullResNorm
                    End If
                End With
            ElseIf sender Is FavNavigationPrev Or sender Is FavNavigationNext Then
                With CType(sender, Windows.Forms.Label)
                    .BackgroundImage = My.Resources.ResourceManager.GetObject("FavNavigation" + _
                                                                            .Name.Substring(3) + "Norm")
                End With
            End If
        Catch ax As Exception
            Console.WriteLine(ax.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Builds header text such as "Showing Set 2 of 3 | Capacity 10 / 15" or "Showing All Sets |
    ''' Capacity 15 / 15".
    ''' </summary>
    Protected Friend Shared Function FavStatistics() As String
        Try
            Dim pretext As String = Nothing
            ' Repairs the backing field directly with the same range rule as CurrentSet.
            If Not favCurrentSet = -1 AndAlso (favCurrentSet < 1 OrElse favCurrentSet > FavMaxSetCapacity) Then
                favCurrentSet = 1
                Console.WriteLine("passed")
            End If
            Select Case favCurrentSet
                Case -1
                    pretext = "Showing All Sets"
                Case Is <= FavMaxSetCapacity
                    pretext = "Showing Set " & CStr(favCurrentSet) & " of " & FavMaxSetCapacity.ToString
            End Select
            pretext = pretext & " | "
            ' Called only to refresh favCount as a side effect; the returned string is thrown
            ' away.
            GetFavoritesCount.ToString()
            ' A failed count of -1 is shown as 0.
            If favCount < 0 Then favCount = 0
            ' A count above 15 adds no capacity part, which leaves the text ending in " | ".
            Select Case favCount
                Case Is <= FavMaxFavoriteCapacity
                    pretext = pretext & "Capacity " & CStr(favCount) & " / " & CStr(FavMaxFavoriteCapacity)
            End Select
            Return pretext
        Catch ax As Exception
            Console.WriteLine(ax.ToString)
            ' Fixed fallback text returned after any error.
            Return "Showing Set 1 of 3 | Capacity: 0 / 15"
        End Try
    End Function

    ''' <summary>
    ''' Acts only on a thumbnail whose background image is tagged "occupied" and whose own Tag is
    ''' numeric. A left click loads that favorite and closes the balloon; a right click asks for
    ''' confirmation before removing it.
    ''' </summary>
    Public Sub FavThumb_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            ' Left: Select|Load, Right: Select|Remove
            If (e.Button = Windows.Forms.MouseButtons.Left Or e.Button = Windows.Forms.MouseButtons.Right) AndAlso TypeOf (sender) Is Control Then
                With CType(sender, Control)
                    If Text.RegularExpressions.Regex.IsMatch(.Name, "^favthumb\d[\d]?$", RegexOptions.IgnoreCase) AndAlso _
                                        Not .BackgroundImage Is Nothing AndAlso .BackgroundImage.Tag.ToString.ToLower = "occupied" AndAlso _
                    IsNumeric(.Tag) Then

                        If e.Button = Windows.Forms.MouseButtons.Left Then
                            ' Left: Select
                            FavQuickSelectBalloon.ExitOnDeactivate = False ' Disable ExitOnDeactivate
                            ' The tag is the slot within the page: set 2 adds 5 and set 3 adds 10,
                            ' so slot 2 on set 3 becomes FavList index 12. In set 1 or the
                            ' expanded view the tag is used as it is.
                            Dim balloonFavoriteId As Integer = CType(.Tag, Integer)
                            If FavQuickSelect.CurrentSet > 1 Then
                                Select Case FavQuickSelect.CurrentSet
                                    Case 2
                                        balloonFavoriteId = (balloonFavoriteId) + 5
                                    Case 3
                                        balloonFavoriteId = (balloonFavoriteId) + 10
                                End Select
                            End If
                            ' ExitOnDeactivate stays off during the load so the balloon does not
                            ' close on its own, and it is closed explicitly afterwards.
                            FavQuickSelect.SelectFavorite(balloonFavoriteId)
                            FavQuickSelectBalloon.ExitOnDeactivate = True ' Restore Exit On Deactivate
                            FavQuickSelectBalloon.BalloonClose(Nothing) ' Close Balloon
                        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
                            ' Right-Click: Remove
                            ' Display a messageBox and ask "Are you sure you?..."
                            FavQuickSelectBalloon.ExitOnDeactivate = False ' Disable ExitOnDeactivate
                            ' Show the clear MessageBox
                            Dim response = MessageBox.Show("Are your sure you want to delete this favorite?", WallpaperSwitcher.WS.Api.Gui.GetDisplayName, MessageBoxButtons.YesNo, MessageBoxIcon.Information)
                            ' The favorite is removed only when the user answers Yes.
                            If response = Windows.Forms.DialogResult.Yes Then
                                ' Attempt to remove the favorite
                                FavQuickSelect.ClearFavorite(CType(.Tag, Integer))
                                ' The paged view returns to set 1 after a removal; the expanded
                                ' view stays at -1.
                                If Not FavQuickSelect.CurrentSet = -1 Then FavQuickSelect.CurrentSet = 1
                                FavStatisticsLabel.Text = FavStatistics()
                            End If
                            FavQuickSelectBalloon.ExitOnDeactivate = True ' Restore Exit On Deactivate
                        End If
                    End If
                End With
            End If
        Catch ax As Exception
            Console.WriteLine(ax.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds FavList and reads the favorite at index favID. It preloads dir + file through
    ''' Switcher.BrowseWallpaper, then copies style, solid and positioned into the current "WallN"
    ''' slot values. For a positioned favorite it also copies its stored bitmap, and it switches the
    ''' wallpaper when configured to. Returns True only after a successful preload.
    ''' </summary>
    Protected Friend Shared Function SelectFavorite(ByVal favID As Integer) As Boolean
        Try
            BuildFavoriteList()
            Dim favKey As Microsoft.Win32.RegistryKey
            Dim tempPath As String
            Dim tempDir As String
            Dim fav As Integer
            Dim favName As String
            Dim favStyle As Integer
            Dim favSolid As String
            Dim favPositoned As Integer
            favKey = Registry.CurrentUser.OpenSubKey("Software\Pelronor\Wallpaper Switcher\Favorites", True)
            With favKey
                ' An index outside FavList throws; the error is logged and False is returned.
                fav = FavList(favID)
                favName = "Fav" & fav.ToString
                tempPath = CType(.GetValue(favName, Nothing), String)
                tempDir = CType(.GetValue(favName & "_Dir", Nothing), String)
                ' Missing values default to style 1, solid "0" and positioned 0.
                favStyle = CInt(.GetValue(favName & "_Style", 1))
                favSolid = CType(.GetValue(favName & "_Solid", "0"), String)
                favPositoned = CInt(.GetValue(favName & "_Positioned", 0))

                ' Both path parts are required; without them nothing is changed and False is
                ' returned.
                If Not IsNothing(tempDir) AndAlso Not IsNothing(tempPath) Then

                    ' The directory and file name are joined with no separator added.
                    tempPath = tempDir & tempPath
                    ' Preload wallpaper in favorite slot.
                    If Switcher.BrowseWallpaper(tempPath, True, True, WallpaperSwitcher.Switcher.OverrideImmediateSwitch.OVERRIDE_SKIP) Then
                        Dim cfgKey As Microsoft.Win32.RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Pelronor\Wallpaper Switcher", True)
                        With cfgKey
                            Dim s As String = "Wall" & Switcher.CurrentWallaperSlot
                            .SetValue(s & "_Style", favStyle, RegistryValueKind.DWord)
                            .SetValue(s & "_Solid", favSolid, RegistryValueKind.String)
                            .SetValue(s & "_Positioned", favPositoned, RegistryValueKind.DWord)
                            ' For a positioned favorite, its prebuilt PositionedFavN.bmp in app
                            ' data overwrites Current_WallN.bmp for the current slot.
                            If favPositoned = 1 AndAlso IO.File.Exists(WS.Startup.WSAppData.ToString + "\PositionedFav" + CStr(FavQuickSelect.FavList(favID)) + ".bmp") Then
                                System.Threading.Thread.Sleep(50)
                                IO.File.Copy(WS.Startup.WSAppData.ToString + "\PositionedFav" + CStr(FavQuickSelect.FavList(favID)) + ".bmp", WS.Startup.WSAppData.ToString + "\Current_Wall" + Switcher.CurrentWallaperSlot + ".bmp", True)
                            End If
                        End With
                        cfgKey.Close()
                        favKey.Close()
                        ' The new wallpaper is applied right away only when ConfigFavoriteSwitch
                        ' is set.
                        If WS.Startup.ConfigFavoriteSwitch Then WS.Startup.SwitchImage()
                        Return True
                    End If
                End If
                ' Reached when a path part is missing or the preload fails; closes the favorites
                ' key before False is returned.
                .Close()
            End With
        Catch ax As Exception
            Console.WriteLine(ax.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds FavList, offsets the slot tag by the current set (+5 for set 2, +10 for set 3) and
    ''' removes the favorite with that number through Switcher. It then reloads the thumbnails, all
    ''' of them when expanded and otherwise set 1, and calls Switcher.IsFavorite.
    ''' </summary>
    Protected Friend Shared Function ClearFavorite(ByVal favID As Integer) As Boolean
        Try
            BuildFavoriteList()
            If Not FavQuickSelect.CurrentSet = -1 Then
                Select Case FavQuickSelect.CurrentSet
                    Case 2
                        favID = favID + 5
                    Case 3
                        favID = favID + 10
                End Select
            End If
            Switcher.RemoveFavorite(FavList.Item(favID))
            Dim thumbSet As Integer = -1
            If favExpand = False Then thumbSet = 1
            FavThumbControls.LoadFavorites(thumbSet)
            Switcher.IsFavorite()

            Return True

        Catch ax As Exception
            Console.WriteLine(ax.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Disposes each thumbnail's images and then the PictureBox itself. It resets the shared page
    ''' to 1, so the next balloon starts on set 1 until its expand mode is applied.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Try
                If FavThumbControls.FavThumbs IsNot Nothing Then
                    For Each MyControl As PictureBox In FavThumbControls.FavThumbs
                        With MyControl
                            If Not .BackgroundImage Is Nothing Then
                                .BackgroundImage.Dispose()
                                .BackgroundImage = Nothing
                            End If
                            If Not .Image Is Nothing Then
                                .Image.Dispose()
                                .Image = Nothing
                            End If
                            .Dispose()
                        End With
                    Next
                End If
                CurrentSet = 1

            Catch ax As Exception
                Console.WriteLine(ax.ToString)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs the cleanup and skips finalization, since there is nothing left to finalize.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#End Region

End Class
End Namespace
