' Builds and runs the main wallpaper-switching window. EngageSwitcher creates the thumbnail panel,
' style buttons, slot labels and switch button at load, and LoadGuiSettings then applies colours,
' captions and fade settings to them. A file chosen through a dialog, a drag and drop or a
' WM_COPYDATA command reaches the path overload of BrowseWallpaper. That overload exports a BMP
' copy, records the path in the registry, stores a thumbnail and may trigger SwitchImage. Slot
' selection, favourites, styles and clearing all read and write per-slot registry values for
' whichever slot CurrentWallaperSlot names at that moment, so SetWallpaperSlot has to run before
' them. Exported BMP and JPEG copies live under WSAppData and are deleted with timed retries
' before being replaced.
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Win32
Imports Microsoft.Win32.Registry
Imports WallpaperSwitcher.WS
Imports WallpaperSwitcher.WS.Startup
Imports WallpaperSwitcher.WS.Api
Imports WallpaperSwitcher.FavoritesQS
Imports WallpaperSwitcher.WS.Forms
Imports System.Reflection
Imports WallpaperSwitcher.WS.PositionWallpaper
Imports WallpaperSwitcher.Pelronor.GUI
Imports System.Threading
Imports System.IO
Imports System.Text.RegularExpressions
Imports Pelronor.Common.StringExtensions


