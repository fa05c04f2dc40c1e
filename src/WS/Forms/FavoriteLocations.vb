' Shows a dialog listing favorite folder locations kept under a given sub key and prefix, and lets
' the user add, remove, open and enable or disable them, reloading the list through Locations
' after each stored change. The constructor builds the form and all controls in code, assigns
' title, header, sub key and prefix, and only then loads the list, because loading reads
' LocationSubKey and LocationPrefix. Buttons, context menu items and list mouse events all funnel
' into the same few methods, which identify a location by the string in its item's Tag. A
' location's enabled state is shown both by its check box and by its fore color.
Imports System.IO

Imports WallpaperSwitcher.My.Resources

Imports Pelronor.Common
Imports Pelronor.Common.ListViewColumnSorter

Imports WallpaperSwitcher.FolderSelect
Imports WallpaperSwitcher.NativeControls

Imports WallpaperSwitcher.WS.Api

Namespace WS.Forms

Partial Public Class FavoriteLocations
    Inherits Form

    ''' <summary>
    ''' The "${header}" placeholder is replaced by GetFullHeader; for example a header of
    ''' "Wallpaper" yields "Favorite Wallpaper Locations".
    ''' </summary>
    Const HeaderString As String = "Favorite ${header} Locations"

    Public Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            ' Values for which IsLogicallyEmpty is true are ignored, so the title keeps whatever
            ' it held before, which is Nothing until a first accepted assignment.
            If Not value.IsLogicallyEmpty Then _title = value
        End Set
    End Property
    Public Property Header() As String
        Get
            Return _header
        End Get
        Set(ByVal value As String)
            ' Setting Header also rewrites, resizes and recenters HeaderLabel, so it needs
            ' InitiateControls to have created the label first; the constructor keeps that order.
            _header = value
            With HeaderLabel
                .Text = GetFullHeader()
                .Size = TextRenderer.MeasureText(.Text, .Font)
                ' Centers the label at Y = 10. With a client width of 565 and a text width of 300,
                ' CInt(282.5) rounds to even and gives 282, so X = 282 - 150 = 132.
                .Location = New Point(CInt(MyBase.ClientSize.Width / 2) - CInt(.Size.Width / 2), 10)
            End With
        End Set
    End Property
    Public Property LocationSubKey() As String
        Get
            Return _locationSubKey
        End Get
        Set(ByVal value As String)
            _locationSubKey = value
        End Set
    End Property
    Public Property LocationPrefix() As String
        Get
            Return _locationPrefix
        End Get
        Set(ByVal value As String)
            _locationPrefix = value
        End Set
    End Property

    Public Sub New( _
     ByVal title As String, ByVal header As String, _
     ByVal locationSubKey As String, ByVal prefix As String)

        ' This changes the priority of the thread running the constructor, not just of this form,
        ' and the setting outlives the form.
        Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.AboveNormal
        ' OrElse skips building controls when the form setup failed; on either failure the form is
        ' closed and title, header, sub key and prefix stay unset.
        If Not Me.InitiateSelf() OrElse Not Me.InitiateControls Then
            Me.Close()
        Else
            Me.Title = title
            Me.Text = Me.Title
            Me.Header = header
            Me.LocationSubKey = locationSubKey
            Me.LocationPrefix = prefix
            ' Must run after LocationSubKey and LocationPrefix are assigned, since the list is
            ' read from storage using them.
            Me.LoadFavoriteLocations(Me.LocationSubKey, Me.LocationPrefix)
        End If
    End Sub

    ''' <summary>
    ''' Applies double-buffered painting and fixed window chrome; any exception makes it return
    ''' False, which the constructor treats as a reason to close. Title is still Nothing here, so
    ''' the caption is assigned again in the constructor.
    ''' </summary>
    Private Function InitiateSelf() As Boolean
        Try
            Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or _
                ControlStyles.ResizeRedraw Or _
                ControlStyles.AllPaintingInWmPaint, True)
            With Me
                .BackColor = Color.WhiteSmoke
                .ClientSize = New Size(565, 405)
                .Icon = Switcher.Icon
                .MinimumSize = New Size(575, 350)
                .MaximizeBox = False
                .MinimizeBox = False
                .ShowInTaskbar = False
                .StartPosition = FormStartPosition.CenterScreen
                .Text = Me.Title
                AddHandler .Paint, AddressOf Me_Paint
                AddHandler .Resize, Sub() Me_Resize
            End With
            Return True
        Catch ex As Exception : End Try
        Return False
    End Function
    ''' <summary>
    ''' Creates every control, wires its events, and places it from the client size and the
    ''' InitialMarginX/InitialMarginY constants. Returns False if any step throws.
    ''' </summary>
    Private Function InitiateControls() As Boolean
        Try
            'Initiate the ManagementMenu along with its menu items and settings
            Me.ManagementMenu = New Windows.Forms.ContextMenu()
            Me.ManageAddMi = New Windows.Forms.MenuItem()
            Me.ManageRemoveMi = New Windows.Forms.MenuItem()
            Me.ManageEnabledStateMi = New Windows.Forms.MenuItem()
            Me.ManageOpenMi = New Windows.Forms.MenuItem()

            'Define all the controls
            Me.HeaderLabel = New System.Windows.Forms.Label()
            Me.MainListView = New NativeListView()
            Me.TitleHeader = New System.Windows.Forms.ColumnHeader()
            Me.PathHeader = New System.Windows.Forms.ColumnHeader()
            Me.ManagementButtonsLayout = New DoubleBufferedTableLayout()
            Me.DialogButtonsLayout = New DoubleBufferedTableLayout()
            Me.CloseButton = New System.Windows.Forms.Button()
            Me.AddLocationButton = New System.Windows.Forms.Button()
            Me.RemoveLocationButton = New System.Windows.Forms.Button()
            Me.OpenLocationButton = New System.Windows.Forms.Button()

            'Some temp variables for calculations
            Dim tmpTotalHeight As Integer
            Dim tmpAreaSize As Size, tmpAreaLocation As Point
            Dim tmpTotalWidth As Integer
            Dim tmpButtonArrangeMarginX As Integer

            Me.Controls.AddRange(New Control() {Me.HeaderLabel, Me.MainListView, Me.ManagementButtonsLayout, Me.DialogButtonsLayout})

            ' With the 565 x 405 client size set in InitiateSelf, the list area is 565 - 30 - 2 =
            ' 533 wide and 405 - 125 - 2 = 278 high, placed at (16, 59).
            tmpAreaSize = New Size(Me.ClientSize.Width - InitialMarginX * 2 - 2, _
                Me.ClientSize.Height - (InitialMarginY + 65) - 2)
            tmpAreaLocation = New Point(16, InitialMarginY - 1)

            ' Bottom edge of the list area, 59 + 278 = 337 in the example; both button rows are
            ' placed one InitialMarginX (15) below it, at Y = 352.
            tmpTotalHeight = tmpAreaLocation.Y + tmpAreaSize.Height
            tmpButtonArrangeMarginX = InitialMarginX

            With Me.ManageAddMi
                .Text = " Add..."
                AddHandler .Click, AddressOf MenuItem_Click
            End With
            With Me.ManageRemoveMi
                .Text = " Remove"
                AddHandler .Click, AddressOf MenuItem_Click
            End With
            With Me.ManageEnabledStateMi
                .Text = " Disable"
                AddHandler .Click, AddressOf MenuItem_Click
            End With
            With Me.ManageOpenMi
                .Text = " Open..."
                AddHandler .Click, AddressOf MenuItem_Click
            End With

            With Me.ManagementMenu
                ' The disabled "Manage" entry is a caption and must stay at index 0, because
                ' ContextMenu_Popup skips the item at that index when toggling enabled states.
                .MenuItems.AddRange(New MenuItem() _
                    {New MenuItem("Manage") With {.Enabled = False}, _
                     New Windows.Forms.MenuItem("-"), _
                     Me.ManageAddMi, Me.ManageRemoveMi, _
                     New Windows.Forms.MenuItem("-"), _
                     Me.ManageEnabledStateMi, _
                     New Windows.Forms.MenuItem("-"), _
                     Me.ManageOpenMi})
                AddHandler .Popup, AddressOf ContextMenu_Popup
            End With

            With Me.HeaderLabel
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
                .BackColor = Color.Transparent
                .ForeColor = Color.DimGray
                .Text = "Favorite Locations"
                .Font = New Font(SystemFonts.IconTitleFont.FontFamily.Name, 16, FontStyle.Regular)
                .TextAlign = ContentAlignment.MiddleCenter
            End With
            With Me.MainListView
                .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
                .BorderStyle = BorderStyle.None
                ' Each check box mirrors whether that location is enabled; toggling it raises
                ' ItemCheck, handled by Control_ListViewItemChecked.
                .CheckBoxes = True
                .Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.TitleHeader, Me.PathHeader})
                .FullRowSelect = True
                .HeaderStyle = ColumnHeaderStyle.Nonclickable
                .Location = tmpAreaLocation
                .MultiSelect = False
                .Size = tmpAreaSize
                ' Ascending sorting orders rows by item text, which is the first column, the
                ' favorite name.
                .Sorting = SortOrder.Ascending
                .View = View.Details
                .ContextMenu = Me.ManagementMenu
                AddHandler .ItemSelectionChanged, AddressOf Control_ListViewItemSelectionChanged
                AddHandler .ItemCheck, AddressOf Control_ListViewItemChecked
                ' The MouseDown handler only sets _continueDoubleClick on the second click of a
                ' double-click on empty space; the MouseUp lambda below then opens the add dialog,
                ' so the dialog appears after the button is released.
                AddHandler .MouseDown, AddressOf Control_MouseDoubleClick
                AddHandler .MouseUp, Sub(sender, e)
                                         If Me._continueDoubleClick Then
                                             ' The flag is cleared before opening the dialog so
                                             ' that one double-click triggers at most one add.
                                             Me._continueDoubleClick = False
                                             Me.AddFavoriteLocation()
                                         End If
                                     End Sub
            End With
            With Me.TitleHeader
                .Text = "Favorite Name"
                ' ListView is already set because the column was added to MainListView above.
                ' Widths split the list's client width 35/65 minus 15 each; a client width of 533
                ' would give about 172 and 331.
                If Not .ListView Is Nothing Then .Width = CInt(.ListView.ClientSize.Width * 0.35 - 15)
            End With
            With Me.PathHeader
                .Text = "Path"
                If Not .ListView Is Nothing Then .Width = CInt(.ListView.ClientSize.Width * 0.65 - 15)
            End With
            With Me.CloseButton
                .Text = "Close"
                ' Its OK dialog result lets the button close the form when it is shown modally.
                .DialogResult = DialogResult.OK
                .UseVisualStyleBackColor = True
            End With
            With Me.DialogButtonsLayout
                .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom
                .BackColor = Color.Transparent
                .AutoSize = True
                .ColumnCount = 1
                .RowCount = 1
                .Size = New Size(Me.CloseButton.Width + .Margin.Horizontal, Me.CloseButton.Height + .Margin.Vertical)
                .Controls.AddRange(New Control() {Me.CloseButton})
                ' Right-aligns the close button's layout one margin from the right edge and places
                ' it at the same Y as the management buttons (352 in the example).
                .Location = New Point(Me.ClientSize.Width - tmpButtonArrangeMarginX + .Margin.Right - .Size.Width + 1, tmpTotalHeight + tmpButtonArrangeMarginX)
            End With
            With Me.AddLocationButton
                .Text = "Add"
                .UseVisualStyleBackColor = True
                AddHandler .MouseClick, AddressOf Control_MouseClick
            End With
            With Me.RemoveLocationButton
                .Text = "Remove"
                .UseVisualStyleBackColor = True
                AddHandler .MouseClick, AddressOf Control_MouseClick
            End With
            With Me.OpenLocationButton
                .Text = "Open"
                .UseVisualStyleBackColor = True
                AddHandler .MouseClick, AddressOf Control_MouseClick
            End With
            With Me.ManagementButtonsLayout
                .Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
                .BackColor = Color.Transparent
                .Controls.AddRange(New Control() {Me.AddLocationButton, Me.RemoveLocationButton, Me.OpenLocationButton})
                .ColumnCount = 3
                .RowCount = 1
                tmpTotalWidth = 0
                For Each tmpControl As Control In .Controls
                    ' The width adds each button's width plus the layout panel's own horizontal
                    ' margin once per button, not the buttons' margins.
                    tmpTotalWidth += tmpControl.Width + .Margin.Horizontal
                Next
                .Size = New Size(tmpTotalWidth, Me.AddLocationButton.Height + .Margin.Vertical)
                .Location = New Point(tmpButtonArrangeMarginX - .Margin.Left - 1, tmpTotalHeight + tmpButtonArrangeMarginX)
            End With

            ' Remove and Open start disabled and are enabled only while a list item is selected;
            ' Add stays available at all times.
            Me.ManagementOptionsEnabledState(False)

            Return True
        Catch ex As Exception : End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns True only when the user picked a folder, it was stored and the list reloaded; a
    ''' cancelled dialog or any exception gives False.
    ''' </summary>
    Public Function AddFavoriteLocation() As Boolean
        Try
            Using locationDialog As New FolderSelectDialog()
                ' The dialog title includes the current header, e.g. "... - Add Wallpaper
                ' Location".
                locationDialog.Title = Api.Gui.GetDisplayName() & " - Add " & Me.Header & " Location"
                locationDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                If locationDialog.ShowDialog(Me.Handle) Then
                    Dim locationPath As String = locationDialog.SelectedPath
                    ' A path with no separator ("\" on Windows, "/" under Mono) is dropped and the
                    ' method returns False. Otherwise the stored value is "name|path", where name is
                    ' the last path segment. For example, "C:\Pictures\Walls" becomes
                    ' "Walls|C:\Pictures\Walls", and a drive root "D:\" becomes "|D:\" with an
                    ' empty name.
                    If locationPath.Contains(Path.DirectorySeparatorChar) Then
                        locationPath = String.Concat(locationPath.Substring(locationPath.LastIndexOf(Path.DirectorySeparatorChar) + 1), _
                                                     "|", locationPath)
                        ' AndAlso means the list is reloaded only after the store call reports
                        ' success.
                        If Locations.SetFavoriteLocation(Me.LocationSubKey, Me.LocationPrefix, locationPath) _
                         AndAlso Me.LoadFavoriteLocations(Me.LocationSubKey, Me.LocationPrefix) Then Return True
                    End If
                End If
            End Using
        Catch ex As Exception : End Try
        Return False
    End Function
    ''' <summary>
    ''' key is the item's Tag string. Without a prompt, removal goes ahead directly. The return
    ''' value reports that removal was confirmed, and the list is reloaded only when
    ''' Locations.Remove reports success.
    ''' </summary>
    Public Function RemoveFavoriteLocation(ByVal key As String, Optional _
     ByVal prompt As Boolean = True) As Boolean
        Try
            Dim shouldRemove As Boolean = False
            If prompt Then
                Dim promptResult As DialogResult = _
                    MessageBox.Show("Are you sure you want to remove this favorite location?", _
                    Api.Gui.GetDisplayName, MessageBoxButtons.YesNo, _
                    MessageBoxIcon.Warning)
                ' Any answer other than Yes leaves shouldRemove False, so the method returns False
                ' and nothing is removed.
                If promptResult = DialogResult.Yes Then shouldRemove = True
            Else
                shouldRemove = True
            End If
            If shouldRemove Then
                If Locations.Remove(Me.LocationSubKey, key) Then Me.LoadFavoriteLocations()
                Return True
            End If
        Catch ex As Exception : End Try
        Return False
    End Function
    ''' <summary>
    ''' Reloads using the sub key and prefix already held by the form.
    ''' </summary>
    Public Function LoadFavoriteLocations() As Boolean
        Return LoadFavoriteLocations(Me.LocationSubKey, Me.LocationPrefix)
    End Function
    Public Function LoadFavoriteLocations( _
     ByVal registryKeyName As String, ByVal prefix As String) As Boolean
        ' DirectCast requires NativeListView to derive from ListView; the loading itself fills the
        ' list view passed in.
        Return Locations.LoadFavoriteLocations( _
            DirectCast(Me.MainListView, ListView), registryKeyName, prefix)
    End Function
    ''' <summary>
    ''' Updates one item's color, optionally its check box, and stores the new state under the
    ''' item's Tag. Nothing happens for a null item.
    ''' </summary>
    Public Sub SetLocationEnabledState(ByVal item As ListViewItem, _
     ByVal state As Boolean, Optional ByVal setCheckedState As Boolean = False)
        If Not item Is Nothing Then
            With item
                Dim keyName As String = CStr(.Tag)
                If state Then
                    .ForeColor = Locations.EnabledColor
                    ' Setting Checked raises ItemCheck, whose handler calls this method again with
                    ' the same state, so the color and stored value are simply written a second
                    ' time.
                    If setCheckedState Then .Checked = True
                Else
                    .ForeColor = Locations.DisabledColor
                    If setCheckedState Then .Checked = False
                End If
                Locations.SetEnabledState(Me.LocationSubKey, keyName, state)
            End With
        End If
    End Sub
    ''' <summary>
    ''' Opens the selected item's path, taken from SubItems(1), the Path column. With no items or no
    ''' selection it does nothing.
    ''' </summary>
    Public Sub OpenFavoriteLocation()
        If Not Me.MainListView Is Nothing AndAlso _
         Not Me.MainListView.Items.Count = 0 AndAlso _
         Not Me.MainListView.SelectedItems.Count = 0 Then
            Dim locationStr As String = _
                Me.MainListView.SelectedItems(0).SubItems(1).Text
            Me.OpenFavoriteLocation(locationStr)
        End If
    End Sub
    Public Sub OpenFavoriteLocation(ByVal location As String)
        ' Only existing directories are passed to Process.Start, which opens them through the
        ' shell; any exception is discarded.
        Try : If Directory.Exists(location) Then Process.Start(location)
        Catch ex As Exception : End Try
    End Sub
    ''' <summary>
    ''' Only Remove and Open follow the selection; Add is left unchanged.
    ''' </summary>
    Public Sub ManagementOptionsEnabledState(ByVal state As Boolean)
        Me.RemoveLocationButton.Enabled = state
        Me.OpenLocationButton.Enabled = state
    End Sub

    Public Function GetFullHeader() As String
        Return Me.GetFullHeader(Me.Header)
    End Function
    Public Function GetFullHeader(ByVal header As String) As String
        Return HeaderString.Replace("${header}", header)
    End Function

    ''' <summary>
    ''' Dispatches by reference identity on the menu item, so these four fields must hold the same
    ''' instances that were added to ManagementMenu.
    ''' </summary>
    Public Sub MenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        If TypeOf sender Is MenuItem Then
            If Object.ReferenceEquals(sender, Me.ManageAddMi) Then
                Me.AddFavoriteLocation()
            ElseIf Object.ReferenceEquals(sender, Me.ManageRemoveMi) Then
                If Me.MainListView.SelectedItems.Count > 0 Then _
                    Me.RemoveFavoriteLocation(CStr( _
                        Me.MainListView.SelectedItems(0).Tag))
            ElseIf Object.ReferenceEquals(sender, Me.ManageEnabledStateMi) Then
                ' Flips the selected item's state to the opposite of its check box and updates the
                ' box too.
                Me.SetLocationEnabledState(Me.MainListView.SelectedItems(0), _
                    Not Me.MainListView.SelectedItems(0).Checked, True)
            ElseIf Object.ReferenceEquals(sender, Me.ManageOpenMi) Then
                Me.OpenFavoriteLocation()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs just before the menu shows. The toggle item reads " Disable" for a checked item and "
    ''' Enable" for an unchecked one.
    ''' </summary>
    Public Sub ContextMenu_Popup(ByVal sender As Object, ByVal e As EventArgs)
        Dim tmpIsEnabled As Boolean = False
        Me.ManageEnabledStateMi.Text = " Disable"
        If Not Me.MainListView Is Nothing AndAlso _
         Not Me.MainListView.Items.Count = 0 And _
         Not Me.MainListView.SelectedItems.Count = 0 Then
            tmpIsEnabled = True
            If Me.MainListView.SelectedItems(0).Checked Then
                Me.ManageEnabledStateMi.Text = " Disable"
            Else
                Me.ManageEnabledStateMi.Text = " Enable"
            End If
        Else
            tmpIsEnabled = False
        End If
        ' Every entry except Add and the caption at index 0, separators included, is enabled only
        ' when an item is selected.
        For Each tmpMenuItem As MenuItem In Me.ManagementMenu.MenuItems
            If Not Object.ReferenceEquals(tmpMenuItem, Me.ManageAddMi) AndAlso _
              Not Object.ReferenceEquals(tmpMenuItem, Me.ManagementMenu.MenuItems(0)) _
             Then tmpMenuItem.Enabled = tmpIsEnabled
        Next
    End Sub
    ''' <summary>
    ''' Buttons react only to left clicks, and dispatch by reference identity like MenuItem_Click.
    ''' </summary>
    Public Sub Control_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            If Object.ReferenceEquals(sender, Me.AddLocationButton) Then
                Me.AddFavoriteLocation()
            ElseIf Object.ReferenceEquals(sender, Me.RemoveLocationButton) Then
                If Me.MainListView.SelectedItems.Count > 0 Then _
                    Me.RemoveFavoriteLocation(CStr( _
                        Me.MainListView.SelectedItems(0).Tag))
            ElseIf Object.ReferenceEquals(sender, Me.OpenLocationButton) Then
                Me.OpenFavoriteLocation()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Requires an empty selection: the first click of a double-click on a row selects it, so only
    ''' a double-click on empty list space sets the flag.
    ''' </summary>
    Public Sub Control_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Clicks = 2 AndAlso e.Button = Windows.Forms.MouseButtons.Left AndAlso _
        Object.ReferenceEquals(sender, Me.MainListView) AndAlso _
        Me.MainListView.SelectedItems.Count = 0 Then _
            Me._continueDoubleClick = True
    End Sub
    Public Sub Control_ListViewItemSelectionChanged(ByVal sender As Object, ByVal e As ListViewItemSelectionChangedEventArgs)
        If TypeOf sender Is ListView Then
            ' With MultiSelect off, moving the selection raises this first for the old item
            ' (False) and then for the new one (True), so the buttons end up enabled.
            Me.ManagementOptionsEnabledState(e.IsSelected)
        End If
    End Sub
    Public Sub Control_ListViewItemChecked(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
        'Retrieve the item and the previous/new checkstates
        Dim selectedItem As ListViewItem = Me.MainListView.Items(e.Index)
        ' ItemCheck is raised before the check changes, so the new state is the inverse of the
        ' item's current Checked value.
        Dim newState As Boolean = Not selectedItem.Checked
        ' setCheckedState is left False because the check box is already changing; setting Checked
        ' here would raise ItemCheck again.
        SetLocationEnabledState(Me.MainListView.Items(e.Index), newState)
    End Sub

    'Defined properties
    Private _title As String, _
    _header As String, _
    _locationSubKey As String, _
    _locationPrefix As String

    'Control variables
    Private HeaderLabel As Windows.Forms.Label, _
    MainListView As NativeControls.NativeListView, _
    TitleHeader As Windows.Forms.ColumnHeader, _
    PathHeader As Windows.Forms.ColumnHeader, _
    DialogButtonsLayout As DoubleBufferedTableLayout, _
    ManagementButtonsLayout As DoubleBufferedTableLayout, _
    Accept As Windows.Forms.Button, Apply As Windows.Forms.Button, _
    CloseButton As Windows.Forms.Button, _
    AddLocationButton As Windows.Forms.Button, _
    RemoveLocationButton As Windows.Forms.Button, _
    OpenLocationButton As Button, _
    ManagementMenu As Windows.Forms.ContextMenu, _
    ManageAddMi As Windows.Forms.MenuItem, _
    ManageRemoveMi As Windows.Forms.MenuItem, _
    ManageEnabledStateMi As Windows.Forms.MenuItem, _
    ManageOpenMi As Windows.Forms.MenuItem

    'Private variables
    Private Const InitialMarginX As Integer = 15, InitialMarginY As Integer = 60
    ''' <summary>
    ''' Set on MouseDown of a qualifying double-click and consumed on the next MouseUp of the list
    ''' view.
    ''' </summary>
    Private _continueDoubleClick As Boolean = False
    Private BackgroundFillBrush As Brush, BackgroundFillColor2 As Color = Color.FromArgb(255, 235, 235, 235), _
    MainListBackgroundRectangle As Rectangle

End Class

''' <summary>
''' Derived form that passes all four constructor arguments unchanged to FavoriteLocations.
''' </summary>
Public Class WSFavoriteLocations
    Inherits FavoriteLocations
    Public Sub New(ByVal title As String, ByVal header As String, _
     ByVal locationSubKey As String, ByVal locationPrefix As String)
        MyBase.New(title, header, locationSubKey, locationPrefix)
    End Sub

End Class

End Namespace