''' <summary>
''' Keeps two wallpaper slots, "One" and "Two". Their state lives under
''' HKCU\Software\Pelronor\Wallpaper Switcher in values named "Wall" &amp; slot &amp; suffix ("_Dir",
''' "_Style", "_Thumb", "_Solid", "_Positioned"). Most methods act on CurrentWallaperSlot, so it
''' must name the intended slot before they run.
''' </summary>
Public Class Switcher
    ''' <summary>
    ''' Both are created during field initialization with this form as argument, so they exist
    ''' before the constructor body and InitializeComponent run. GuiApi is used when BrowseWallpaper
    ''' offers positioning.
    ''' </summary>
    Dim GuiApi As Gui = New Gui(Me)
    Dim LogicBackend As Logic = New Logic(Me)
    ''' <summary>
    ''' Declare Auto lets the runtime pick the ANSI or Unicode export of SystemParametersInfo and
    ''' marshal lpvParam to match.
    ''' </summary>
    Declare Auto Function SystemParametersInfo Lib "user32" (ByVal uAction As Integer, _
          ByVal uParam As Integer, ByVal lpvParam As String, ByVal fuWinIni As Integer) As Integer

    ''' <summary>
    ''' These are the standard Win32 values for SystemParametersInfo: the desktop-wallpaper action,
    ''' a flag that writes the change to the user profile, and a flag that broadcasts it to other
    ''' windows.
    ''' </summary>
    Private Const SPI_SETDESKWALLPAPER As Int32 = 20
    Private Const SPIF_UPDATEINIFILE As Int32 = &H1
    Private Const SPIF_SENDWININICHANGE As Int32 = &H2
    ''' <summary>
    ''' LoadGuiSettings gives this opacity range to every fade label and resets each label to the
    ''' minimum, 155, whenever settings are applied.
    ''' </summary>
    Protected Const SwitcherMinTextOpacity As Integer = 155
    Protected Const SwitcherMaxTextOpacity As Integer = 255
    ''' <summary>
    ''' Shown in a slot's file label when its registry file value is missing or empty.
    ''' EngageSwitcher sets it at load and ClearWallpaperSlot sets it again.
    ''' </summary>
    Protected Const SwitcherVacantWallSlot As String = "Vacant Wallpaper Slot"

    ''' <summary>
    ''' Read once at construction from the Minimize value. When the value is absent the default True
    ''' is used, and any nonzero stored number also converts to True.
    ''' </summary>
    Protected Friend ShowUs As Boolean = CBool(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Minimize", True))
    ''' <summary>
    ''' Untyped so it can hold the control created by reflection from the Cypher assembly. Every use
    ''' casts it to PictureBox, so that control has to derive from PictureBox. It stays Nothing when
    ''' the Cypher component is unavailable, and several methods check for that before use.
    ''' </summary>
    Protected Friend Shared ThumbnailImage

    ''' <summary>
    ''' Size of each small button under the thumbnail. EngageSwitcher places them left to right at Y
    ''' 73, each at the previous X plus this width plus a 4-pixel gap (8 before the favourite
    ''' button). That gives Tile at 5, Stretch at 28, Centre at 51, Favourite at 78 and Options at
    ''' 101, so Options ends at 120, the thumbnail's right edge.
    ''' </summary>
    Const ThumbnailButtonSizeWidth As Integer = 19
    Const ThumbnailButtonSizeHeight As Integer = 12

    ''' <summary>
    ''' Menu and items for the options button. They are created empty here and are labelled, wired
    ''' and added to the menu in EngageSwitcher.
    ''' </summary>
    Dim WOContextMenu As New ContextMenu
    Dim WOPositionMI As New MenuItem
    Dim WoResetPositionMi As New MenuItem
    Dim WOSetSolidColorMI As New MenuItem
    Dim WOApplySolidColorMI As New MenuItem
    Dim WoFavoriteLocationsMi As New MenuItem
    Dim WOClearMI As New MenuItem

    ''' <summary>
    ''' Untyped, late-bound labels created by reflection in EngageSwitcher. Their Name values
    ''' (Wall_One_Desc, Wall_Two_File and so on) matter. SetWallpaperSlot finds them in Controls by
    ''' name and reads the slot from characters 5 to 7, and BrowseWallpaper and ClearWallpaperSlot
    ''' find the file label the same way.
    ''' </summary>
    Protected Friend Shared WallSlotOneDesc
    Protected Friend Shared WallSlotTwoDesc
    Protected Friend Shared WallSlotOneFile
    Protected Friend Shared WallSlotTwoFile
    ''' <summary>
    ''' Created disabled with a one-second interval. Its Tick event is routed to EaseTimer_Elapsed.
    ''' </summary>
    Protected Friend WithEvents EaseTimer As New System.Windows.Forms.Timer With {.Enabled = False, .Interval = 1000} 'Timer for wallpaper change.
    ''' <summary>
    ''' Set to true to close automatically. (true bypasses FormClosing event when explicitly called.)
    ''' </summary>
    ''' <remarks>Used explicitly for Configuration.vb</remarks>
    Protected Friend DefClose As Boolean = False
    ''' <summary>
    ''' Field initializers run in order, so this slot must be read before WallpaperLocationString
    ''' below, which joins that slot's stored directory and file name. FormClosing and
    ''' SetWallpaperSlot write it back to WallSLC.
    ''' </summary>
    Protected Friend CurrentWallaperSlot As String = GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "WallSLC", Nothing).ToString
    Protected Friend WallpaperLocationString As String = GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Dir", Nothing).ToString & GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot, Nothing).ToString
    ''' <summary>
    ''' One tooltip shared by all the controls. The fade file labels also receive it through
    ''' TextFadeToolTip.
    ''' </summary>
    Protected Friend WallToolTip As New ToolTip With {.Active = True}

    ''' <summary>
    ''' The five picture-box buttons under the thumbnail. WallpaperFavorite's image, tooltip and Tag
    ''' change with the favourite state through IsFavorite.
    ''' </summary>
    Protected Friend Shared WallpaperStyleTile As New PictureBox
    Protected Friend Shared WallpaperStyleStretch As New PictureBox
    Protected Friend Shared WallpaperStyleCentre As New PictureBox
    Protected Friend Shared WallpaperFavorite As New PictureBox
    Protected Friend Shared WallpaperOptions As New PictureBox
    Protected Friend Shared TimerDur As Integer = 0, TimerType As Integer = 0

    ''' <summary>
    ''' Hover state for the thumbnail. Wall_MouseHover zeroes QSM_Count and sets QSM_Bool, and
    ''' Wall_MouseLeave zeroes the count and clears the flag, both only when the sender is a
    ''' PictureBox.
    ''' </summary>
    Protected Friend Shared QSM_Bool As Boolean
    Protected Friend Shared QSM_Count As Double
    Protected Friend Shared QSM_Dur As Double

    ''' <summary>
    ''' Wall_Bool and Wall_Count follow the same hover pattern for any sender.
    ''' ConfigWallDurationFadeIn is refreshed from Config\Wall_Duration on each hover and leave, and
    ''' both durations become the fade labels' wait times in LoadGuiSettings.
    ''' </summary>
    Protected Friend Shared Wall_Bool As Boolean
    Protected Friend Shared Wall_Count As Double
    Protected Friend Shared ConfigWallDurationFadeIn As Double
    Protected Friend Shared ConfigWallDurationFadeOut As Double

    Protected Friend Shared IMGProp_Bool As Boolean
    Protected Friend Shared IMGProp_Count As Integer
    Protected Friend Shared IMGProp_Dur As Integer

    ''' <summary>
    ''' A Label used as the switch button. Its Tag "BTN" is matched case-insensitively by the
    ''' pressed, normal and hover image handlers and exactly by IMGProperties_Click.
    ''' </summary>
    Protected Friend WithEvents SwitchButton As New Label

    ''' <summary>
    ''' Set only when the Cypher component is available. CypherType is reused: it holds the
    ''' hover-image type first and then the text-fade label type.
    ''' </summary>
    Protected Friend CypherAssembly As Assembly
    Protected Friend CypherType As Type

    ''' <summary>
    ''' Shared, like the style buttons, so every Switcher instance refers to the same panel.
    ''' </summary>
    Protected Friend Shared ThumbnailPanel As New ThumbnailPanelControl

    ''' <summary>
    ''' Reads the slot from the default Switcher form instance, because a Shared method has no Me.
    ''' Another instance's slot is not consulted.
    ''' </summary>
    Protected Friend Shared Function IsWallpaperPositioned() As Boolean
        Return IsWallpaperPositioned(My.Forms.Switcher.CurrentWallaperSlot)
    End Function
    ''' <summary>
    ''' Any nonzero Wall&lt;slot&gt;_Positioned value counts as positioned. A missing value uses the
    ''' default 0, and a value CBool cannot convert lands in the handler, which also gives False.
    ''' </summary>
    Protected Friend Shared Function IsWallpaperPositioned(ByVal wallpaperSlot As String) As Boolean
        Dim result As Boolean = False
        Try
            result = CBool(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & wallpaperSlot & "_Positioned", 0))
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Switcher_Load runs this before SetWallpaperSlot, which expects these controls and their
    ''' names to exist. Controls are added either to ThumbnailPanel or to the form, and their
    ''' appearance is left to LoadGuiSettings at the end.
    ''' </summary>
    Public Sub EngageSwitcher()
        ' The hover image and the four text-fade labels exist only if the Cypher component is
        ' present. InvokeMember with CreateInstance and an empty argument array calls each type's
        ' parameterless constructor.
        If IsCompAvailable(WSComponentList.Cypher) Then
            CypherAssembly = Assembly.LoadFrom(CoreSTR & "\Cypher.dll")

            CypherType = CypherAssembly.GetType("Cypher.Pelronor.Controls.HoverImage")
            ThumbnailImage = CypherType.InvokeMember("New()", BindingFlags.CreateInstance, Type.DefaultBinder, "", New Object() {})

            CypherType = CypherAssembly.GetType("Cypher.Pelronor.Controls.TextFadeLabel")
            WallSlotOneDesc = CypherType.InvokeMember("New()", BindingFlags.CreateInstance, Type.DefaultBinder, "", New Object() {})
            WallSlotTwoDesc = CypherType.InvokeMember("New()", BindingFlags.CreateInstance, Type.DefaultBinder, "", New Object() {})
            WallSlotOneFile = CypherType.InvokeMember("New()", BindingFlags.CreateInstance, Type.DefaultBinder, "", New Object() {})
            WallSlotTwoFile = CypherType.InvokeMember("New()", BindingFlags.CreateInstance, Type.DefaultBinder, "", New Object() {})
        End If

        ' The panel at 12,12, sized 125 by 90, holds the thumbnail (115 by 65 at 5,4) with the
        ' button row at Y 73 beneath it. Hovering over or leaving the panel drives Wall_MouseHover
        ' and Wall_MouseLeave.
        With ThumbnailPanel
            .BorderStyle = BorderStyle.None
            .Location = New System.Drawing.Point(12, 12)
            .Name = "IMG_Panel"
            .Size = New System.Drawing.Size(125, 90)
            AddHandler .MouseHover, AddressOf Wall_MouseHover
            AddHandler .MouseLeave, AddressOf Wall_MouseLeave
            .Controls.AddRange(New System.Windows.Forms.Control() {ThumbnailImage})
            Controls.Add(ThumbnailPanel)
        End With

        With CType(ThumbnailImage, PictureBox)
            .BorderStyle = BorderStyle.None
            .Location = New System.Drawing.Point(5, 4)
            .Name = "IMG_Thumbnail"
            .Size = New System.Drawing.Size(115, 65)
            .SizeMode = PictureBoxSizeMode.Zoom
            WallToolTip.SetToolTip(CType(ThumbnailImage, PictureBox), "Set Wallpaper")
            ' Through Control_MouseClick, a left click on the thumbnail opens the file browser and
            ' a right click creates a FavQuickSelect.
            AddHandler CType(ThumbnailImage, PictureBox).MouseClick, AddressOf Control_MouseClick
            AddHandler CType(ThumbnailImage, PictureBox).MouseHover, AddressOf Wall_MouseHover
            AddHandler CType(ThumbnailImage, PictureBox).MouseLeave, AddressOf Wall_MouseLeave
        End With

        With WallpaperStyleTile
            .BackColor = System.Drawing.Color.Transparent
            .BorderStyle = System.Windows.Forms.BorderStyle.None
            .Image = My.Resources.Normal_Tile
            .Location = New System.Drawing.Point(5, 73)
            .Name = "WallStyle_Tile"
            .Size = New System.Drawing.Size(ThumbnailButtonSizeWidth, ThumbnailButtonSizeHeight)
            .SizeMode = System.Windows.Forms.PictureBoxSizeMode.Normal
            ' The image handlers switch on this Tag, and SetWallStyle maps it to a style number:
            ' Tile 1, Stretch 2, Centre 3. IMGProperties_Click routes a click here when the Name
            ' starts with WallStyle_.
            .Tag = "Tile"
            WallToolTip.SetToolTip(WallpaperStyleTile, "Tile Wallpaper")
            AddHandler .MouseDown, AddressOf IMGProperties_MouseDown
            AddHandler .MouseLeave, AddressOf IMGProperties_MouseLeave
            AddHandler .Click, AddressOf IMGProperties_Click
            ThumbnailPanel.Controls.Add(WallpaperStyleTile)
        End With

        With WallpaperStyleStretch
            .BackColor = System.Drawing.Color.Transparent
            .BorderStyle = System.Windows.Forms.BorderStyle.None
            .Image = My.Resources.Normal_Stretch
            .Location = New System.Drawing.Point(WallpaperStyleTile.Location.X + ThumbnailButtonSizeWidth + 4, 73)
            .Name = "WallStyle_Stretch"
            .Size = New System.Drawing.Size(ThumbnailButtonSizeWidth, ThumbnailButtonSizeHeight)
            .SizeMode = System.Windows.Forms.PictureBoxSizeMode.Normal
            .Tag = "Stretch"
            WallToolTip.SetToolTip(WallpaperStyleStretch, "Stretch Wallpaper")

            AddHandler .MouseDown, AddressOf IMGProperties_MouseDown
            AddHandler .MouseLeave, AddressOf IMGProperties_MouseLeave
            AddHandler .MouseHover, AddressOf IMGProperties_MouseHover
            AddHandler .Click, AddressOf IMGProperties_Click
            ThumbnailPanel.Controls.Add(WallpaperStyleStretch)
        End With

        With WallpaperStyleCentre
            .BackColor = System.Drawing.Color.Transparent
            .BorderStyle = System.Windows.Forms.BorderStyle.None
            .Image = My.Resources.Normal_Center
            .Location = New System.Drawing.Point(WallpaperStyleStretch.Location.X + ThumbnailButtonSizeWidth + 4, 73)
            .Name = "WallStyle_Centre"
            .Size = New System.Drawing.Size(ThumbnailButtonSizeWidth, ThumbnailButtonSizeHeight)
            .SizeMode = System.Windows.Forms.PictureBoxSizeMode.Normal
            .Tag = "Centre"
            WallToolTip.SetToolTip(WallpaperStyleCentre, "Center Wallpaper")
            AddHandler .MouseDown, AddressOf IMGProperties_MouseDown
            AddHandler .MouseLeave, AddressOf IMGProperties_MouseLeave
            AddHandler .MouseHover, AddressOf IMGProperties_MouseHover
            AddHandler .Click, AddressOf IMGProperties_Click
            ThumbnailPanel.Controls.Add(WallpaperStyleCentre)
        End With

        With WallpaperFavorite
            .BackColor = System.Drawing.Color.Transparent
            .BorderStyle = System.Windows.Forms.BorderStyle.None
            .Image = Nothing
            .Location = New System.Drawing.Point(WallpaperStyleCentre.Location.X + ThumbnailButtonSizeWidth + 8, 73)
            .Name = "Wall_Favorite"
            .Size = New System.Drawing.Size(ThumbnailButtonSizeWidth, ThumbnailButtonSizeHeight)
            .SizeMode = System.Windows.Forms.PictureBoxSizeMode.Normal
            WallToolTip.SetToolTip(WallpaperFavorite, "Favorite or Unfavorite Wallpaper")
            ' IsFavorite sets this button's image, tooltip and Tag ("Favorite" or "UnFavorite"),
            ' and the handlers below rely on that Tag. No Tag is assigned anywhere else in this
            ' block.
            IsFavorite()
            AddHandler .MouseDown, AddressOf IMGProperties_MouseDown
            AddHandler .MouseLeave, AddressOf IMGProperties_MouseLeave
            AddHandler .MouseHover, AddressOf IMGProperties_MouseHover
            AddHandler .Click, AddressOf IMGProperties_Click
            ThumbnailPanel.Controls.Add(WallpaperFavorite)
        End With

        With WallpaperOptions
            .BackColor = System.Drawing.Color.Transparent
            .BorderStyle = System.Windows.Forms.BorderStyle.None
            .Image = My.Resources.Normal_Config
            .Location = New System.Drawing.Point(WallpaperFavorite.Location.X + ThumbnailButtonSizeWidth + 4, 73)
            .Name = "WallpaperOptions"
            .Size = New System.Drawing.Size(ThumbnailButtonSizeWidth, ThumbnailButtonSizeHeight)
            .SizeMode = System.Windows.Forms.PictureBoxSizeMode.Normal
            .Tag = "options"
            WallToolTip.SetToolTip(WallpaperOptions, "Wallpaper Options")
            AddHandler .MouseDown, AddressOf IMGProperties_MouseDown
            AddHandler .MouseLeave, AddressOf IMGProperties_MouseLeave
            AddHandler .MouseHover, AddressOf IMGProperties_MouseHover
            ' The options button uses MouseClick rather than Click, so Control_MouseClick can open
            ' the menu for both the left and the right button.
            AddHandler .MouseClick, AddressOf Control_MouseClick
            ThumbnailPanel.Controls.Add(WallpaperOptions)
        End With

        'WO Context Menu
        With WOContextMenu
            ' The menu holds a disabled title, then position and reset, desktop colour, vacate,
            ' and favourite locations, with "-" separator items between groups. Every live item
            ' shares WoContextMenu_Click, which tells them apart by reference.
            .MenuItems.AddRange(New System.Windows.Forms.MenuItem() {New MenuItem With {.Enabled = False, .Text = "Wallpaper Options"}, New MenuItem("-"), WOPositionMI, WoResetPositionMi, New MenuItem("-"), WOSetSolidColorMI, New MenuItem("-"), WOClearMI, New MenuItem("-"), WoFavoriteLocationsMi})
        End With

        With WOPositionMI
            .Text = " Position Wallpaper"
            AddHandler .Click, AddressOf WoContextMenu_Click
        End With

        With WoResetPositionMi
            .Text = " Reset Position"
            AddHandler .Click, AddressOf WoContextMenu_Click
        End With

        With WOSetSolidColorMI
            .Text = " Set Desktop Color"
            AddHandler .Click, AddressOf WoContextMenu_Click
        End With

        With WOApplySolidColorMI
            .Text = " Apply Desktop Color"
            AddHandler .Click, AddressOf WoContextMenu_Click
        End With

        With WoFavoriteLocationsMi
            .Text = " Favorite Locations"
            AddHandler .Click, AddressOf WoContextMenu_Click
        End With

        With WOClearMI
            .Text = " Vacate Wallpaper Slot"
            AddHandler .Click, AddressOf WoContextMenu_Click
        End With
        'End Wo Context Menu

        With WallSlotOneDesc
            .AutoSize = False
            .BackColor = System.Drawing.Color.Transparent
            .Location = New System.Drawing.Point(151, 30)
            .Name = "Wall_One_Desc"
            .Size = New System.Drawing.Size(90, 13)
            ' The Tags pair a description label and a file label with the same slot. The mouse
            ' handlers compare senders by reference, so pressing either label animates both labels
            ' of that slot.
            .Tag = "WallOne"
            .Text = "Wallpaper 01"
            .EnableAutoFadeEffect = False
            Controls.Add(WallSlotOneDesc)
            AddHandler CType(WallSlotOneDesc, Control).MouseClick, AddressOf Control_MouseClick
            AddHandler CType(WallSlotOneDesc, Control).MouseDoubleClick, AddressOf Control_MouseDoubleClick
            AddHandler CType(WallSlotOneDesc, Control).MouseDown, AddressOf Control_MouseDown
            AddHandler CType(WallSlotOneDesc, Control).MouseUp, AddressOf Control_MouseUp
            AddHandler CType(WallSlotOneDesc, Control).MouseHover, AddressOf Control_MouseHover
            AddHandler CType(WallSlotOneDesc, Control).MouseLeave, AddressOf Control_MouseLeave
        End With

        With WallSlotTwoDesc
            .AutoSize = False
            .BackColor = System.Drawing.Color.Transparent
            .Location = New System.Drawing.Point(151, 57)
            .Name = "Wall_Two_Desc"
            .Size = New System.Drawing.Size(90, 13)
            .Tag = "WallTwo"
            .Text = "Wallpaper 02"
            .EnableAutoFadeEffect = False
            Controls.Add(WallSlotTwoDesc)
            AddHandler CType(WallSlotTwoDesc, Control).MouseClick, AddressOf Control_MouseClick
            AddHandler CType(WallSlotTwoDesc, Control).MouseDoubleClick, AddressOf Control_MouseDoubleClick
            AddHandler CType(WallSlotTwoDesc, Control).MouseDown, AddressOf Control_MouseDown
            AddHandler CType(WallSlotTwoDesc, Control).MouseUp, AddressOf Control_MouseUp
            AddHandler CType(WallSlotTwoDesc, Control).MouseLeave, AddressOf Control_MouseLeave
            AddHandler CType(WallSlotTwoDesc, Control).MouseHover, AddressOf Control_MouseHover
            AddHandler CType(WallSlotTwoDesc, Control).MouseLeave, AddressOf Control_MouseLeave
        End With

        With WallSlotOneFile
            .AutoSize = False
            .BackColor = System.Drawing.Color.Transparent
            .Name = "Wall_One_File"
            .Location = New System.Drawing.Point(241, 30)
            .Size = New System.Drawing.Size(134, 13)
            .Tag = "WallOne"
            ' Comparing a String to Nothing with = is also true for "", so both a missing value
            ' and an emptied one, as ClearWallpaperSlot writes, show the vacant text.
            If GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "WallOne", Nothing) Is Nothing OrElse _
                CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "WallOne", Nothing)) = Nothing Then
                .Text = SwitcherVacantWallSlot
            Else
                .Text = CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "WallOne", Nothing))
            End If
            .EnableAutoFadeEffect = False
            .TextFadeToolTip = WallToolTip
            AddHandler CType(WallSlotOneFile, Control).MouseClick, AddressOf Control_MouseClick
            AddHandler CType(WallSlotOneFile, Control).MouseDoubleClick, AddressOf Control_MouseDoubleClick
            AddHandler CType(WallSlotOneFile, Control).MouseDown, AddressOf Control_MouseDown
            AddHandler CType(WallSlotOneFile, Control).MouseUp, AddressOf Control_MouseUp
            AddHandler CType(WallSlotOneFile, Control).MouseLeave, AddressOf Control_MouseLeave
            AddHandler CType(WallSlotOneFile, Control).MouseHover, AddressOf Control_MouseHover
            AddHandler CType(WallSlotOneFile, Control).MouseLeave, AddressOf Control_MouseLeave
            Controls.Add(WallSlotOneFile)
        End With

        With WallSlotTwoFile
            .AutoSize = False
            .BackColor = System.Drawing.Color.Transparent
            .Name = "Wall_Two_File"
            .Location = New System.Drawing.Point(241, 57)
            .Size = New System.Drawing.Size(134, 13)
            .Tag = "WallTwo"
            If GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "WallTwo", Nothing) Is Nothing OrElse _
                CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "WallTwo", Nothing)) = Nothing Then
                .Text = SwitcherVacantWallSlot
            Else
                .Text = CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "WallTwo", Nothing))
            End If

            .EnableAutoFadeEffect = False
            .TextFadeToolTip = WallToolTip
            AddHandler CType(WallSlotTwoFile, Control).MouseClick, AddressOf Control_MouseClick
            AddHandler CType(WallSlotTwoFile, Control).MouseDoubleClick, AddressOf Control_MouseDoubleClick
            AddHandler CType(WallSlotTwoFile, Control).MouseDown, AddressOf Control_MouseDown
            AddHandler CType(WallSlotTwoFile, Control).MouseUp, AddressOf Control_MouseUp
            AddHandler CType(WallSlotTwoFile, Control).MouseLeave, AddressOf Control_MouseLeave
            AddHandler CType(WallSlotTwoFile, Control).MouseHover, AddressOf Control_MouseHover
            AddHandler CType(WallSlotTwoFile, Control).MouseLeave, AddressOf Control_MouseLeave
            Controls.Add(WallSlotTwoFile)
        End With

        With SwitchButton
            .BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
            .BorderStyle = System.Windows.Forms.BorderStyle.None
            .Location = New System.Drawing.Point(310, 83)
            .Size = New System.Drawing.Size(65, 21)
            .Tag = "BTN"
            AddHandler .MouseDown, AddressOf IMGProperties_MouseDown
            AddHandler .MouseLeave, AddressOf IMGProperties_MouseLeave
            AddHandler .Click, AddressOf IMGProperties_Click
            ' Both Click and DoubleClick go to IMGProperties_Click, so a quick second click also
            ' counts as a switch.
            AddHandler .DoubleClick, AddressOf IMGProperties_Click
            Controls.Add(SwitchButton)
        End With

        ' Applied last, once every control exists, because it styles them. The ws0a03 command in
        ' WndProc calls it again.
        LoadGuiSettings()
    End Sub
    ''' <summary>
    ''' Returns True only after every step has run. Any exception returns False and leaves the
    ''' remaining steps unapplied.
    ''' </summary>
    Private Function LoadGuiSettings() As Boolean
        Try
            ' These run first, and the rest of the method reads ConfigIcon, MainBackColor,
            ' WallFade, WallActive, SwitchClr and the fade durations after them.
            LoadRegistrySettings()
            ApplyRegistrySettings()
            WSNotification.Icon = ConfigIcon
            With Me
                .BackColor = MainBackColor
                ' The previous background is disposed before it is replaced, which matters when
                ' this method runs again for a theme change.
                If Not .BackgroundImage Is Nothing Then .BackgroundImage.Dispose()
                If MainBackgroundImage Is Nothing Then
                    .BackgroundImage = My.Resources.Default_Main_Background
                Else
                    .BackgroundImage = MainBackgroundImage
                End If
                .Icon = WSNotification.Icon
            End With

            ' For a product version of the form a.b.c.d, retroCatch is "WS a.b". With ConfigRetro
            ' set, every open form's title has it replaced by retroReplace, and otherwise the
            ' reverse, so reapplying after the setting changes flips the titles back. A version
            ' string shorter than three characters throws and ends the method with False.
            Dim retroCatch As String = "WS " & Application.ProductVersion.Substring(0, 3), retroReplace As String = "Wallpaper Switcher"

            For Each openForm As Form In Application.OpenForms()
                If Not openForm Is Nothing Then
                    openForm.Icon = Me.Icon
                    If ConfigRetro Then
                        openForm.Text = openForm.Text.Replace(retroCatch, retroReplace)
                    Else
                        openForm.Text = openForm.Text.Replace(retroReplace, retroCatch)
                    End If
                End If
            Next

            ' The panel and the thumbnail get transparent backgrounds over the panel artwork. A
            ' thumbnail with no image gets the vacant-slot picture, while an existing image is
            ' kept.
            If Not ThumbnailPanel Is Nothing Then
                With ThumbnailPanel
                    .BackColor = Color.Transparent
                    .BackgroundImage = My.Resources.ImagePanelPrototype
                End With
            End If

            If Not ThumbnailImage Is Nothing Then
                With CType(ThumbnailImage, PictureBox)
                    .BackColor = Color.Transparent
                    If .Image Is Nothing Then .Image = My.Resources.VacantWallpaperSlot002
                End With
            End If

            ' Each fade label is reset to minimum opacity in its normal colour. FadeTimerWaitEnter
            ' takes whatever ConfigWallDurationFadeIn held after the last hover or leave.
            If Not WallSlotOneDesc Is Nothing Then
                With WallSlotOneDesc
                    .MinimumTextOpacity = SwitcherMinTextOpacity
                    .MaximumTextOpacity = SwitcherMaxTextOpacity
                    .TextOpacity = .MinimumTextOpacity
                    .TextColorNormal = WallFade
                    .TextColorActive = WallActive
                    .ForeColor = .TextColorNormal
                    .FadeTimerWaitEnter = ConfigWallDurationFadeIn
                    .FadeTimerWaitExit = ConfigWallDurationFadeOut
                End With
            End If

            If Not WallSlotTwoDesc Is Nothing Then
                With WallSlotTwoDesc
                    .MinimumTextOpacity = SwitcherMinTextOpacity
                    .MaximumTextOpacity = SwitcherMaxTextOpacity
                    .TextOpacity = .MinimumTextOpacity
                    .TextColorNormal = WallFade
                    .TextColorActive = WallActive
                    .ForeColor = .TextColorNormal
                    .FadeTimerWaitEnter = ConfigWallDurationFadeIn
                    .FadeTimerWaitExit = ConfigWallDurationFadeOut
                End With
            End If

            If Not WallSlotOneFile Is Nothing Then
                With WallSlotOneFile
                    .MinimumTextOpacity = SwitcherMinTextOpacity
                    .MaximumTextOpacity = SwitcherMaxTextOpacity
                    .TextOpacity = .MinimumTextOpacity
                    .TextColorNormal = WallFade
                    .TextColorActive = WallActive
                    .ForeColor = .TextColorNormal
                    .FadeTimerWaitEnter = ConfigWallDurationFadeIn
                    .FadeTimerWaitExit = ConfigWallDurationFadeOut
                End With
            End If

            If Not WallSlotTwoFile Is Nothing Then
                With WallSlotTwoFile
                    .MinimumTextOpacity = SwitcherMinTextOpacity
                    .MaximumTextOpacity = SwitcherMaxTextOpacity
                    .TextOpacity = .MinimumTextOpacity
                    .TextColorNormal = WallFade
                    .TextColorActive = WallActive
                    .ForeColor = .TextColorNormal
                    .FadeTimerWaitEnter = ConfigWallDurationFadeIn
                    .FadeTimerWaitExit = ConfigWallDurationFadeOut
                End With
            End If

            If Not SwitchButton Is Nothing Then
                With SwitchButton
                    .BackColor = SwitchClr
                    .BackgroundImage = My.Resources.Button_Normal
                    .ForeColor = SwitchForeClr
                    ' Reads Retro directly from the Config key. Any nonzero number gives the
                    ' caption "Change", and a missing value counts as 0.
                    If CInt(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Config\", "Retro", 0)) = 0 Then
                        .Text = "Switch"
                    Else
                        .Text = "Change"
                    End If
                    .TextAlign = System.Drawing.ContentAlignment.MiddleCenter
                End With
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    'Code To Run When Switcher Form Is Closed.
    Private Sub Switcher_FormClosed(sender As System.Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
    End Sub
    ''' <summary>
    ''' On Error Resume Next lets SetWallpaperSlot still run if EngageSwitcher fails part way.
    ''' Passing load True makes it take the slot from WallSLC and fade both slots out without fading
    ''' one in.
    ''' </summary>
    Private Sub Switcher_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        EngageSwitcher()
        SetWallpaperSlot(Nothing, True)
    End Sub
    ''' <summary>
    ''' The saved window position is restored only when both X and Y exist. If either is missing,
    ''' the system picks the location.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        'Check for registry settings, if exist then find the location;
        If IsNothing(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "X", Nothing)) OrElse IsNothing(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Y", Nothing)) Then
            StartPosition = Windows.Forms.FormStartPosition.WindowsDefaultLocation
        Else
            Location = New Point(CInt(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "X", 0)), CInt(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Y", 0)))
        End If
        ' Painting happens in WM_PAINT with double buffering, which reduces flicker from the many
        ' overlapping transparent controls.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub
#Region "GUI Controls"

    Private Sub Switcher_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

    End Sub

    ''' <summary>
    ''' Only a task-manager close, a shutdown close, or a close with DefClose set gets past the
    ''' first check. Every other close is cancelled and handed to Visibility(2). Errors are ignored
    ''' so that the saving steps are still attempted.
    ''' </summary>
    Protected Friend Sub Switcher_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        On Error Resume Next
        If e.CloseReason = CloseReason.TaskManagerClosing Or e.CloseReason = CloseReason.WindowsShutDown Then
        Else
            If DefClose = False Then
                e.Cancel = True
                Visibility(2) 'Ensure that WS minimizes instead of exiting.
                Return
            End If
        End If

        'Reset Configuration Register
        SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "/R", 0)

        ' A missing Minimize value compares as 0 in this late-bound test. MinimizeVal is therefore
        ' written only in mode 2, and it records whether the window was visible at close.
        If GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Minimize", Nothing) = 2 Then
            SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "MinimizeVal", CBool(Visible), RegistryValueKind.DWord)
        End If

        ' WallSLC, X and Y carry the selected slot and the window position to the next run, where
        ' the field initializers and the constructor read them back.
        SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "WallSLC", CurrentWallaperSlot)
        SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "X", Location.X, RegistryValueKind.DWord)
        SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Y", Location.Y, RegistryValueKind.DWord)

    End Sub

    ''' <summary>
    ''' Refreshes the fade-in wait from Config\Wall_Duration on every hover, using 5 when the value
    ''' is missing (the GetValue default) or not numeric. It then starts a fresh hover period by
    ''' zeroing the count and raising the flag.
    ''' </summary>
    Protected Friend Sub Wall_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not IsNumeric(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Config", "Wall_Duration", 5)) Then
            ConfigWallDurationFadeIn = 5.0
        Else
            ConfigWallDurationFadeIn = CDbl(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Config", "Wall_Duration", 5))
        End If

        Wall_Count = 0.0
        Wall_Bool = True

        ' The thumbnail image is a PictureBox, so hovering over it also starts the QSM period,
        ' with its own duration from Config\QSM_Duration and the same fallback of 5.
        If TypeOf sender Is PictureBox Then
            If Not IsNumeric(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Config", "QSM_Duration", 5)) Then
                QSM_Dur = 5.0
            Else
                QSM_Dur = CDbl(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Config", "QSM_Duration", 5))
            End If

            QSM_Count = 0.0
            QSM_Bool = True
        End If

    End Sub

    ''' <summary>
    ''' Mirrors Wall_MouseHover but lowers the flags. The QSM flag is cleared only for PictureBox
    ''' senders, matching where it was set.
    ''' </summary>
    Protected Friend Sub Wall_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not IsNumeric(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Config", "Wall_Duration", 5)) Then
            ConfigWallDurationFadeIn = 5.0
        Else
            ConfigWallDurationFadeIn = CDbl(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Config", "Wall_Duration", 5))
        End If
        Wall_Count = 0.0
        Wall_Bool = False

        If TypeOf sender Is PictureBox Then
            QSM_Count = 0.0
            QSM_Bool = False
        End If

    End Sub

    Protected Friend Sub EaseTimer_Elapsed(ByVal sender As System.Object, ByVal e As EventArgs) Handles EaseTimer.Tick
    End Sub
#End Region

#Region "Image Functions"

    ''' <summary>
    ''' Writes a 115 by 65 PNG thumbnail of the image to WSAppData as Wall&lt;slot&gt;_Thumb.png for
    ''' the current slot, replacing any earlier one. Any error jumps to L0 and yields Nothing.
    ''' </summary>
    Protected Friend Function Create_ThumbnailSTR(ByVal ImageLOC As String) As Bitmap
        On Error GoTo L0
        Dim Wall As New Bitmap(Image.FromFile(ImageLOC))
        Dim ThumbDemo As New Bitmap(115, 65)
        Dim ThumbEdit As Graphics = Graphics.FromImage(ThumbDemo)
        ' The source is drawn at 116 by 66 onto the 115 by 65 canvas, so the extra column and row
        ' fall outside it. The other thumbnail methods use the same sizing.
        ThumbEdit.DrawImage(Wall, 0, 0, ThumbDemo.Width + 1, ThumbDemo.Height + 1)
        ' WSAppData serves as a folder prefix ending in a separator. Removing its last character
        ' gives the folder path handed to CreateDirectory, which leaves an existing folder as it
        ' is.
        If FileIO.FileSystem.FileExists(WSAppData.ToString.Remove(WSAppData.ToString.Count - 1)) = False Then FileIO.FileSystem.CreateDirectory(WSAppData.ToString.Remove(WSAppData.ToString.Count - 1))
        If FileIO.FileSystem.FileExists(WSAppData & "Wall" & CurrentWallaperSlot & "_Thumb.png") Then FileIO.FileSystem.DeleteFile(WSAppData & "Wall" & CurrentWallaperSlot & "_Thumb.png")
        Create_ThumbnailSTR = ThumbDemo.Save(WSAppData & "Wall" & CurrentWallaperSlot & "_Thumb.png", Imaging.ImageFormat.Png)
        Return Create_ThumbnailSTR
L0:
        Return Nothing
    End Function

    ''' <summary>
    ''' Stores the thumbnail as binary registry data under Wall&lt;slot&gt;_Thumb of the current
    ''' slot, rather than as a file, and returns True only after the value is written.
    ''' Bitmap.FromFile keeps the source file locked until the image is disposed, so the Using
    ''' blocks release it before returning.
    ''' </summary>
    Protected Friend Function CreateThumbnailBytes(ByVal imageLocation As String) As Boolean
        Try
            Using sourceImage As Bitmap = CType(Bitmap.FromFile(imageLocation), Bitmap)
                Using newThumbnail As New Bitmap(115, 65)
                    Using grp As Graphics = Graphics.FromImage(newThumbnail)
                        grp.DrawImage(sourceImage, 0, 0, newThumbnail.Width + 1, newThumbnail.Height + 1)
                        SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Thumb", Wallpaper_Switcher.Cypher_BytesfromImage(newThumbnail), RegistryValueKind.Binary)
                        Return True
                    End Using
                End Using
            End Using
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns a new thumbnail that the caller owns, or Nothing on failure. The file image is
    ''' copied into a separate Bitmap, so the file image and its lock are released when the Using
    ''' block ends and the returned thumbnail does not depend on them.
    ''' </summary>
    Protected Function CreateThumbnail(ByVal fileLocation As String) As Bitmap
        Try
            ' As in BrowseWallpaper, for GDI+ under Mono.
            fileLocation = fileLocation.Replace("\"c, Path.DirectorySeparatorChar)
            Using fileImage As Image = Bitmap.FromFile(fileLocation), sourceImage As New Bitmap(fileImage)
                Dim newThumbnail As New Bitmap(115, 65)
                Using grp As Graphics = Graphics.FromImage(newThumbnail)
                    grp.DrawImage(sourceImage, 0, 0, newThumbnail.Width + 1, newThumbnail.Height + 1)
                    Return newThumbnail
                End Using
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' AddFavorite uses this to store a favourite's thumbnail rebuilt from its source file. Any
    ''' failure is only logged, and the value is then left unwritten.
    ''' </summary>
    Protected Sub SetThumbnailRegValue(ByVal fileLocation As String, ByVal keyName As String, ByVal valueName As String)
        Try
            SetValue(keyName, valueName, Wallpaper_Switcher.Cypher_BytesfromImage(CreateThumbnail(fileLocation)), RegistryValueKind.Binary)
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a full-size JPEG copy named Current_Wall&lt;slot&gt;.jpg for the current slot.
    ''' WSDeleteCurrentWall with deleteJpg True targets this file.
    ''' </summary>
    Protected Friend Function ExportIMG(ByVal ImageLoc As String) As Bitmap
        On Error GoTo L0
        Dim Wall As New Bitmap(Image.FromFile(ImageLoc))
        Dim WallExport As New Bitmap(Wall.Width, Wall.Height)
        Dim ThumbEdit As Graphics = Graphics.FromImage(WallExport)
        ThumbEdit.DrawImage(Wall, 0, 0, WallExport.Width, WallExport.Height)
        If FileIO.FileSystem.FileExists(WSAppData.ToString.Remove(WSAppData.ToString.Count - 1)) = False Then FileIO.FileSystem.CreateDirectory(WSAppData.ToString.Remove(WSAppData.ToString.Count - 1))
        If FileIO.FileSystem.DirectoryExists(WSAppData) = False Then FileIO.FileSystem.CreateDirectory(WSAppData)
        If FileIO.FileSystem.FileExists(WSAppData & "Current_Wall" & CurrentWallaperSlot & ".jpg") Then FileIO.FileSystem.DeleteFile(WSAppData & "Current_Wall" & CurrentWallaperSlot & ".jpg")
        Return WallExport.Save(WSAppData & "Current_Wall" & CurrentWallaperSlot & ".jpg", Imaging.ImageFormat.Jpeg)
L0:
        Return Nothing
    End Function

    ''' <summary>
    ''' Produces the full-size BMP that GetWallpaperLocation hands out, WSAppData &amp;
    ''' "Current_Wall&lt;slot&gt;.bmp" for the current slot. It returns False without writing when
    ''' the old copy cannot be deleted within WSDeleteCurrentWall's retries, and BrowseWallpaper
    ''' turns that into its in-use message.
    ''' </summary>
    Protected Friend Function ExportWallpaper(ByVal ImageLocation As String) As Boolean 'Exports Bmp file for ImageLoc
        Try
            ' As in BrowseWallpaper, for GDI+ under Mono.
            ImageLocation = ImageLocation.Replace("\"c, Path.DirectorySeparatorChar)
            Using sourceImage As Image = Bitmap.FromFile(ImageLocation), baseImage As New Bitmap(sourceImage)
                Using exportImage As Bitmap = New Bitmap(baseImage.Width, baseImage.Height)
                    Using grp As Graphics = Graphics.FromImage(exportImage)
                        ' Drawing into a fresh bitmap of the same size gives a copy that has no
                        ' tie to the source file or its format.
                        grp.DrawImage(baseImage, 0, 0, exportImage.Width, exportImage.Height)
                        If Directory.Exists(WSAppData) = False Then Directory.CreateDirectory(WSAppData)

                        ' The old export is removed first. If deletion fails, the method returns
                        ' False instead of overwriting.
                        If WSDeleteCurrentWall() Then
                            exportImage.Save(WSAppData & "Current_Wall" & CurrentWallaperSlot & ".bmp", Imaging.ImageFormat.Bmp)
                            exportImage.Dispose()
                            grp.Dispose()
                            Return True
                        Else
                            Return False
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
        Return False
    End Function

    Protected Friend Function GetWallpaperLocation() As String
        Return GetWallpaperLocation(False)
    End Function
    ''' <summary>
    ''' With useRegistry True, returns the stored source path. Otherwise returns a BMP path: the
    ''' source itself when it is a .bmp that is not positioned, or else the exported or positioned
    ''' copy, which is only created if it does not exist yet. Returns "" for an empty slot or on any
    ''' error.
    ''' </summary>
    Protected Friend Function GetWallpaperLocation(ByVal useRegistry As Boolean) As String
        Try
            Dim directoryValue As String = CType(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Dir", Nothing), String)
            Dim fileValue As String = CType(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot, Nothing), String)
            Dim returnValue As String = Nothing

            ' An empty string also equals Nothing here, so a slot cleared by ClearWallpaperSlot
            ' returns "" just like one that was never set.
            If directoryValue <> Nothing AndAlso fileValue <> Nothing Then
                ' The file value is stored with a leading separator, so joining is plain
                ' concatenation: Dir "C:\Pics" and file "\a.jpg" give "C:\Pics\a.jpg".
                returnValue = directoryValue & fileValue
                If returnValue IsNot Nothing AndAlso returnValue <> Nothing Then
                    If useRegistry Then
                        Return returnValue
                    Else
                        ' Example with slot One: for "\a.jpg", or for any positioned slot, the
                        ' result is WSAppData & "Current_WallOne.bmp", exported first if that file
                        ' is missing. For an unpositioned "\a.BMP" the source path itself is
                        ' returned, because the match ignores case.
                        If Regex.IsMatch(fileValue, ".bmp$", RegexOptions.IgnoreCase) = False OrElse IsWallpaperPositioned(CurrentWallaperSlot) Then
                            If File.Exists(WSAppData & "Current_Wall" & CurrentWallaperSlot & ".bmp") = False Then
                                ExportWallpaper(returnValue)
                            End If
                            Return WSAppData & "Current_Wall" & CurrentWallaperSlot & ".bmp"
                        Else
                            Return returnValue
                        End If
                    End If
                Else
                    Throw New FileNotFoundException()
                End If
            Else
                Return ""
            End If
        Catch ex As FileNotFoundException
            Console.WriteLine("Wallpaper not found.")
            Return ""
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reads the desktop's Wallpaper value from Control Panel\Desktop. ClearWallpaperSlot compares
    ''' it with the slot's BMP path to decide whether the desktop entries must be emptied too.
    ''' </summary>
    Protected Friend Function GetRegistryWallpaperLocation() As String
        Try
            Return CType(GetValue("HKEY_CURRENT_USER\Control Panel\Desktop\", "Wallpaper", Nothing) _
                 , String)
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the clicked button's style for the current slot only; other senders or tags leave the
    ''' registry unchanged. With ConfigPreviewWall set, SwitchImage is called at once with a
    ''' temporary Label named "New" and EmuMouseLeft, and the label is disposed afterwards.
    ''' </summary>
    Protected Friend Sub SetWallStyle(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            If TypeOf sender Is PictureBox Then
                Select Case sender.Tag
                    Case "Tile"
                        SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Style", 1, RegistryValueKind.DWord)
                    Case "Stretch"
                        SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Style", 2, RegistryValueKind.DWord)
                    Case "Centre"
                        SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Style", 3, RegistryValueKind.DWord)
                End Select
                If ConfigPreviewWall Then
                    Using temp As New Label With {.Name = "New"}
                        SwitchImage(temp, EmuMouseLeft)
                    End Using
                End If
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the current slot's favourite state. A match of the full directory-plus-file path
    ''' against Fav1 up to the capacity means remove; no match, or an empty Favorites key, means
    ''' add. Finally runs IsFavorite so the button reflects the outcome even after an error.
    ''' </summary>
    Protected Friend Sub SetFavorite(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim FavoriteFlag As Integer = 0
            Dim FavoriteIndex As Integer = 0

            ' OpenSubKey returns Nothing when the Favorites key is missing. ValueCount then
            ' throws, and only the handler and Finally run.
            If Registry.CurrentUser.OpenSubKey("Software\Pelronor\Wallpaper Switcher\Favorites").ValueCount <> 0 Then
                ' On a match, FavoriteIndex keeps the matching number. Without a match it ends at
                ' the capacity and the flag stays 0.
                While FavoriteIndex <> FavQuickSelect.FavMaxFavoriteCapacity
                    FavoriteIndex += 1

                    Dim fileLocation, favLocation As String

                    fileLocation = CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Dir", Nothing)) & CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot, Nothing))
                    favLocation = CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Favorites\", "Fav" & CStr(FavoriteIndex) & "_Dir", Nothing)) & CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Favorites\", "Fav" & CStr(FavoriteIndex), Nothing))

                    If fileLocation = favLocation Then
                        FavoriteFlag = 1
                        Exit While
                    End If
                End While
            End If

            ' Only GenericError and LimitReached are reported to the user. Success and
            ' ThrownException show nothing.
            Select Case FavoriteFlag
                Case 0 'Add To Favorite
                    Select Case AddFavorite()
                        Case SetFavoriteFlags.GenericError
                            WS.Wallpaper_Switcher.PresetMode_Text("91", Wallpaper_Switcher.PresetDialogFlags.Ok, "Cannot Save Wallpaper as Favorite.")
                        Case SetFavoriteFlags.LimitReached
                            WS.Wallpaper_Switcher.PresetMode_Text("90", Wallpaper_Switcher.PresetDialogFlags.Ok, "Cannot Save Wallpaper as Favorite, Limit Reached.")
                    End Select

                Case 1 'Remove From Favorite
                    RemoveFavorite(FavoriteIndex)
            End Select

        Catch ex As Exception
            Console.WriteLine(ex.ToString)

        Finally
            IsFavorite()
        End Try
    End Sub

    ''' <summary>
    ''' Result codes of AddFavorite. ThrownException covers any exception caught inside it,
    ''' including a missing Favorites key.
    ''' </summary>
    Private Enum SetFavoriteFlags
        Success = 0
        GenericError = 1
        LimitReached = 2
        ThrownException = 3
    End Enum
    Private Function AddFavorite() As SetFavoriteFlags
        Try
            ' Starts from the key's raw value count. Each favourite writes six values, so once the
            ' count reaches FavRegistryValueCount it is divided down to a favourite count. VB's /
            ' gives a Double, which is rounded to the nearest integer (to even on .5) when stored
            ' back; for example, with a divisor of 6, 60 values give 10. The number after it
            ' becomes the limit candidate.
            Dim favoriteIndex As Integer = Registry.CurrentUser.OpenSubKey("Software\Pelronor\Wallpaper Switcher\Favorites").ValueCount
            Dim currentIndex As Integer

            If favoriteIndex >= FavQuickSelect.FavRegistryValueCount Then favoriteIndex = favoriteIndex / FavQuickSelect.FavRegistryValueCount
            favoriteIndex += 1

            currentIndex = 0
            ' Looks for the first Fav<n>, from 1 up to capacity + 1, that is missing or empty, so
            ' numbers freed by RemoveFavorite are reused. If none up to the capacity is free,
            ' currentIndex exceeds the capacity and the count-based number replaces it.
            While currentIndex <> FavQuickSelect.FavMaxFavoriteCapacity + 1
                currentIndex += 1
                If GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Favorites\", "Fav" & CStr(currentIndex), Nothing) Is Nothing Then Exit While
                If GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Favorites\", "Fav" & CStr(currentIndex), Nothing) = Nothing Then Exit While
            End While
            If currentIndex > FavQuickSelect.FavMaxFavoriteCapacity Then currentIndex = favoriteIndex

            ' The limit check uses the count-based number, not the free number found above; with
            ' the example above, 11 exceeds a capacity of 10. An empty or missing slot directory
            ' or file value gives GenericError.
            If favoriteIndex > FavQuickSelect.FavMaxFavoriteCapacity Then
                Return SetFavoriteFlags.LimitReached
            ElseIf GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Dir", Nothing) = Nothing Or _
             GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot, Nothing) = Nothing Then
                Return SetFavoriteFlags.GenericError
            Else
                ' The key is opened writable and closed at the end of this block. Missing Style
                ' and Solid values are copied as 2 and "0".
                With Registry.CurrentUser.OpenSubKey("Software\Pelronor\Wallpaper Switcher\Favorites", True)
                    .SetValue("Fav" & currentIndex & "_Dir", CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Dir", Nothing)), RegistryValueKind.String)
                    .SetValue("Fav" & currentIndex, CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot, Nothing)), RegistryValueKind.String)
                    .SetValue("Fav" & currentIndex & "_Style", CInt(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Style", 2)), RegistryValueKind.DWord)
                    .SetValue("Fav" & currentIndex & "_Solid", CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Solid", "0")), RegistryValueKind.String)
                    ' A positioned slot stores its BMP as PositionedFav<n>.bmp together with a
                    ' thumbnail rebuilt from the source file, but only when both files exist.
                    ' Otherwise, as for an unpositioned slot, its stored thumbnail bytes are copied,
                    ' so each favourite keeps its six values.
                    If CInt(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Positioned", 0)) = 1 Then
                        Dim favLocation As String = CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Dir", Nothing)) & CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot, Nothing))
                        Dim newFavLocation As String = GetWallpaperLocation(False)
                        If File.Exists(favLocation) AndAlso File.Exists(newFavLocation) Then
                            SetThumbnailRegValue(favLocation, "HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Favorites\", "Fav" & currentIndex & "_Thumb")
                            File.Copy(newFavLocation, WSAppData & "\PositionedFav" & currentIndex & ".bmp", True)
                            .SetValue("Fav" & currentIndex & "_Positioned", 1, RegistryValueKind.DWord)
                        Else
                            .SetValue("Fav" & currentIndex & "_Thumb", CType(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Thumb", Nothing), Byte()), RegistryValueKind.Binary)
                            .SetValue("Fav" & currentIndex & "_Positioned", 0, RegistryValueKind.DWord)
                        End If
                    Else
                        .SetValue("Fav" & currentIndex & "_Thumb", CType(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Thumb", Nothing), Byte()), RegistryValueKind.Binary)
                        .SetValue("Fav" & currentIndex & "_Positioned", 0, RegistryValueKind.DWord)
                    End If
                    .Close()
                End With
            End If

        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Return SetFavoriteFlags.ThrownException
        End Try
        Return SetFavoriteFlags.Success
    End Function
    ''' <summary>
    ''' Deletes each of the six values of favourite &lt;index&gt; only when it is present, because
    ''' RegistryKey.DeleteValue throws for a missing name.
    ''' </summary>
    Friend Sub RemoveFavorite(ByVal index As Integer)
        Try
            With Registry.CurrentUser.OpenSubKey("Software\Pelronor\Wallpaper Switcher\Favorites", True)
                If .GetValue("Fav" & index) IsNot Nothing Then .DeleteValue("Fav" & index)
                If .GetValue("Fav" & index & "_Dir") IsNot Nothing Then .DeleteValue("Fav" & index & "_Dir")
                If .GetValue("Fav" & index & "_Style") IsNot Nothing Then .DeleteValue("Fav" & index & "_Style")
                If .GetValue("Fav" & index & "_Thumb") IsNot Nothing Then .DeleteValue("Fav" & index & "_Thumb")
                If .GetValue("Fav" & index & "_Solid") IsNot Nothing Then .DeleteValue("Fav" & index & "_Solid")
                If .GetValue("Fav" & index & "_Positioned") IsNot Nothing Then .DeleteValue("Fav" & index & "_Positioned")

                ' Deletion of the positioned BMP repeats while the file remains. Failed passes
                ' sleep 1.5 s, then 3 s, then 5 s, and the fourth failed pass logs and stops. That
                ' makes up to four attempts and 9.5 s of sleeping on the calling thread.
                Dim deleteTargetFilePath As String = WSAppData & "\PositionedFav" & index & ".bmp"
                Dim tries As Integer = 0, waitTime As Integer = 1500

                If File.Exists(deleteTargetFilePath) Then
                    While File.Exists(deleteTargetFilePath)
                        File.Delete(deleteTargetFilePath)
                        Select Case tries
                            Case 0
                                waitTime = 1500
                            Case 1
                                waitTime = 3000
                            Case 2
                                waitTime = 5000
                            Case 3
                                Console.WriteLine("Failed to Delete Position Favorite.")
                                Exit While
                        End Select
                        If File.Exists(deleteTargetFilePath) Then
                            tries += 1
                            Threading.Thread.Sleep(waitTime)
                        End If
                    End While
                    Console.WriteLine("Position Fav Delete Tries: " & CStr(tries))
                End If
                .Close()
            End With
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Compares the current slot's full path with each favourite from 1 to the capacity. An empty
    ''' current path never matches, so a vacant slot always shows the Favorite image.
    ''' IMGProperties_Click and the image handlers read the Tag set here.
    ''' </summary>
    Protected Friend Function IsFavorite() As Boolean
        Try
            Dim flag As Boolean = False
            Dim currentLocationValue As String = Nothing
            Dim favoriteLocationValue As String = Nothing

            Dim index As Integer = 0

            While index <> FavQuickSelect.FavMaxFavoriteCapacity
                index += 1
                currentLocationValue = CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Dir", Nothing)) & CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot, Nothing))
                favoriteLocationValue = CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Favorites\", "Fav" & CStr(index) & "_Dir", Nothing)) & CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Favorites", "Fav" & CStr(index), Nothing))

                If currentLocationValue IsNot Nothing AndAlso currentLocationValue <> Nothing AndAlso currentLocationValue = favoriteLocationValue Then
                    flag = True
                    Exit While
                End If
            End While

            If flag Then
                WallpaperFavorite.Image = My.Resources.Normal_Unfavorite
                WallpaperFavorite.Tag = "UnFavorite"
                WallToolTip.SetToolTip(WallpaperFavorite, "Unfavorite Wallpaper")
            Else
                WallpaperFavorite.Image = My.Resources.Normal_Favorite
                WallpaperFavorite.Tag = "Favorite"
                WallToolTip.SetToolTip(WallpaperFavorite, "Favorite Wallpaper")
            End If

            Return flag
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' On a left press, swaps in the pressed image chosen by the sender's Tag in lower case. The
    ''' qsm_closebtn tag changes BackgroundImage instead of Image. A control with no Tag throws and
    ''' the error is only logged.
    ''' </summary>
    Protected Friend Sub IMGProperties_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then
                If TypeOf sender Is PictureBox Then
                    Dim tempCTRL As PictureBox = CType(sender, PictureBox)
                    Select Case tempCTRL.Tag.ToString.ToLower
                        Case "tile"
                            tempCTRL.Image = My.Resources.Press_Tile
                        Case "stretch"
                            tempCTRL.Image = My.Resources.Press_Stretch
                        Case "centre"
                            tempCTRL.Image = My.Resources.Press_Center
                        Case "favorite"
                            tempCTRL.Image = My.Resources.Press_Favorite
                        Case "unfavorite"
                            tempCTRL.Image = My.Resources.Press_Unfavorite
                        Case "options"
                            tempCTRL.Image = My.Resources.Press_Config
                        Case "qsm_closebtn"
                            tempCTRL.BackgroundImage = My.Resources.Close_Arrow_Press
                    End Select
                    tempCTRL = Nothing
                ElseIf TypeOf sender Is Label Then
                    Dim tempCTRL As Label = CType(sender, Label)
                    Select Case tempCTRL.Tag.ToString.ToLower
                        Case "btn"
                            tempCTRL.BackgroundImage = My.Resources.Button_Press
                    End Select
                    tempCTRL = Nothing
                End If
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the normal image for the same tags, undoing MouseDown when the pointer leaves
    ''' before release.
    ''' </summary>
    Protected Friend Sub IMGProperties_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            If TypeOf sender Is PictureBox Then
                Dim tempCTRL As PictureBox = CType(sender, PictureBox)
                Select Case tempCTRL.Tag.ToString.ToLower
                    Case "tile"
                        tempCTRL.Image = My.Resources.Normal_Tile
                    Case "stretch"
                        tempCTRL.Image = My.Resources.Normal_Stretch
                    Case "centre"
                        tempCTRL.Image = My.Resources.Normal_Center
                    Case "favorite"
                        tempCTRL.Image = My.Resources.Normal_Favorite
                    Case "unfavorite"
                        tempCTRL.Image = My.Resources.Normal_Unfavorite
                    Case "options"
                        tempCTRL.Image = My.Resources.Normal_Config
                    Case "qsm_closebtn"
                        tempCTRL.BackgroundImage = My.Resources.Close_Arrow_Normal
                End Select
                tempCTRL = Nothing
            ElseIf TypeOf sender Is System.Windows.Forms.Label Then
                Dim tempCTRL As Label = CType(sender, Label)
                Select Case tempCTRL.Tag.ToString.ToLower
                    Case "btn"
                        tempCTRL.BackgroundImage = My.Resources.Button_Normal
                End Select
                tempCTRL = Nothing
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' For picture boxes this sets the same normal images as MouseLeave. IMGProperties_Click calls
    ''' it to take a button out of its pressed look.
    ''' </summary>
    Protected Friend Sub IMGProperties_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            If TypeOf sender Is PictureBox Then
                Dim tempCTRL As PictureBox = CType(sender, PictureBox)

                Select Case tempCTRL.Tag.ToString.ToLower
                    Case "tile"
                        tempCTRL.Image = My.Resources.Normal_Tile
                    Case "stretch"
                        tempCTRL.Image = My.Resources.Normal_Stretch
                    Case "centre"
                        tempCTRL.Image = My.Resources.Normal_Center
                    Case "favorite"
                        tempCTRL.Image = My.Resources.Normal_Favorite
                    Case "unfavorite"
                        tempCTRL.Image = My.Resources.Normal_Unfavorite
                    Case "options"
                        tempCTRL.Image = My.Resources.Normal_Config
                    Case "qsm_closebtn"
                        tempCTRL.BackgroundImage = My.Resources.Close_Arrow_Hover
                End Select
                tempCTRL = Nothing
            ElseIf TypeOf sender Is Label Then
                Dim tempCTRL As Label = CType(sender, Label)
                Select Case tempCTRL.Tag.ToString.ToLower
                    Case "btn"
                        tempCTRL.Image = My.Resources.Button_Hover
                End Select
                tempCTRL = Nothing
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Acts only on the left button and ignores errors. Style buttons are recognised by Name and
    ''' the favourite button by its exact Tag, which is case-sensitive here, unlike in the image
    ''' handlers.
    ''' </summary>
    Protected Friend Sub IMGProperties_Click(ByVal sender As Object, ByVal e As MouseEventArgs)
        On Error Resume Next
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If TypeOf sender Is PictureBox Then
                Dim tempCTRL As PictureBox = CType(sender, PictureBox)

                IMGProperties_MouseHover(sender, e)

                If tempCTRL.Name.Contains("WallStyle_") Then
                    SetWallStyle(sender, e)
                ElseIf tempCTRL.Tag = "Favorite" Or tempCTRL.Tag = "UnFavorite" Then
                    SetFavorite(sender, e)
                End If
                tempCTRL = Nothing

            ElseIf TypeOf sender Is Label Then
                Dim tempCTRL As Label = CType(sender, Label)
                ' The switch label changes the wallpaper and then returns to its normal
                ' background, replacing the pressed image set on MouseDown.
                If tempCTRL.Tag = "BTN" Then
                    SwitchImage()
                    tempCTRL.BackgroundImage = My.Resources.Button_Normal
                End If
                tempCTRL = Nothing
            End If
        End If
    End Sub

    Protected Friend Sub SwitchBTN_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        SwitchImage()
    End Sub

    ''' <summary>
    ''' Win32 WM_COPYDATA message number, the message through which WndProc receives text commands.
    ''' </summary>
    Const WM_COPYDATA As Integer = &H4A

    ''' <summary>
    ''' Mirrors the native COPYDATASTRUCT field for field. Sequential layout keeps the order and
    ''' sizes that the marshaller reads from lParam.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure CopyData
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    ''' <summary>
    ''' The payload is decoded as UTF-16, so a sender must pass the command as Unicode bytes with
    ''' cbData set to their byte count. A cbData of 0 gives an empty command that matches nothing.
    ''' Every WM_COPYDATA gets a result of 1, known command or not, and all other messages go to the
    ''' base handler.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If m.Msg = WM_COPYDATA Then
            Dim cds As CopyData = CType(m.GetLParam(GetType(CopyData)), CopyData)
            Dim bytes As Byte() = New Byte(cds.cbData - 1) {}
            Marshal.Copy(cds.lpData, bytes, 0, cds.cbData)
            Dim command As String = Encoding.Unicode.GetString(bytes)
            If command = "0a01" Then
                WSFullExit(True)
            ElseIf command = "0a02" Then
                WSFullExit(False)
            ElseIf command = "0a03" Then
                ' DefClose is set first so that FormClosing does not cancel the close that
                ' Application.Restart starts. WSNotification is disposed before that close begins.
                DefClose = True
                WSNotification.Dispose()
                Application.Restart()
            ElseIf command = "0a04" Then
                ' With DefClose False, FormClosing catches this Close and turns it into a call to
                ' Visibility(2) unless Windows is shutting down.
                DefClose = False
                Close()
            ElseIf command = "0a05" Then
            ElseIf command = "0a06" Then
                WSConfig()
            ElseIf command = "0a07" Then
            ElseIf command = "ws0a01" Then 'Switch Wallpaper
                ' SetWallSlot is assigned before SwitchImage runs, so that call sees
                ' WallSlotOptions.Switch.
                SetWallSlot = WallSlotOptions.Switch : SwitchImage()
            ElseIf command = "ws0a02" Then 'Open Wallpaper Browse Dialog
                BrowseWallpaper()
            ElseIf command = "ws0a03" Then 'Apply New Theme Settings
                LoadGuiSettings()
            End If
            m.Result = New IntPtr(1)
        Else
            MyBase.WndProc(m)
        End If
    End Sub
    ''' <summary>
    ''' Applies the same UTF-16 decoding that WndProc uses inline on WM_COPYDATA payloads.
    ''' </summary>
    Private Function UnicodeBytesToString(bytes As Byte()) As String
        Return System.Text.Encoding.Unicode.GetString(bytes)
    End Function
    ''' <summary>
    ''' A left press on either label of a slot starts the press effect on both of that slot's
    ''' labels. Right presses do nothing.
    ''' </summary>
    Protected Friend Sub Control_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Try
                If sender Is WallSlotOneDesc Or sender Is WallSlotOneFile Then
                    WallSlotOneDesc.BeginTextEffectPress()
                    WallSlotOneFile.BeginTextEffectPress()
                ElseIf sender Is WallSlotTwoDesc Or sender Is WallSlotTwoFile Then
                    WallSlotTwoDesc.BeginTextEffectPress()
                    WallSlotTwoFile.BeginTextEffectPress()
                End If
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
        End If
    End Sub

    ''' <summary>
    ''' Ends the press effect on both labels of the released slot, matching Control_MouseDown.
    ''' </summary>
    Protected Friend Sub Control_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Try
                If sender Is WallSlotOneDesc Or sender Is WallSlotOneFile Then
                    WallSlotOneDesc.BeginTextEffectRelease()
                    WallSlotOneFile.BeginTextEffectRelease()
                ElseIf sender Is WallSlotTwoDesc Or sender Is WallSlotTwoFile Then
                    WallSlotTwoDesc.BeginTextEffectRelease()
                    WallSlotTwoFile.BeginTextEffectRelease()
                End If
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
        End If
    End Sub

    ''' <summary>
    ''' Routes clicks by sender identity. Left: the thumbnail opens the file browser, any slot label
    ''' selects that slot, and options opens the menu. Right: the thumbnail only constructs a
    ''' FavQuickSelect, and options opens the menu. Middle on any of these controls opens the
    ''' position dialog for a non-vacant slot.
    ''' </summary>
    Protected Friend Sub Control_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        Try
            Select Case e.Button
                Case Windows.Forms.MouseButtons.Left
                    ' In a single-line If, the statements after the colon belong to the If, so
                    ' Exit Sub runs only when the sender matched.
                    If sender Is ThumbnailImage Then BrowseWallpaper() : Exit Sub
                    If sender Is WallSlotOneDesc Or sender Is WallSlotOneFile Or sender Is WallSlotTwoDesc Or sender Is WallSlotTwoFile Then SetWallpaperSlot(sender, False) : Exit Sub
                    If sender Is WallpaperOptions Then DisplayWOMenu() : Exit Sub
                Case Windows.Forms.MouseButtons.Right
                    If sender Is ThumbnailImage Then Dim tmp As FavQuickSelect = New FavQuickSelect : Exit Sub
                    If sender Is WallpaperOptions Then DisplayWOMenu()
                Case Windows.Forms.MouseButtons.Middle
                    ShowPositionDialog()
            End Select
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' A double-click also raises MouseClick for its first click. On a slot label, that selects the
    ''' slot before BrowseWallpaper(True) opens in the folder of the slot's source and clears its
    ''' position.
    ''' </summary>
    Protected Friend Sub Control_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then
                If sender Is ThumbnailImage Then
                    BrowseWallpaper(True)
                ElseIf sender Is WallSlotOneDesc Or sender Is WallSlotOneFile Or sender Is WallSlotTwoDesc Or sender Is WallSlotTwoFile Then
                    BrowseWallpaper(True)
                End If
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Hovering over any slot label highlights the selected slot, which need not be the hovered
    ''' one. Press effects end on all four labels, the slot is re-read from WallSLC (defaulting to
    ''' "One"), and only that slot's labels fade in; any other slot name fades none in.
    ''' </summary>
    Protected Friend Sub Control_MouseHover(sender As Object, e As System.EventArgs)
        Try
            If sender Is WallSlotOneDesc Or sender Is WallSlotOneFile Or sender Is WallSlotTwoDesc Or sender Is WallSlotTwoFile Then
                WallSlotOneDesc.BeginTextEffectRelease()
                WallSlotOneFile.BeginTextEffectRelease()
                WallSlotTwoDesc.BeginTextEffectRelease()
                WallSlotTwoFile.BeginTextEffectRelease()
                CurrentWallaperSlot = GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "WallSLC", "One").ToString
                Select Case CurrentWallaperSlot.ToLower
                    Case "one"
                        WallSlotOneDesc.BeginFadeEnter()
                        WallSlotOneFile.BeginFadeEnter()
                    Case "two"
                        WallSlotTwoDesc.BeginFadeEnter()
                        WallSlotTwoFile.BeginFadeEnter()
                End Select
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Leaving any slot label ends the press effects and fades out all four labels, whichever slot
    ''' is selected.
    ''' </summary>
    Protected Friend Sub Control_MouseLeave(sender As Object, e As System.EventArgs)
        Try
            If sender Is WallSlotOneDesc Or sender Is WallSlotOneFile Or sender Is WallSlotTwoDesc Or sender Is WallSlotTwoFile Then
                WallSlotOneDesc.BeginTextEffectRelease()
                WallSlotOneFile.BeginTextEffectRelease()
                WallSlotTwoDesc.BeginTextEffectRelease()
                WallSlotTwoFile.BeginTextEffectRelease()
                WallSlotOneDesc.BeginFadeExit()
                WallSlotOneFile.BeginFadeExit()
                WallSlotTwoDesc.BeginFadeExit()
                WallSlotTwoFile.BeginFadeExit()
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

#End Region
#Region "Switcher Functions"
    Public Enum OverrideImmediateSwitch
        DONT_OVERRIDE 'The user's immediate switch setting will be honored for this function call.
        OVERRIDE_FORCE 'Force a SwitchImage call.
        OVERRIDE_SKIP 'Force No SwitchImage Call.
    End Enum
    ''' <summary>
    ''' Returns False at once for an empty path or a missing file. With dialogs allowed and
    ''' ConfigWallpaperPrompts set, an image narrower or shorter than the screen makes the code ask,
    ''' and Cancel returns False; for example, 1280 by 720 on a 1920 by 1080 screen prompts.
    ''' overrideImmediateSwitch then decides whether SwitchImage runs: by the ConfigSwitchOnSelect
    ''' setting, always, or never.
    ''' </summary>
    Protected Friend Function SetWallpaper(wallpaperSlot As Integer, imageLocation As String, Optional supressDialogs As Boolean = False, Optional favoriteLocation As String = Nothing, Optional overrideImmediateSwitch As OverrideImmediateSwitch = OverrideImmediateSwitch.DONT_OVERRIDE) As Boolean
        If imageLocation.IsLogicallyEmpty Then Return False
        If Not File.Exists(imageLocation) Then Return False

        Dim setLocation As String = imageLocation
        If Not favoriteLocation.IsLogicallyEmpty AndAlso File.Exists(favoriteLocation) Then
            setLocation = favoriteLocation
        End If
        ' Sizes are compared against the primary screen only.
        Dim screenSize As Size = Screen.PrimaryScreen.Bounds.Size
        Dim hasUserApprovedLowerDimensions As Boolean = False

        Using selectedWallpaper As Bitmap = Bitmap.FromFile(imageLocation)
            'Prompt The User For What To Do With The Wallpaper.
            If Not supressDialogs AndAlso ConfigWallpaperPrompts Then
                If selectedWallpaper.Height < screenSize.Height Or selectedWallpaper.Width < screenSize.Width Then
                    If WS.Wallpaper_Switcher.PresetMode_Text("The selected wallpaper's dimensions are less than that " & vbCrLf & "of your screen. Would you like to keep your selection?", Wallpaper_Switcher.PresetDialogFlags.OkCancel, Nothing) = DialogResult.OK Then
                        hasUserApprovedLowerDimensions = True
                    Else
                        Return False
                    End If
                Else
                    hasUserApprovedLowerDimensions = True
                End If
            Else
                hasUserApprovedLowerDimensions = True
            End If

            If hasUserApprovedLowerDimensions Then
                Dim wallpaperSlotAlias As String = Nothing
                Select Case wallpaperSlot
                    Case 1
                        wallpaperSlotAlias = "One"
                    Case 2
                        wallpaperSlotAlias = "Two"
                    Case Else
                        wallpaperSlotAlias = "One"
                End Select
                wallpaperSlotAlias = "Wall" & wallpaperSlotAlias

                Select Case overrideImmediateSwitch
                    Case OverrideImmediateSwitch.DONT_OVERRIDE
                        If ConfigSwitchOnSelect(False) Then
                            SwitchImage()
                        End If
                    Case OverrideImmediateSwitch.OVERRIDE_FORCE
                        SwitchImage()
                End Select
            End If
        End Using

        Return False
    End Function
    ''' <summary>
    ''' Shows the wallpaper browser and passes a chosen file to the path overload with its defaults,
    ''' which clear any saved position.
    ''' </summary>
    Protected Friend Function BrowseWallpaper() As Boolean
        Dim fileDialog As OpenFileDialog = Gui.ShowWallpaperBrowser()
        If fileDialog.ShowDialog() = DialogResult.OK Then
            Return BrowseWallpaper(fileDialog.FileName)
        Else
            fileDialog = Nothing
            Return False
        End If
    End Function
    ''' <summary>
    ''' Opens the browser in the folder of the current slot's source file. It falls back to My
    ''' Pictures when the slot is empty or the stored path has no valid directory. AndAlso means the
    ''' file is loaded only after OK.
    ''' </summary>
    Protected Friend Function BrowseWallpaper(ByVal clearPosition As Boolean) As Boolean
        Dim lastFileLocation As String = GetWallpaperLocation(True)
        If lastFileLocation.IsLogicallyEmpty Then
            lastFileLocation = FileIO.SpecialDirectories.MyPictures
        Else
            Try
                lastFileLocation = Path.GetDirectoryName(lastFileLocation)
            Catch ex As Exception
                lastFileLocation = FileIO.SpecialDirectories.MyPictures
            End Try
        End If

        Dim fileDialog As OpenFileDialog = Gui.ShowWallpaperBrowser()
        fileDialog.InitialDirectory = lastFileLocation
        Return fileDialog.ShowDialog() = DialogResult.OK AndAlso BrowseWallpaper(fileDialog.FileName, clearPosition)
    End Function
    ''' <summary>
    ''' Main load path for a slot. It validates the file, exports a BMP copy, records Dir and file
    ''' in the registry, stores and shows the thumbnail, and refreshes the favourite button; it may
    ''' then offer positioning and switch. It works on CurrentWallaperSlot, so the slot must be
    ''' selected first. A missing file or a declined small image reopens the browser, recursing
    ''' until the user cancels or picks an acceptable file.
    ''' </summary>
    Public Function BrowseWallpaper(ByVal imageLocation As String, Optional clearPosition As Boolean = True, Optional ByVal supressDialogs As Boolean = False, Optional ByVal overrideImmediate As OverrideImmediateSwitch = OverrideImmediateSwitch.DONT_OVERRIDE) As Boolean
        Try
            ' Slot paths join Dir and "\" & file; GDI+ under Mono opens only '/' paths. On Windows
            ' this changes nothing.
            imageLocation = imageLocation.Replace("\"c, Path.DirectorySeparatorChar)
            If File.Exists(imageLocation) Then
                Dim screenSize As Size = Screen.PrimaryScreen.Bounds.Size
                Dim keepWallpaper As Boolean = False

                'Check if image is valid, and if the user wants to use the selected image.
                Using img As Image = Image.FromFile(imageLocation)
                    If Not supressDialogs AndAlso ConfigWallpaperPrompts Then
                        ' Either dimension below the screen's triggers the question. Cancel
                        ' reopens the browser rather than returning False.
                        If img.Height < screenSize.Height Or img.Width < screenSize.Width Then
                            If WS.Wallpaper_Switcher.PresetMode_Text("The selected wallpaper's dimensions are less than that " & vbCrLf & "of your screen. Would you like to keep your selection?", Wallpaper_Switcher.PresetDialogFlags.OkCancel, Nothing) = DialogResult.OK Then
                                keepWallpaper = True
                            Else
                                Return BrowseWallpaper()
                            End If
                        Else
                            keepWallpaper = True
                        End If
                    Else
                        keepWallpaper = True
                    End If

                    If keepWallpaper Then
                        ' Only the exact slot names One and Two are accepted. Anything else
                        ' returns False before any registry write.
                        If Regex.IsMatch(CurrentWallaperSlot, "^(One|Two)$") Then
                            'See if the position data is still applicable.
                            If clearPosition Then SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Positioned", 0, RegistryValueKind.DWord)
                            If ThumbnailImage IsNot Nothing Then
                                If CType(ThumbnailImage, PictureBox).Image IsNot Nothing Then CType(ThumbnailImage, PictureBox).Image.Dispose()
                                CType(ThumbnailImage, PictureBox).Image = Nothing
                            End If

                            ' A non-BMP file gets a BMP export. A failed export becomes an
                            ' IOException, so the handler reselects the slot and reports the file
                            ' as in use.
                            If Not Regex.IsMatch(imageLocation, ".bmp$", RegexOptions.IgnoreCase) Then
                                If Not ExportWallpaper(imageLocation) Then
                                    Throw New IOException()
                                End If
                            Else
                                If Not IsWallpaperPositioned() Then
                                    If ThumbnailImage IsNot Nothing Then
                                        If CType(ThumbnailImage, PictureBox).Image IsNot Nothing Then CType(ThumbnailImage, PictureBox).Image.Dispose()
                                    End If
                                    WSDeleteCurrentWall(CurrentWallaperSlot, True)
                                End If
                            End If
                        Else 'Exceptions Encountered; Error Out.
                            Return False
                        End If

                        ' The stored path is rewritten when the slot is not positioned or when
                        ' clearPosition was passed. A positioned slot browsed with clearPosition
                        ' False keeps its previous source path.
                        If Not IsWallpaperPositioned() Or clearPosition Then 'Checks if the user clears the position of a wallpaper.
                            'Set the registry values for the wallpaper;
                            SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot, "\" & Path.GetFileName(imageLocation), RegistryValueKind.String)
                            ' Path.GetDirectoryName drops the trailing separator, and the file
                            ' value above supplies it: "C:\Pics\a.jpg" becomes Dir "C:\Pics" and
                            ' file "\a.jpg".
                            SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Dir", Path.GetDirectoryName(imageLocation), RegistryValueKind.String)
                        End If

                        ' Finds the file label by its Name and shows the stored file value,
                        ' including its leading separator.
                        If Me.Controls.ContainsKey("Wall_" & CurrentWallaperSlot & "_File") Then
                            Me.Controls("Wall_" & CurrentWallaperSlot & "_File").Text = CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot, Nothing))
                        End If
                        ' WallpaperLocationString now holds the slot's BMP path, as
                        ' GetWallpaperLocation(False) returns it.
                        WallpaperLocationString = GetWallpaperLocation()
                        ' The thumbnail shown below is decoded from the bytes stored here, so the
                        ' display matches what SetWallpaperSlot loads later. If storing fails, the
                        ' previously stored bytes are what gets shown.
                        CreateThumbnailBytes(imageLocation)

                        Thread.CurrentThread.Priority = ThreadPriority.Highest
                        If ThumbnailImage IsNot Nothing Then CType(ThumbnailImage, PictureBox).Image = WS.Wallpaper_Switcher.GetImageFromBytes(CType(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Thumb", Nothing), Byte()))
                        Thread.CurrentThread.Priority = ThreadPriority.Normal

                        IsFavorite()

                        'Prompt The User If The Wallpaper Needs To Be Positioned
                        If Not supressDialogs AndAlso ConfigWallpaperPrompts Then
                            If img.Height > screenSize.Height OrElse img.Width > screenSize.Width Then
                                If WS.Wallpaper_Switcher.PresetMode_Text("The selected wallpaper's dimensions are larger than that " & vbCrLf & "of your screen. Would you like to position it?", Wallpaper_Switcher.PresetDialogFlags.OkCancel, Nothing) = DialogResult.OK Then
                                    GuiApi.IsVisible()
                                    If Not Visible Then
                                        Visibility(2)
                                    End If
                                    ShowPositionDialog(False)
                                End If
                            End If
                        End If

                        ' Same switch rule as in SetWallpaper: ConfigSwitchOnSelect decides for
                        ' DONT_OVERRIDE, OVERRIDE_FORCE always switches, and OVERRIDE_SKIP never
                        ' does.
                        Select Case overrideImmediate
                            Case OverrideImmediateSwitch.DONT_OVERRIDE
                                If ConfigSwitchOnSelect(False) Then
                                    SwitchImage()
                                End If
                            Case OverrideImmediateSwitch.OVERRIDE_FORCE
                                SwitchImage()
                        End Select
                        Return True
                    End If
                End Using
            Else
                MessageBox.Show("Wallpaper does not exist in location.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return BrowseWallpaper()
            End If

        Catch ex As IOException
            ' The IOException comes from the failed export above. Reselecting the slot reloads the
            ' thumbnail that was disposed earlier, before the message is shown.
            SetWallpaperSlot(CurrentWallaperSlot)
            MessageBox.Show("The file is in use and cannot be accessed at present. Please close any applications that may be using it and try again.", ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            Console.WriteLine(ex.ToString)

        End Try
        Return False
    End Function
    ''' <summary>
    ''' Case-insensitive. It sets the slot and then delegates with that slot's description label,
    ''' whose Name yields the same slot. Any other string changes nothing.
    ''' </summary>
    Protected Friend Sub SetWallpaperSlot(ByVal wallpaperSlot As String)
        Select Case wallpaperSlot.ToLower
            Case "one"
                CurrentWallaperSlot = "One"
                SetWallpaperSlot(WallSlotOneDesc, False)
            Case "two"
                CurrentWallaperSlot = "Two"
                SetWallpaperSlot(WallSlotTwoDesc, False)
        End Select
    End Sub
    ''' <summary>
    ''' Selects and displays a slot. With load True the slot comes from WallSLC and both slots are
    ''' left faded out; with load False the sender's Name picks the slot and its labels fade in. It
    ''' then refreshes WallpaperLocationString and the thumbnail, saves WallSLC and updates the
    ''' favourite button.
    ''' </summary>
    Protected Friend Sub SetWallpaperSlot(ByVal sender As Object, ByVal load As Boolean)
        Try
            If load Then CurrentWallaperSlot = GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "WallSLC", Nothing).ToString

            ' Toggling twice fades out the other slot and then the current one, leaving
            ' CurrentWallaperSlot as it was. From One it goes to Two, fades Two, returns to One
            ' and fades One.
            If CurrentWallaperSlot = "One" Then CurrentWallaperSlot = "Two" Else CurrentWallaperSlot = "One"
            CObj(Me.Controls.Item("Wall_" & CurrentWallaperSlot & "_Desc")).BeginFadeExit(True)
            CObj(Me.Controls.Item("Wall_" & CurrentWallaperSlot & "_File")).BeginFadeExit(True)

            If CurrentWallaperSlot = "One" Then CurrentWallaperSlot = "Two" Else CurrentWallaperSlot = "One"
            CObj(Me.Controls.Item("Wall_" & CurrentWallaperSlot & "_Desc")).BeginFadeExit(True)
            CObj(Me.Controls.Item("Wall_" & CurrentWallaperSlot & "_File")).BeginFadeExit(True)

            If load = False Then
                If TypeOf sender Is Control Then
                    With CType(sender, Control)
                        ' Characters 5 to 7 of the label name give the slot: "Wall_One_Desc"
                        ' yields "One" and "Wall_Two_File" yields "Two". A control with any other
                        ' name switches to the other slot.
                        If Regex.IsMatch(.Name, "(_Desc$|_File$)") Then
                            CurrentWallaperSlot = .Name.Substring(5, 3)
                        Else
                            If CurrentWallaperSlot = "One" Then CurrentWallaperSlot = "Two" Else CurrentWallaperSlot = "One"
                        End If
                    End With
                    CObj(Me.Controls.Item("Wall_" & CurrentWallaperSlot & "_Desc")).BeginFadeEnter(True)
                    CObj(Me.Controls.Item("Wall_" & CurrentWallaperSlot & "_File")).BeginFadeEnter(True)
                End If
            End If

            WallpaperLocationString = GetWallpaperLocation()

            If CType(ThumbnailImage, PictureBox).Image IsNot Nothing Then
                With CType(ThumbnailImage, PictureBox)
                    .Image.Dispose()
                    .Image = Nothing
                End With
            End If

            Try
                ' An empty byte array is how ClearWallpaperSlot marks a vacant slot, so such a
                ' value shows the vacant image instead of being decoded.
                Dim vacantWallpaperBytes As [Byte]() = New Byte(-1) {}
                If GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Thumb", Nothing) IsNot Nothing AndAlso vacantWallpaperBytes.SequenceEqual(CType(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Thumb", Nothing), Byte())) Then
                    CType(ThumbnailImage, PictureBox).Image = My.Resources.VacantWallpaperSlot002
                    Exit Try
                ElseIf GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Thumb", Nothing) IsNot Nothing Then
                    CType(ThumbnailImage, PictureBox).Image = WS.Wallpaper_Switcher.GetImageFromBytes(CType(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Thumb", Nothing), Byte()))
                Else
                    ' A slot with a path but no thumbnail gets its export and thumbnail rebuilt,
                    ' then is reselected to show them once the thumbnail is stored.
                    If GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot, Nothing) <> Nothing AndAlso GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Dir", Nothing) <> Nothing Then
                        Dim dirValue, wallValue As String
                        dirValue = GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Dir", Nothing).ToString
                        wallValue = GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot, Nothing).ToString
                        ' The leading separator is removed because Path.Combine returns its second
                        ' argument alone when that argument is rooted. "C:\Pics" with "\a.jpg"
                        ' would give "\a.jpg", while "a.jpg" gives "C:\Pics\a.jpg".
                        If wallValue.StartsWith("\") Then wallValue = wallValue.Substring(1, wallValue.Length - 1)
                        Dim imageLocation As String = Path.Combine(dirValue, wallValue)

                        ExportWallpaper(imageLocation)
                        ' The nested call finds the thumbnail just stored and decodes it. When
                        ' storing fails there is no nested call, so an unreadable file cannot
                        ' cause a loop.
                        If CreateThumbnailBytes(imageLocation) Then SetWallpaperSlot(CurrentWallaperSlot)
                    Else
                        CType(ThumbnailImage, PictureBox).Image = My.Resources.VacantWallpaperSlot002
                    End If
                End If
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try

            ' WallSLC is written at once rather than only at close, so Control_MouseHover, which
            ' reads it back, sees the new slot.
            Registry.SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "WallSLC", CurrentWallaperSlot, RegistryValueKind.String)
            IsFavorite()

        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' ClientRectangle starts at 0,0, so the menu opens 5 pixels right of and below the options
    ''' button's top-left corner.
    ''' </summary>
    Private Sub DisplayWOMenu()
        If WOContextMenu IsNot Nothing AndAlso WallpaperOptions IsNot Nothing Then
            Dim menuLocation As New Point(WallpaperOptions.ClientRectangle.Location)
            menuLocation.X += 5
            menuLocation.Y += 5
            WOContextMenu.Show(WallpaperOptions, menuLocation)
        End If
    End Sub

    Private Sub WoContextMenu_Click(sender As Object, e As EventArgs)
        Try
            If sender Is WOPositionMI Then
                ShowPositionDialog()
            ElseIf sender Is WoResetPositionMi Then
                ' Reset reloads the slot's stored source path with clearPosition True and dialogs
                ' suppressed, which zeroes Positioned and rebuilds the slot from its source. It
                ' then switches so the desktop uses the result.
                BrowseWallpaper(GetWallpaperLocation(True), True, True)
                SwitchImage()
            ElseIf sender Is WOSetSolidColorMI Then
                ' The picker is shown once. With ConfigSolidSwitch set, a slot whose _Solid value
                ' is missing or empty gets the picker again, and then the stored colour, or "0"
                ' when missing, is applied to the desktop.
                DesktopColor.DisplaySolidBackgroundColorPicker()
                If ConfigSolidSwitch Then
                    If CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Solid", Nothing)) = Nothing Or IsNothing(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Solid", Nothing)) Then
                        DesktopColor.DisplaySolidBackgroundColorPicker()
                    End If
                    DesktopColor.SetDesktopColor(Color.FromArgb(ColorTranslator.ToOle(Color.FromArgb(DesktopColor.GetRgbColor(CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Solid", "0")))))))
                End If
            ElseIf sender Is WOApplySolidColorMI Then
                ' Apply shows the picker only when the slot has no stored colour, then applies
                ' that colour.
                If CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Solid", Nothing)) = Nothing Or IsNothing(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Solid", Nothing)) Then
                    DesktopColor.DisplaySolidBackgroundColorPicker()
                End If
                DesktopColor.SetDesktopColor(Color.FromArgb(ColorTranslator.ToOle(Color.FromArgb(DesktopColor.GetRgbColor(CStr(GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & CurrentWallaperSlot & "_Solid", "0")))))))
            ElseIf sender Is WoFavoriteLocationsMi Then
                ' The favourite-locations form is filled from its Locations subkey before it is
                ' shown modally, and it is disposed when closed.
                Using frm As New WSFavoriteLocations(Gui.GetDisplayName() & " - Favorite Locations", "Wallpaper", "Software\Pelronor\Wallpaper Switcher\Locations", "wallpaper")
                    Locations.GetFavoriteLocations(frm.LocationSubKey, frm.LocationPrefix, False)
                    frm.ShowDialog()
                End Using
            ElseIf sender Is WOClearMI Then
                Dim shouldVacate As Boolean = False
                ' Vacating asks for confirmation only when ConfigWallpaperPrompts is set.
                ' Otherwise the slot is cleared at once.
                If ConfigWallpaperPrompts Then
                    If WS.Wallpaper_Switcher.PresetMode_Text("Are you sure you want to vacate this Wallpaper Slot?", Wallpaper_Switcher.PresetDialogFlags.OkCancel, Nothing) = DialogResult.OK Then
                        shouldVacate = True
                    End If
                Else
                    shouldVacate = True
                End If
                If shouldVacate Then
                    ClearWallpaperSlot()
                End If
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' With the vacant check on, an empty GetWallpaperLocation result, which equals Nothing here,
    ''' shows nothing. Main is created only when the thumbnail control exists, and thread priority
    ''' is raised for the duration and then restored.
    ''' </summary>
    Private Sub ShowPositionDialog(Optional vacantWallpaperCheck As Boolean = True)
        Thread.CurrentThread.Priority = ThreadPriority.Highest
        Dim result As Boolean = False
        If vacantWallpaperCheck Then
            If GetWallpaperLocation() <> Nothing Then
                result = True
            End If
        Else
            result = True
        End If

        If result Then
            If ThumbnailImage IsNot Nothing Then
                Dim temp As New Main(Nothing)
                temp.positionBalloon.BalloonStartPosition = BalloonPopup.BalloonStartPositionStates.CenterCallingControl
            End If
        End If
        Thread.CurrentThread.Priority = ThreadPriority.Normal
    End Sub

    ''' <summary>
    ''' Clears whichever slot CurrentWallaperSlot names.
    ''' </summary>
    Private Sub ClearWallpaperSlot()
        ClearWallpaperSlot(CurrentWallaperSlot)
    End Sub
    Protected Friend Sub ClearWallpaperSlot(ByVal wallpaperSlot As String)
        Try
            If wallpaperSlot.ToLower = "one" Or wallpaperSlot.ToLower = "two" Then
                ' Taken before any value is emptied, because GetWallpaperLocation reads the slot
                ' values about to be cleared. It tells whether the desktop currently points at
                ' this slot's wallpaper file.
                Dim ClearCurWall As Boolean = GetWallpaperLocation(False) = GetRegistryWallpaperLocation()
                ' The vacant state is an empty path, solid colour "0 0 0", style 1 (Tile, in
                ' SetWallStyle's numbering), an empty thumbnail that SetWallpaperSlot recognises
                ' as vacant, and Positioned 0.
                SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & wallpaperSlot, "", RegistryValueKind.String)
                SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & wallpaperSlot & "_Dir", "", RegistryValueKind.String)
                SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & wallpaperSlot & "_Solid", "0 0 0", RegistryValueKind.String)
                SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & wallpaperSlot & "_Style", 1, RegistryValueKind.DWord)
                SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & wallpaperSlot & "_Thumb", New Byte() {}, RegistryValueKind.Binary)
                SetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher", "Wall" & wallpaperSlot & "_Positioned", 0, RegistryValueKind.DWord)
                If ThumbnailImage IsNot Nothing Then
                    With CType(ThumbnailImage, PictureBox)
                        If .Image IsNot Nothing Then .Image.Dispose()
                        .Image = My.Resources.VacantWallpaperSlot002
                    End With
                End If
                Dim fileLabelName As String = "Wall_" & CurrentWallaperSlot & "_File"
                If Me.Controls(fileLabelName) IsNot Nothing Then Me.Controls(fileLabelName).Text = SwitcherVacantWallSlot

                WSDeleteCurrentWall(CurrentWallaperSlot, True)

                'Edit the Desktop Registry Settings if needed;
                If ClearCurWall Then
                    Dim regKey As Microsoft.Win32.RegistryKey = Registry.CurrentUser.OpenSubKey("Control Panel\Desktop", True)
                    ' The desktop's Wallpaper value is emptied when it was this slot's wallpaper.
                    ' TranscodedImageCache is emptied only when it already exists, so no new value
                    ' is created. If the Desktop key is missing, regKey is Nothing and the handler
                    ' skips the rest of this method.
                    With regKey
                        If Not IsNothing(.GetValue("TranscodedImageCache", Nothing)) Then
                            .SetValue("TranscodedImageCache", New Byte() {}, Microsoft.Win32.RegistryValueKind.Binary)
                        End If
                        .SetValue("Wallpaper", "", RegistryValueKind.String)
                    End With
                    regKey.Close()
                End If

                SetWallpaper(-1, "", True, Nothing)
                ' WallpaperLocationString becomes Nothing, and IsFavorite resets the button
                ' because an empty path never matches a favourite.
                WallpaperLocationString = Nothing
                IsFavorite()
            End If

        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Targets only the current slot's BMP copy. ExportWallpaper calls it before writing a new one.
    ''' </summary>
    Protected Friend Function WSDeleteCurrentWall() As Boolean
        Return WSDeleteCurrentWall(CurrentWallaperSlot, False)
    End Function

    ''' <summary>
    ''' Returns True once the target file is gone or never existed. With deleteJpg True the target
    ''' becomes Current_Wall&lt;slot&gt;.jpg, which gets one silent attempt before the retry loop.
    ''' In the loop, failed passes sleep 500, 1000, 1500 and 2000 ms, and the fifth failed pass
    ''' returns False: at most five attempts and 5 s of sleeping on the calling thread. Exceptions
    ''' from File.Delete are swallowed so the retries continue.
    ''' </summary>
    Protected Friend Function WSDeleteCurrentWall(slot As String, deleteJpg As Boolean) As Boolean
        Try
            Dim currentWallFileLocation As String = WSAppData & "Current_Wall" & slot & ".bmp"
            If deleteJpg Then
                currentWallFileLocation = WSAppData & "Current_Wall" & slot & ".jpg"
                If File.Exists(currentWallFileLocation) Then
                    Try
                        File.Delete(currentWallFileLocation)
                    Catch ex As Exception
                    End Try
                End If
            End If

            If File.Exists(currentWallFileLocation) Then
                Dim i As Integer = 0, waitTime As Integer = 0
                While File.Exists(currentWallFileLocation)
                    Try
                        File.Delete(currentWallFileLocation)
                    Catch ex As Exception
                    End Try

                    If Not File.Exists(currentWallFileLocation) Then Exit While
                    Select Case i
                        Case 0
                            waitTime = 500
                        Case 1
                            waitTime = 1000
                        Case 2
                            waitTime = 1500
                        Case 3
                            waitTime = 2000
                        Case 4
                            Return False
                    End Select
                    i += 1
                    Thread.Sleep(waitTime)
                End While
                Console.WriteLine("Delete Old Current Iteration Count: " & CStr(i))
            End If
            Return True

        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the first dropped file is used, and its lower-cased extension must be bmp, gif, jpeg,
    ''' jpg, png or tif, so a .tiff file is ignored. BrowseWallpaper runs with its defaults,
    ''' clearing the position and allowing dialogs, and SwitchImage follows.
    ''' </summary>
    Private Sub Switcher_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        Dim ImagePaths As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
        Dim filepath As String = ImagePaths(0)
        If Regex.IsMatch(Path.GetExtension(filepath).ToLower, ".(bmp|gif|jpeg|jpg|png|tif)$") Then
            BrowseWallpaper(filepath)
            SwitchImage()
        End If
    End Sub

    ''' <summary>
    ''' Only file drops get the Copy effect. Other data leaves the effect at None, so DragDrop is
    ''' not raised for it.
    ''' </summary>
    Private Sub Switcher_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        End If
    End Sub

#End Region

End Class
