' Runs the wallpaper switcher as a tray-resident application context. On construction it first
' checks that three external components exist and are new enough, and ends the process if one
' fails. It then loads or seeds settings in the current user's registry, ensures an app-data
' folder, builds the tray icon and, if configured, switches the wallpaper at once. A 50 ms timer
' and the system double-click time separate tray single clicks from double clicks: a double click
' toggles the slot and applies it, and a single click activates or shows the window. Shared fields
' hold configuration that LoadRegistrySettings fills once and the other members read. The exit
' paths save the slot, the window position and the visibility before disposing the tray icon.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.IO
Imports System.Text
Imports System.Reflection

Namespace WS
''' <summary>
''' Used as the ApplicationContext, so the message loop is tied to this context and its tray icon
''' rather than to a form. The window is reached through the My.Forms default instance Switcher.
''' </summary>
Friend Class Startup
    Inherits ApplicationContext

    ''' <summary>
    ''' Win32 SystemParametersInfo action codes. SetWallpaper passes SPI_SETDESKWALLPAPER with a
    ''' file path as lpvParam.
    ''' </summary>
    Public Const SPI_SETDESKWALLPAPER As UInteger = 20
    Public Const SPI_GETDESKWALLPAPER As UInteger = 73
    ''' <summary>
    ''' These flags are combined with Or, giving 3 when both are set. Flag 1 writes the setting to
    ''' the user profile, and flag 2 also broadcasts the settings change to other windows.
    ''' </summary>
    Public Const SPIF_UPDATEINIFILE As UInteger = &H1
    Public Const SPIF_SENDWININICHANGE As UInteger = &H2

    ''' <summary>
    ''' Auto marshals lpvParam in the platform's native character set. The call returns nonzero on
    ''' success and zero on failure, and SetWallpaper tests for that zero.
    ''' </summary>
    Declare Auto Function SystemParametersInfo Lib "user32" Alias "SystemParametersInfo" (ByVal uAction As Integer, ByVal uParam As Integer, ByVal lpvParam As String, ByVal fuWinIni As Integer) As Integer
    ''' <summary>
    ''' Returns the user's double-click time in milliseconds. The constructor reads it once into
    ''' doubleClickInterval.
    ''' </summary>
    Protected Friend Declare Function GetDoubleClickTime Lib "user32.dll" () As UInteger

    ''' <summary>
    ''' The single tray icon shared by every member. It is disposed on ThreadExit, on restart and on
    ''' each exit path.
    ''' </summary>
    Protected Friend Shared WithEvents WSNotification As New NotifyIcon

    ''' <summary>
    ''' Hive-rooted names for Registry.GetValue and SetValue. The Hkcu* constants below are the same
    ''' paths relative to Registry.CurrentUser, for OpenSubKey and CreateSubKey.
    ''' </summary>
    Protected Friend Const RegSTR As String = "HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher"
    Protected Friend Const ConfigRegSTR As String = "HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Config\"
    Protected Friend Const FavRegSTR As String = "HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Favorites\"
    ''' <summary>
    ''' This is read during type initialisation, before the constructor runs. GetValue returns the
    ''' default only when the key exists and the value is missing, and returns Nothing when the key
    ''' itself is missing, which CriticalComponentSearch covers. Callers append file names directly,
    ''' so the stored path must end with a separator.
    ''' </summary>
    Protected Friend Shared CoreSTR As Object = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "CoreSTR", "C:\Program Files\Pelronor\Launcher\")
    Protected Friend Shared InstallSTR As Object = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "InstallSTR", "C:\Program Files\Pelronor\")
    ''' <summary>
    ''' Built with '\'; the separators become the system's, since GDI+ under Mono saves and opens
    ''' only '/' paths. On Windows this changes nothing.
    ''' </summary>
    Protected Friend Shared WSAppData As Object = (Registry.GetValue("HKEY_CURRENT_USER\Volatile Environment", "APPDATA", Nothing) + "\Pelronor\" + Application.ProductName + "\").Replace("\"c, Path.DirectorySeparatorChar)
    Protected Friend Const HkcuRegSTR As String = "Software\Pelronor\Wallpaper Switcher"
    Protected Friend Const HkcuConfigRegSTR As String = "Software\Pelronor\Wallpaper Switcher\Config"
    Protected Friend Const HkcuFavRegSTR As String = "Software\Pelronor\Wallpaper Switcher\Favorites"
    Protected Friend Const HkcuLocationsRegSTR As String = "Software\Pelronor\Wallpaper Switcher\Locations"

    ''' <summary>
    ''' Becomes True once the window has been shown or created, so ShownSub does its
    ''' create-while-hidden step only once.
    ''' </summary>
    Protected Friend Shared Shown As Boolean = False

    ''' <summary>
    ''' This is an instance field, not Shared, because EngageContextMenu binds to its Popup event
    ''' with Handles.
    ''' </summary>
    Protected Friend WithEvents WSContextMenu As New ContextMenu With {.Name = "WS_ContextMenu"}
    ''' <summary>
    ''' The menu items are created empty here and given text, names and handlers on the first popup.
    ''' </summary>
    Protected Friend Shared WSRestartMI As New MenuItem
    Protected Friend Shared WSRestartSepMI As New MenuItem
    Protected Friend Shared WSShowMI As New MenuItem
    Protected Friend Shared WsBrowseMi As New MenuItem
    Protected Friend Shared WSHelpCentreMI As New MenuItem
    Protected Friend Shared WSConfigMI As New MenuItem
    Protected Friend Shared WSLauncherMI As New MenuItem
    Protected Friend Shared WSPelronorOnlineFacebookMI As New MenuItem
    Protected Friend Shared WSPelronorOnlineTwitterMI As New MenuItem
    Protected Friend Shared WSPelronorOnlineEvrnetworkMI As New MenuItem
    Protected Friend Shared WSPelronorOnlineProductMI As New MenuItem
    Protected Friend Shared WsPelronorOnlineFlattrMi As New MenuItem
    Protected Friend Shared WSExitMI As New MenuItem
    ''' <summary>
    ''' Filled lazily by PelronorOnlineSetLink with five URLs. Each link menu item's Tag indexes
    ''' into it.
    ''' </summary>
    Private PelronorOnlineLinks() As String

    ''' <summary>
    ''' The desktop key whose TileWallpaper and WallpaperStyle values SwitchImage writes before each
    ''' switch.
    ''' </summary>
    Protected Friend Shared ControlPanelRegSTR As String = "HKEY_CURRENT_USER\Control Panel\Desktop"
    ''' <summary>
    ''' These colours and the image are filled by LoadRegistrySettings, either from registry DWORDs
    ''' or from resource defaults.
    ''' </summary>
    Protected Friend Shared MainBackColor As Color = New Color
    Protected Friend Shared WallActive As Color = New Color
    Protected Friend Shared WallFade As Color = New Color
    Protected Friend Shared SwitchClr As Color = New Color
    Protected Friend Shared SwitchForeClr As Color = New Color
    Protected Friend Shared MainBackgroundImage As Image = Nothing
    ''' <summary>
    ''' Created disabled with a 2.5 second interval. Config_Timer_Tick is the handler that hides or
    ''' shows the tray icon depending on the group setting.
    ''' </summary>
    Protected Friend Shared Config_Timer As Timer = New Timer With {.Interval = 2500, .Enabled = False}
    ''' <summary>
    ''' Synthetic click arguments (button, one click, zero position and wheel), so code can call
    ''' SwitchImage(sender, e) without a real mouse event. SwitchImage reads only Button.
    ''' </summary>
    Protected Friend Shared EmuMouseLeft As MouseEventArgs = New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 1, 0, 0, 0)
    Protected Friend Shared EmuMouseRight As MouseEventArgs = New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Right, 1, 0, 0, 0)

    ''' <summary>
    ''' Times one SwitchImage call when ArgsBenchTest is set. It is reset after each measurement.
    ''' </summary>
    Private Shared BenchmarkTool As Stopwatch = New Stopwatch
    ''' <summary>
    ''' Watches the folder given by Api.Logic.AppData for files named "InternetWallpaper.*". It
    ''' raises nothing until the constructor enables it.
    ''' </summary>
    Private InternetWallpaperWatch As FileSystemWatcher = New FileSystemWatcher(WallpaperSwitcher.WS.Api.Logic.AppData, "InternetWallpaper.*")

    ''' <summary>
    ''' The order of steps matters. The component check may end the process before anything is
    ''' built, and InitiateVersion must fill the Config* fields before Visibility and the startup
    ''' switch read them.
    ''' </summary>
    Public Sub New()
        Call CriticalComponentSearch()
        Call InitiateVersion()

        ' Disposing the icon when the context's thread exits removes it from the notification
        ' area.
        AddHandler Me.ThreadExit, AddressOf WSNotification.Dispose

        With WSNotification
            .ContextMenu = WSContextMenu
            ' The icon name comes from "!Icon" in the Config key. "Ico3" is used both when the
            ' value is missing and as Cypher_GetIcon's fallback.
            .Icon = Wallpaper_Switcher.Cypher_GetIcon(Registry.GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Config", "!Icon", "Ico3"), "Ico3")
            .Text = "Wallpaper Switcher"
            .Visible = True
            ' Single and double clicks go to one handler, which tells them apart by e.Clicks.
            AddHandler .MouseClick, AddressOf WSNotify_ClickHandler
            AddHandler .MouseDoubleClick, AddressOf WSNotify_ClickHandler
        End With

        doubleClickInterval = CInt(GetDoubleClickTime())

        ' Each 50 ms tick compares the elapsed time with doubleClickInterval. With a 500 ms
        ' interval the single-click action runs on the first tick at or after 500 ms, which is up
        ' to about 550 ms after the click.
        With WSNotifyTimer
            .Interval = 50
            AddHandler .Tick, AddressOf WSNotifyTimerTick
        End With

        ' Mode 1 derives the start state from the Minimize settings and then applies it. The
        ' window may be shown or hidden here.
        Call Visibility(1)

        ' This fires only on last-write changes to files matching "InternetWallpaper.*" in that
        ' folder. Changed is raised on a thread-pool thread, so the load is posted to this thread,
        ' whose Switcher is the window.
        InternetWallpaperWatch.EnableRaisingEvents = True
        InternetWallpaperWatch.NotifyFilter = IO.NotifyFilters.LastWrite
        ' Created on the constructor's thread, so Post queues work to that thread's message loop
        ' without blocking the watcher thread.
        Dim uiThread As New WindowsFormsSynchronizationContext()
        AddHandler InternetWallpaperWatch.Changed, Sub(sender, e) uiThread.Post(Sub() InternetWallpaperReload(sender, e), Nothing)

        ' The tray icon is the sender and the left button is emulated, so this takes the same
        ' toggling path as a tray double click.
        If Startup.ConfigStartupSwitch = True Then
            Call Startup.SwitchImage(Startup.WSNotification, Startup.EmuMouseLeft)
        End If
    End Sub

    '---------------BEGIN WS FUNCTIONS---------------

    'Wallpaper Switcher Default Mode
    Protected Friend Shared Sub Config_Timer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' Any failure in this handler is skipped silently and the icon keeps its previous
        ' visibility.
        On Error Resume Next

        ' "Group" defaults to 1 and converts to True. The icon is then hidden only while a process
        ' named "Launcher" is running.
        ConfigGroupNotify = Registry.GetValue("HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher\Config", "Group", 1)
        If ConfigGroupNotify = True And Wallpaper_Switcher.ProcessRunning("Launcher") = True Then
            Startup.WSNotification.Visible = False
        Else
            Startup.WSNotification.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Returns the path that Windows stores for the current desktop wallpaper, or Nothing when the
    ''' value is missing.
    ''' </summary>
    Protected Friend Shared Function CurrentUserDesktopWallpaper() As String
        CurrentUserDesktopWallpaper = Registry.GetValue("HKEY_CURRENT_USER\Control Panel\Desktop\", "Wallpaper", Nothing)
    End Function

    Protected Friend Shared Sub Visibility(ByVal Mode As Integer)
        Try
            If Mode = 1 Then
                ' For example, Minimize=0 always starts the window shown. Minimize=2 with
                ' MinimizeVal=1, the visibility saved at the last exit, also starts it shown.
                ' Minimize=2 with MinimizeVal=0, or any other Minimize value, sets "Hide" or
                ' "Minimize", which the block below turns into a hidden window.
                If Registry.GetValue(RegSTR, "Minimize", 0) = 0 Or (Registry.GetValue(RegSTR, "Minimize", 0) = 2 And Registry.GetValue(RegSTR, "MinimizeVal", 0) = 1) Then
                    WSShowMI.Text = "Show"
                ElseIf ConfigRetro = True Then
                    WSShowMI.Text = "Minimize"
                Else
                    WSShowMI.Text = "Hide"
                End If
            ElseIf Mode <> 2 Then
                Exit Sub
            End If

            ' The menu text is both the label and the state. "Show" means the window is currently
            ' hidden, and the text is flipped after each change. Mode 1 sets the start state. Mode
            ' 2 toggles. Any other mode does nothing. A shown window shows the current slot, which
            ' a switch from the tray may have changed while it was hidden.
            With WSShowMI
                If .Text = "Show" Then
                    Switcher.Visible = True
                    Switcher.SetWallpaperSlot(Switcher.CurrentWallaperSlot)
                    Switcher.EaseTimer.Start()
                    If ConfigRetro = True Then
                        .Text = "Minimize"
                    Else
                        .Text = "Hide"
                    End If
                ElseIf .Text = "Hide" Or .Text = "Minimize" Then
                    Switcher.Visible = False
                    .Text = "Show"
                    Switcher.EaseTimer.Stop()
                    GC.Collect()

                    If ConfigNotify = True Then
                        ' The balloon is requested for 15 seconds with no title, and only when the
                        ' tray notification setting is on.
                        WSNotification.ShowBalloonTip(15000, Nothing, "Minimized to Tray", ToolTipIcon.None)
                    End If
                End If
            End With

            ' This is reached after either mode, so the window counts as shown even when mode 1
            ' hid it.
            If Shown = False Then
                Shown = True
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Makes sure the window has been created at least once before dialogs that need it open. If it
    ''' was never shown, it is made visible and hidden again at zero opacity, so its handle and
    ''' controls exist without a visible flash.
    ''' </summary>
    Protected Friend Shared Sub ShownSub()
        If Switcher.Visible = True And Shown = False Then
            Shown = True

        ElseIf Shown = False Then
            ' The % suffix marks Integer literals, so the values are 0 and 100. Form.Opacity
            ' limits its value to the range 0 to 1, so 100 gives full opacity.
            Switcher.Opacity = 0%
            Switcher.Visible = True
            Switcher.Visible = False
            Switcher.Opacity = 100%

            Shown = True
        End If
    End Sub

    ''' <summary>
    ''' Only the left button acts. Only the tray icon as sender toggles the slot, through
    ''' SetWallSlot's setter, which also persists the slot and refreshes a visible window. Any other
    ''' sender re-applies the current slot.
    ''' </summary>
    Public Shared Sub SwitchImage(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            Try
                If sender Is WSNotification Then
                    SetWallSlot = WallSlotOptions.Switch
                End If
                SwitchImage()
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Applies the current slot: desktop style values first, then the wallpaper file. When
    ''' ArgsBenchTest is set, the whole call is timed.
    ''' </summary>
    Public Shared Sub SwitchImage()
        If ArgsBenchTest = True Then
            BenchmarkTool.Start()
        End If

        Try
            ' Slot style 1 tiles, 2 stretches and 3 centres. A missing or unknown style is treated
            ' as 2. Windows keeps these two values as strings, so they are written as REG_SZ and
            ' passed as strings, since Mono's registry takes nothing else for REG_SZ. They are
            ' written before the wallpaper is set so the new style is in place when the image is
            ' applied.
            Select Case CInt(Registry.GetValue(RegSTR, "Wall" + Switcher.CurrentWallaperSlot + "_Style", 2))
                Case 1
                    Registry.SetValue(ControlPanelRegSTR, "TileWallpaper", "1", RegistryValueKind.String)
                    Registry.SetValue(ControlPanelRegSTR, "WallpaperStyle", "0", RegistryValueKind.String)
                Case 2
                    Registry.SetValue(ControlPanelRegSTR, "TileWallpaper", "0", RegistryValueKind.String)
                    Registry.SetValue(ControlPanelRegSTR, "WallpaperStyle", "2", RegistryValueKind.String)
                Case 3
                    Registry.SetValue(ControlPanelRegSTR, "TileWallpaper", "0", RegistryValueKind.String)
                    Registry.SetValue(ControlPanelRegSTR, "WallpaperStyle", "0", RegistryValueKind.String)
                Case Else
                    Registry.SetValue(ControlPanelRegSTR, "TileWallpaper", "0", RegistryValueKind.String)
                    Registry.SetValue(ControlPanelRegSTR, "WallpaperStyle", "2", RegistryValueKind.String)
            End Select

            ' GetWallpaperLocation supplies the file for the current slot. SetWallpaper also
            ' handles the slot's solid background colour.
            SetWallpaper(Switcher.GetWallpaperLocation)
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        Finally
            If ArgsBenchTest = True Then
                BenchmarkTool.Stop()

                ' The results file on the desktop is extended by reading it whole and rewriting
                ' it. The header is written only when the file does not exist yet.
                Dim ResultsFile As String = Microsoft.VisualBasic.FileIO.SpecialDirectories.Desktop + "\Wallpaper Switcher Benchmark Results.txt"
                Dim ResultsText As String = Nothing

                If Not File.Exists(ResultsFile) Then
                    ResultsText = "Wallpaper Switcher Benchmark Results" + vbNewLine + "----------------------" + vbNewLine
                Else
                    ResultsText = File.ReadAllText(ResultsFile)
                End If

                ' Appends a line such as "<local time> - Time Elapsed: 00:00:00.0421337 | 42
                ' millisecond(s)". The time format follows the current culture.
                ResultsText += vbNewLine + DateTime.Now.ToString + " - Time Elapsed: " + BenchmarkTool.Elapsed.ToString + " | " + CStr(BenchmarkTool.ElapsedMilliseconds) + " millisecond(s)"
                ' Encoding.Unicode writes UTF-16 with a byte-order mark.
                File.WriteAllText(ResultsFile, ResultsText, Encoding.Unicode)

                ' Resetting means the next run measures only its own switch and does not add to
                ' this one.
                BenchmarkTool.Reset()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets the desktop's solid colour and wallpaper for the current slot. If the plain call fails,
    ''' it switches permanently to the broadcasting form of the call.
    ''' </summary>
    Public Shared Sub SetWallpaper(ByVal wallpaperFile As String, Optional ByVal suppressDialogs As Boolean = False)
        Dim BackColor As Color
        ' Both values are space-separated colour strings, such as the seeded "0 0 0". They are
        ' compared as text, so the colour is only changed when the strings differ.
        Dim WallCLNVal As String = Registry.GetValue(RegSTR, "Wall" + Switcher.CurrentWallaperSlot + "_Solid", "0")
        Dim BackgroundVal As String = Registry.GetValue("HKEY_CURRENT_USER\Control Panel\Colors", "Background", "0")

        If WallCLNVal <> BackgroundVal Then
            BackColor = Color.FromArgb(DesktopColor.GetRgbColor(WallCLNVal))
            ' Color.FromArgb(Integer) reads the bytes as AARRGGBB, and this line swaps red and
            ' blue before passing the colour on. For example, &H00FF0000 gives R=255, G=0, B=0,
            ' and SetDesktopColor receives R=0, G=0, B=255.
            DesktopColor.SetDesktopColor(Color.FromArgb(BackColor.B, BackColor.G, BackColor.R))
        End If

        ' A path to a file that does not exist leaves the wallpaper unchanged. An empty path is
        ' still passed to the system.
        If File.Exists(wallpaperFile) = True OrElse wallpaperFile = "" Then
            ' Legacy mode always persists and broadcasts. The normal mode only persists.
            If ConfigLegacySwitch = True Then
                SystemParametersInfo(SPI_SETDESKWALLPAPER, 0, wallpaperFile, SPIF_UPDATEINIFILE Or SPIF_SENDWININICHANGE)
            Else
                Dim result As Integer = SystemParametersInfo(SPI_SETDESKWALLPAPER, 0, wallpaperFile, SPIF_UPDATEINIFILE)              'Set Wallpaper File
                ' On failure the user is told (unless suppressDialogs is set), legacy mode is
                ' stored as DWORD 1 in the Config key and set in memory, and the switch is retried
                ' with the broadcast flag. The result of the retry is not checked.
                If result = 0 Then
                    If suppressDialogs = False Then
                        MessageBox.Show("Pelronor Wallpaper Switcher encountered an error while switching wallpapers. 'Legacy Switch' mode will be enabled on this computer to ensure the continued operation of Wallpaper Switcher.", Switcher.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                    Registry.SetValue(ConfigRegSTR, "LegacySwitch", 1, RegistryValueKind.DWord)
                    ConfigLegacySwitch = True
                    SystemParametersInfo(SPI_SETDESKWALLPAPER, 0, wallpaperFile, SPIF_UPDATEINIFILE Or SPIF_SENDWININICHANGE)
                End If
            End If
        End If
    End Sub

    '---------------END WS FUNCTIONS---------------
    '---------------BEGIN WS NOTIFICATION ACTIONS---------------

    Protected Friend Shared Sub WS_Notification_ThreadExit()
        ' Saves state for the next start: clears the "/R" restart flag, stores the visibility when
        ' Minimize is 2, and stores the slot and the window position.
        Try
            Registry.SetValue(RegSTR, "/R", 0)

            If Registry.GetValue(RegSTR, "Minimize", Nothing) = 2 Then
                ' The Boolean is stored as a DWORD, so True becomes 1. Visibility(1) reads that 1
                ' on the next start to open the window shown.
                Registry.SetValue(RegSTR, "MinimizeVal", Switcher.Visible, RegistryValueKind.DWord)
            End If

            Registry.SetValue(RegSTR, "WallSLC", Switcher.CurrentWallaperSlot)
            Registry.SetValue(RegSTR, "X", Switcher.Location.X, RegistryValueKind.DWord)
            Registry.SetValue(RegSTR, "Y", Switcher.Location.Y, RegistryValueKind.DWord)
            WSNotification.Dispose()
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    '---------------END WS NOTIFICATION ACTIONS---------------
    '---------------BEGIN WS LOAD/APPLY SETTINGS---------------

    Protected Friend Shared Function LoadRegistrySettings() As Boolean
        Try
            Dim RegName As String = Nothing
            Dim DefStr As String = Nothing
            Dim FavValueCount As Integer
            Dim FavCount As Integer

            ' CreateSubKey opens the key or creates it. The key is then opened again, writable,
            ' for the With block.
            Registry.CurrentUser.CreateSubKey(HkcuRegSTR, RegistryKeyPermissionCheck.ReadWriteSubTree)
            With Registry.CurrentUser.OpenSubKey(HkcuRegSTR, True)
                RegName = "Minimize"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, 2, RegistryValueKind.DWord)
                End If
                RegName = "MinimizeVal"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, 0, RegistryValueKind.DWord)
                End If
                ' Slots "One" and "Two" each get a path, a folder, a positioned flag, a solid
                ' colour, a style and thumbnail bytes. Other code reads these as "Wall" + slot +
                ' suffix.
                RegName = "WallOne"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, "", RegistryValueKind.String)
                End If
                RegName = "WallTwo"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, "", RegistryValueKind.String)
                End If
                RegName = "WallOne_Dir"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, "", RegistryValueKind.String)
                End If
                RegName = "WallTwo_Dir"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, "", RegistryValueKind.String)
                End If
                RegName = "WallOne_Positioned"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, 0, RegistryValueKind.DWord)
                End If
                RegName = "WallTwo_Positioned"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, 0, RegistryValueKind.DWord)
                End If
                RegName = "WallOne_Solid"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, "0 0 0", RegistryValueKind.String)
                End If
                RegName = "WallTwo_Solid"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, "0 0 0", RegistryValueKind.String)
                End If
                RegName = "WallOne_Style"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    ' With the DWord kind the string "2" is stored as the number 2, the stretch
                    ' style in SwitchImage.
                    .SetValue(RegName, "2", RegistryValueKind.DWord)
                End If
                RegName = "WallTwo_Style"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, "2", RegistryValueKind.DWord)
                End If
                RegName = "WallOne_Thumb"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, New Byte() {}, RegistryValueKind.Binary)
                End If
                RegName = "WallTwo_Thumb"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, New Byte() {}, RegistryValueKind.Binary)
                End If
                RegName = "WallSLC"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    ' "One" matches the slot names that SetWallSlot and the exit path write.
                    .SetValue(RegName, "One", RegistryValueKind.String)
                End If
            End With

            Registry.CurrentUser.CreateSubKey(HkcuConfigRegSTR, RegistryKeyPermissionCheck.ReadWriteSubTree)
            With Registry.CurrentUser.OpenSubKey(HkcuConfigRegSTR, True)
                ' Not read from the registry here. Config_Timer_Tick reads the "Group" value
                ' itself.
                Startup.ConfigGroupNotify = False
                RegName = "Preview"
                DefStr = "ConfigStylePreview"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    ' The default comes from the resource with the name in DefStr, converted with
                    ' CInt. The value read back with a 0 default becomes True when it is nonzero.
                    .SetValue(RegName, CInt(My.Resources.ResourceManager.GetObject(DefStr)), RegistryValueKind.DWord)
                End If
                Startup.ConfigPreviewWall = .GetValue(RegName, 0)
                RegName = "FavSwitch"
                DefStr = "ConfigFavoriteSwitch"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, CInt(My.Resources.ResourceManager.GetObject(DefStr)), RegistryValueKind.DWord)
                End If
                Startup.ConfigFavoriteSwitch = .GetValue(RegName, 0)
                RegName = "Retro"
                DefStr = "ConfigClassicTitles"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, CInt(My.Resources.ResourceManager.GetObject(DefStr)), RegistryValueKind.DWord)
                End If
                Startup.ConfigRetro = .GetValue(RegName, 0)
                RegName = "NotifyTray"
                DefStr = "ConfigNotifyTray"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, CInt(My.Resources.ResourceManager.GetObject(DefStr)), RegistryValueKind.DWord)
                End If
                Startup.ConfigNotify = .GetValue(RegName, 0)
                RegName = "ShowHidden"
                DefStr = "ConfigShowHidden"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, CInt(My.Resources.ResourceManager.GetObject(DefStr)), RegistryValueKind.DWord)
                End If
                Startup.ConfigShowHidden = .GetValue(RegName, 0)
                RegName = "ThumbLink"
                DefStr = "ConfigThumbLink"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, CInt(My.Resources.ResourceManager.GetObject(DefStr)), RegistryValueKind.DWord)
                End If
                Startup.ConfigThumbnailLink = .GetValue(RegName, 0)
                RegName = "LegacySwitch"
                DefStr = "ConfigLegacySwitch"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, CInt(My.Resources.ResourceManager.GetObject(DefStr)), RegistryValueKind.DWord)
                End If
                Startup.ConfigLegacySwitch = .GetValue(RegName, 0)
                RegName = "StartupSwitch"
                DefStr = "ConfigStartupSwitch"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, CInt(My.Resources.ResourceManager.GetObject(DefStr)), RegistryValueKind.DWord)
                End If
                Startup.ConfigStartupSwitch = .GetValue(RegName, 0)
                RegName = "WallpaperPrompts"
                DefStr = "ConfigWallpaperPrompts"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, CInt(My.Resources.ResourceManager.GetObject(DefStr)), RegistryValueKind.DWord)
                End If
                Startup.ConfigWallpaperPrompts = .GetValue(RegName, 0)
                RegName = "FavoritesExpand"
                DefStr = "ConfigFavoritesExpand"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, CInt(My.Resources.ResourceManager.GetObject(DefStr)), RegistryValueKind.DWord)
                End If
                Startup.ConfigFavoritesExpand = .GetValue(RegName, 0)
                RegName = "FavoritesExpandVal"
                DefStr = "ConfigFavoritesExpandVal"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, CInt(My.Resources.ResourceManager.GetObject(DefStr)), RegistryValueKind.DWord)
                End If
                Startup.ConfigFavoritesExpandVal = .GetValue(RegName, 0)
                RegName = "!Icon"
                DefStr = "DefaultIcon"
                If IsNothing(.GetValue(RegName, Nothing)) Then
                    .SetValue(RegName, CStr(My.Resources.ResourceManager.GetObject(DefStr)), RegistryValueKind.String)
                End If
                ' The icon name is stored as a string. Cypher_GetIcon falls back to the
                ' DefaultIcon resource when the name cannot be resolved.
                Startup.ConfigIconString = CType(.GetValue("!Icon", Nothing), String)
                Startup.ConfigIcon = Wallpaper_Switcher.Cypher_GetIcon(Startup.ConfigIconString, My.Resources.DefaultIcon)
                RegName = "SolidSwitch"
                DefStr = "ConfigSolidSwitchDefault"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, CInt(My.Resources.ResourceManager.GetObject(DefStr)), RegistryValueKind.DWord)
                End If
                Startup.ConfigSolidSwitch = .GetValue(RegName, 0)
                RegName = "SwitchOnSelect"
                If IsNothing(.GetValue(RegName, Nothing)) Then
                    .SetValue(RegName, 0, RegistryValueKind.DWord)
                End If
                ' This default is a fixed 0 rather than a resource, and the value is stored
                ' through the property's setter.
                Startup.ConfigSwitchOnSelect = .GetValue(RegName, False)
                ' The fade durations are fixed values and are not stored in the registry.
                Switcher.ConfigWallDurationFadeIn = 1.5
                Switcher.ConfigWallDurationFadeOut = 3
                RegName = "Main"
                DefStr = "DefaultMainColor"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, CInt(My.Resources.ResourceManager.GetObject(DefStr)), RegistryValueKind.DWord)
                End If
                ' Colours are stored as ARGB DWORDs. GetValue returns them as Int32, so an opaque
                ' colour comes back negative, which FromArgb accepts. For example, &HFF336699
                ' gives A=255, R=51, G=102, B=153.
                Startup.MainBackColor = Color.FromArgb(.GetValue(RegName, 0))
                RegName = "Wall_Active"
                DefStr = "DefaultWallActiveColor"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, CInt(My.Resources.ResourceManager.GetObject(DefStr)), RegistryValueKind.DWord)
                End If
                Startup.WallActive = Color.FromArgb(.GetValue(RegName, 0))
                RegName = "Wall_Fade"
                DefStr = "DefaultWallFadeColor"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, CInt(My.Resources.ResourceManager.GetObject(DefStr)), RegistryValueKind.DWord)
                End If
                Startup.WallFade = Color.FromArgb(.GetValue(RegName, 0))
                RegName = "Switch"
                DefStr = "DefaultSwitchColor"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, My.Resources.ResourceManager.GetObject(DefStr), RegistryValueKind.DWord)
                End If
                Startup.SwitchClr = Color.FromArgb(.GetValue(RegName, 0))
                RegName = "Switch_Text"
                DefStr = "DefaultSwitchTextColor"
                If IsNothing(.GetValue(RegName, Nothing)) = True Then
                    .SetValue(RegName, CInt(My.Resources.ResourceManager.GetObject(DefStr)), RegistryValueKind.DWord)
                End If
                Startup.SwitchForeClr = Color.FromArgb(.GetValue(RegName, 0))
                RegName = "Main_Background"
                DefStr = "Default_Main_Background"
                ' A stored background image is decoded from its bytes. Without one, the resource
                ' bitmap is used, and nothing is written back to the registry.
                If Not IsNothing(.GetValue(RegName, Nothing)) Then
                    Startup.MainBackgroundImage = Wallpaper_Switcher.GetImageFromBytes(CType(.GetValue(RegName, Nothing), Byte()))
                Else
                    Startup.MainBackgroundImage = CType(My.Resources.ResourceManager.GetObject(DefStr), Bitmap)
                End If
            End With

            Registry.CurrentUser.CreateSubKey(HkcuFavRegSTR, RegistryKeyPermissionCheck.ReadWriteSubTree)
            With Registry.CurrentUser.OpenSubKey(HkcuFavRegSTR, True)
                FavValueCount = .ValueCount
                Dim FavCountInt As Integer
                If FavValueCount > 0 Then
                    ' The / operator divides in floating point, so TryParse succeeds only for a
                    ' whole quotient. For example, 8 values give "2" and the loop runs, while 10
                    ' values give "2.5" and it is skipped.
                    Dim FavCountStr As String = CStr(FavValueCount / 4)
                    FavCountInt = 0
                    If Int32.TryParse(FavCountStr, FavCountInt) Then
                        For FavCount = 1 To FavoritesQS.FavQuickSelect.FavMaxFavoriteCapacity
                            ' Only favourites that have both the path and the "_Dir" value get
                            ' missing "_Positioned" (0) and "_Solid" ("0 0 0") values added.
                            If Not IsNothing(.GetValue("Fav" + CStr(FavCount), Nothing)) = True AndAlso Not IsNothing(.GetValue("Fav" + CStr(FavCount) + "_Dir", Nothing)) = True Then
                                If IsNothing(.GetValue("Fav" + CStr(FavCount) + "_Positioned", Nothing)) = True Then
                                    .SetValue("Fav" + CStr(FavCount) + "_Positioned", 0, RegistryValueKind.DWord)
                                End If
                                If IsNothing(.GetValue("Fav" + CStr(FavCount) + "_Solid", Nothing)) = True Then
                                    .SetValue("Fav" + CStr(FavCount) + "_Solid", "0 0 0", RegistryValueKind.String)
                                End If
                            End If
                        Next
                    End If
                End If

                ' The values are recounted after the additions. If the count is still not a whole
                ' multiple of FavRegistryValueCount, the key is deleted and recreated, which drops
                ' every favourite. If the key has subkeys, DeleteSubKey throws and the catch block
                ' runs.
                FavValueCount = .ValueCount
                Dim FavCheckStr As String = CStr(FavValueCount / FavoritesQS.FavQuickSelect.FavRegistryValueCount)
                FavCountInt = 0
                If Not Int32.TryParse(FavCheckStr, FavCountInt) Then
                    Registry.CurrentUser.DeleteSubKey(HkcuFavRegSTR)
                    Registry.CurrentUser.CreateSubKey(HkcuFavRegSTR)
                End If
            End With

            Registry.CurrentUser.CreateSubKey(HkcuLocationsRegSTR, RegistryKeyPermissionCheck.ReadWriteSubTree)
            LoadRegistrySettings = True
        Catch ex As Exception
            ' Only the settings listed here are reset. Fields not named here keep whatever the try
            ' block had already set.
            Startup.ConfigGroupNotify = My.Resources.ConfigGroup
            Startup.ConfigPreviewWall = My.Resources.ConfigStylePreview
            Startup.ConfigFavoriteSwitch = My.Resources.ConfigFavoriteSwitch
            Startup.ConfigRetro = My.Resources.ConfigClassicTitles
            Startup.ConfigNotify = My.Resources.ConfigNotifyTray
            Startup.ConfigShowHidden = My.Resources.ConfigShowHidden
            Startup.ConfigLegacySwitch = My.Resources.ConfigLegacySwitch
            Startup.ConfigStartupSwitch = My.Resources.ConfigStartupSwitch
            Switcher.ConfigWallDurationFadeIn = 1.5
            Switcher.ConfigWallDurationFadeOut = 3
            Startup.MainBackColor = Color.FromArgb(My.Resources.DefaultMainColor)
            Startup.WallActive = Color.FromArgb(My.Resources.DefaultWallActiveColor)
            Startup.WallFade = Color.FromArgb(My.Resources.DefaultWallFadeColor)
            Startup.SwitchClr = Color.FromArgb(My.Resources.DefaultSwitchColor)
            Startup.SwitchForeClr = Color.FromArgb(My.Resources.DefaultSwitchTextColor)
            Startup.ConfigIconString = My.Resources.DefaultIcon
            Startup.ConfigIcon = Wallpaper_Switcher.Cypher_GetIcon(Startup.ConfigIconString, Nothing)
            Startup.MainBackgroundImage = My.Resources.Default_Main_Background
            Console.WriteLine(ex.ToString)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Checks the m_Switcher backing field, so the default instance is not created just to apply
    ''' settings.
    ''' </summary>
    Protected Friend Shared Sub ApplyRegistrySettings()
        Try
            If Not My.Forms.m_Switcher Is Nothing Then
                With Switcher
                    If ConfigRetro = True Then
                        .Text = "Wallpaper Switcher"
                    Else
                        .Text = "WS " + Application.ProductVersion.Substring(0, 3)
                    End If

                    If Not Switcher.ThumbnailImage Is Nothing Then
                        Switcher.ThumbnailImage.ShowLink = ConfigThumbnailLink
                    End If
                End With
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    '---------------END WS LOAD/APPLY SETTINGS---------------
    '---------------BEGIN WS UNHANDLED EXCEPTIONS---------------

    Private Sub SetApplicationEvents()
        Try
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf Application_UnhandledException

        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a fatal-error message. End then terminates the process at once.
    ''' </summary>
    Private Sub Application_UnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        Try
            Dim AppName As String = Application.ProductName

            MessageBox.Show(AppName + " Encountered a Fatal Error and will Now Close.", AppName + " - Fatal Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    '---------------END WS UNHANDLED EXCEPTIONS---------------
    '---------------BEGIN WS CRITICAL COMPONENT SEARCH    ---------------

    Protected Friend Sub CriticalComponentSearch()
        Dim WSFatalCR As Boolean = False

        ' Without the key itself GetValue returns Nothing, and the default path is used.
        If CoreSTR Is Nothing Then
            ' If returns the fallback path when GetValue yields Nothing, which happens when the
            ' key is missing.
            CoreSTR = If(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "CoreSTR", Nothing), "C:\Program Files\Pelronor\Launcher\").ToString
        End If

        If InstallSTR Is Nothing Then
            InstallSTR = If(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "InstallSTR", Nothing), "C:\Program Files\Pelronor\").ToString
        End If

        Try
            'Check for Launcher
            If WSFatalCR = False Then
                ' Only existence is checked here, so IsCompAvailable is called with skipSearch
                ' True to avoid checking the file a second time.
                If Not File.Exists(CoreSTR + "Launcher.exe") Then 'Check they exist
                    MessageBox.Show("Error Code: #83 - Critical Component Not Found", Application.ProductName + " - Fatal Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    WSFatalCR = True
                ElseIf Not IsCompAvailable(CoreSTR + "Launcher.exe", LauncherMin, True) Then
                    'Check if the software they have is outdated
                    MessageBox.Show("Error Code: #83.1 - Critical Component is Outdated", Application.ProductName + " - Fatal Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    WSFatalCR = True
                End If
            End If

            'Check for Cypher
            If WSFatalCR = False Then
                If Not File.Exists(CoreSTR + "Cypher.dll") Then
                    MessageBox.Show("Error Code: #84 - Critical Component Not Found", Application.ProductName + " - Fatal Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    WSFatalCR = True
                ElseIf Not IsCompAvailable(CoreSTR + "Cypher.dll", CypherMin, True) Then
                    'Check if the software they have is outdated
                    MessageBox.Show("Error Code: #84.1 - Critical Component is Outdated", Application.ProductName + " - Fatal Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    WSFatalCR = True
                End If
            End If

            'Check for Pelronor Framework Hook (EFH)
            If WSFatalCR = False Then
                If IO.File.Exists(CoreSTR + "EFH.exe") = False Then
                    MessageBox.Show("Error Code: #85 - Critical Component Not Found", Application.ProductName + " - Fatal Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    WSFatalCR = True
                ElseIf Not IsCompAvailable(CoreSTR + "EFH.exe", EFHMin, True) Then
                    'Check if the software they have is outdated
                    MessageBox.Show("Error Code: #85.1 - Critical Component is Outdated", Application.ProductName + " - Fatal Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    WSFatalCR = True
                End If
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        Finally
            ' End stops the whole process here, before any tray icon or window is built.
            If WSFatalCR = True Then
                End
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Selects a component for the IsCompAvailable overload, which maps it to a file and a minimum
    ''' version.
    ''' </summary>
    Public Enum WSComponentList
        Launcher
        Cypher
        EFH
    End Enum

    Protected Friend Function IsLauncherAvailable(Optional ByVal skipSearch As Boolean = False) As Boolean
        Try
            If skipSearch = False AndAlso IO.File.Exists(CoreSTR + "Launcher.exe") = False Then
                Return False
            End If

            If LauncherMin <= Int32.Parse(FileVersionInfo.GetVersionInfo(CoreSTR + "Launcher.exe").ProductVersion.Replace(".", "")) Then   'Check if the software they have is outdated
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same check as for the launcher, against CypherMin. For example, "1.4.9" gives 149, which
    ''' passes.
    ''' </summary>
    Protected Friend Function IsCypherAvailable(Optional ByVal skipSearch As Boolean = False) As Boolean
        Try
            If skipSearch = False AndAlso IO.File.Exists(CoreSTR + "Cypher.dll") = False Then
                Return False
            End If

            If CypherMin <= Int32.Parse(FileVersionInfo.GetVersionInfo(CoreSTR + "Cypher.dll").ProductVersion.Replace(".", "")) Then   'Check if the software they have is outdated
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Always checks that the file exists. An unlisted enum value leaves CompLoc as Nothing, and
    ''' the result is then False.
    ''' </summary>
    Protected Friend Shared Function IsCompAvailable(ByVal component As WSComponentList) As Boolean
        Dim CompLoc As String = Nothing
        Dim VerMin As Integer = 0
        Select Case component
            Case WSComponentList.Launcher
                CompLoc = CoreSTR + "Launcher.exe"
                VerMin = LauncherMin
            Case WSComponentList.Cypher
                CompLoc = CoreSTR + "Cypher.dll"
                VerMin = CypherMin
            Case WSComponentList.EFH
                CompLoc = CoreSTR + "EFH.exe"
                VerMin = EFHMin
        End Select
        Return IsCompAvailable(CompLoc, VerMin)
    End Function


    ''' <summary>
    ''' The shared form of the version check used by CriticalComponentSearch. Any exception, for
    ''' example an unparsable version, returns False.
    ''' </summary>
    Protected Friend Shared Function IsCompAvailable(ByVal location As String, ByVal minVer As Integer, Optional ByVal skipSearch As Boolean = False) As Boolean
        Try
            If skipSearch = False AndAlso IO.File.Exists(location) = False Then
                Return False
            End If

            If minVer <= Int32.Parse(FileVersionInfo.GetVersionInfo(location).ProductVersion.Replace(".", "")) Then   'Check if the software they have is outdated
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    '---------------END CRITICAL COMPONENT SEARCH    ---------------

    Protected Friend Shared Sub CypherCreateObject(ByRef CypherObj As Object, ByVal CypherGetTypeSTR As String, ByVal CypherMember As String, ByVal CypherInvoke As System.Reflection.BindingFlags, ByVal CypherArgs() As Object)
        Try
            Dim CypherAssembly As [Assembly] = [Assembly].LoadFrom(CoreSTR + "\Cypher.dll")
            Dim CypherClass As Type = CypherAssembly.GetType(CypherGetTypeSTR)
            CypherObj = CypherClass.InvokeMember(CypherMember, CypherInvoke, System.Type.DefaultBinder, "", CypherArgs)
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    '----------------BEGIN VERSION MOD SUPPORT (Pre-Defaults)----------------

    Friend Shared Property ConfigSwitchOnSelect(Optional ByVal reload As Boolean = False) As Boolean
        Get
            If reload = True Then
                _configSwitchOnSelect = Registry.GetValue(ConfigRegSTR, "SwitchOnSelect", False)
            End If
            Return _configSwitchOnSelect
        End Get
        Set(ByVal value As Boolean)
            _configSwitchOnSelect = value
        End Set
    End Property


    ''' <summary>
    ''' Filled by LoadRegistrySettings and read by the rest of the class and by the window.
    ''' </summary>
    Friend Shared _configSwitchOnSelect As Boolean
    Friend Shared ConfigGroupNotify As Boolean
    Friend Shared ConfigPreviewWall As Boolean
    Friend Shared ConfigFavoriteSwitch As Boolean
    Friend Shared ConfigRetro As Boolean
    Friend Shared ConfigNotify As Boolean
    Friend Shared ConfigShowHidden As Boolean
    Friend Shared ConfigThumbnailLink As Boolean
    Friend Shared ConfigLegacySwitch As Boolean
    Friend Shared ConfigStartupSwitch As Boolean
    Friend Shared ConfigWallpaperPrompts As Boolean
    Friend Shared ConfigSolidSwitch As Boolean
    Friend Shared ConfigFavoritesExpand As Integer
    Friend Shared ConfigFavoritesExpandVal As Integer
    Friend Shared ConfigIconString As String = Nothing
    Friend Shared ConfigIcon As Icon = Nothing
    Friend Shared ArgsBenchTest As Boolean

    ''' <summary>
    ''' These minimums are compared with the product version after its dots are removed, as in
    ''' IsCompAvailable.
    ''' </summary>
    Protected Friend Const LauncherMin As Integer = 1202
    Protected Friend Const CypherMin As Integer = 149
    Protected Friend Const EFHMin As Integer = 12

    ''' <summary>
    ''' Both calls handle their own errors, and their results are ignored, so the constructor
    ''' continues either way.
    ''' </summary>
    Private Shared Function InitiateVersion() As Boolean
        Try
            LoadRegistrySettings()
            InitiateFileSytem()

            Return True
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Return False
        End Try

    End Function

    Private Shared Function InitiateFileSytem() As Boolean
        Try
            ' The roaming application-data path is read from the Volatile Environment key. If that
            ' key is missing, OpenSubKey returns Nothing and the resulting exception gives False.
            Dim PrivateData As String = CStr(Registry.CurrentUser.OpenSubKey("Volatile Environment", False).GetValue("APPDATA", Nothing))
            PrivateData += "\Pelronor"

            ' Creates the vendor folder and then the product folder beneath it, each only when it
            ' is missing.
            If Not Directory.Exists(PrivateData) Then
                Directory.CreateDirectory(PrivateData)
            End If

            PrivateData += "\Wallpaper Switcher"

            If Not Directory.Exists(PrivateData) Then
                Directory.CreateDirectory(PrivateData)
            End If

            Return True
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Return False
        End Try

    End Function

    '----------------CURRENT VERSION MOD SUPPORT (Post-Defaults)----------------

    Friend Enum WallSlotOptions
        One
        Two
        [Switch]
        RandomFavorite
        RandomFavoriteMood
        RandomFolder
    End Enum

    ''' <summary>
    ''' Get returns the option last assigned, not the slot in use. Set with One or Two fixes the
    ''' slot, and Switch toggles it; for example, "Two" becomes "One". The random options are stored
    ''' but change no slot and write nothing. In every case a visible window is refreshed to the
    ''' current slot.
    ''' </summary>
    Friend Shared Property SetWallSlot As WallSlotOptions
        Get
            Return currentWall
        End Get
        Set(ByVal value As WallSlotOptions)
            Try
                currentWall = value
                Select Case currentWall
                    Case WallSlotOptions.One
                        Switcher.CurrentWallaperSlot = "One"
                        Registry.SetValue(RegSTR, "WallSLC", "One", RegistryValueKind.String)
                    Case WallSlotOptions.Two
                        Switcher.CurrentWallaperSlot = "Two"
                        Registry.SetValue(RegSTR, "WallSLC", "Two", RegistryValueKind.String)
                    Case WallSlotOptions.Switch
                        ' Any slot value other than "One" toggles to "One".
                        If Switcher.CurrentWallaperSlot = "One" Then
                            Switcher.CurrentWallaperSlot = "Two"
                        Else
                            Switcher.CurrentWallaperSlot = "One"
                        End If
                        Registry.SetValue(RegSTR, "WallSLC", Switcher.CurrentWallaperSlot, RegistryValueKind.String)
                End Select

                If Switcher.Visible = True Then
                    Switcher.SetWallpaperSlot(Switcher.CurrentWallaperSlot)
                End If
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
        End Set
    End Property
    Friend Shared currentWall As WallSlotOptions = WallSlotOptions.Switch

    ''' <summary>
    ''' Ensures the Config key exists and closes the handle. It then reads "SetWallpaperSlot" from
    ''' the main key with a default of 0.
    ''' </summary>
    Friend Shared ReadOnly Property GetConfigSetWallpaperSlot As Integer
        Get
            Registry.CurrentUser.CreateSubKey(HkcuConfigRegSTR).Close()
            Return Registry.GetValue(RegSTR, "SetWallpaperSlot", 0)
        End Get
    End Property

    '----------------END VERSION MOD SUPPORT----------------
    '---------------EngageContextMenu----------------
    Protected Friend Sub EngageContextMenu(ByVal sender As Object, ByVal e As EventArgs) Handles WSContextMenu.Popup
        On Error Resume Next

        If Registry.GetValue(RegSTR, "/R", 0) = 1 And WSContextMenu.MenuItems.ContainsKey("WS_RestartMI") = False Then
            With WSRestartMI
                .Name = "WS_RestartMI"
                .Text = "Restart"
                AddHandler .Click, AddressOf WS_RestartMI_Click
            End With
            With WSRestartSepMI
                .Name = "WS_Restart_SepMI"
                .Text = "-"
            End With

            With WSContextMenu.MenuItems
                .Add(0, WSRestartMI)
                .Add(1, WSRestartSepMI)
                .Item("WS_ShowMI").DefaultItem = False
                .Item("WS_RestartMI").DefaultItem = True
            End With
        End If

        If WSContextMenu.MenuItems.ContainsKey("WS_ShowMI") = True Then
            Exit Sub
        Else
            With WSShowMI
                ' The bold default item is Show unless Restart is present, in which case Restart
                ' takes that role.
                If WSContextMenu.MenuItems.ContainsKey("WS_RestartMI") = False Then
                    .DefaultItem = True
                Else
                    .DefaultItem = False
                End If
                .Name = "WS_ShowMI"
                AddHandler .Click, AddressOf WS_ShowMI_Click
            End With
        End If

        With WsBrowseMi
            .Text = "Browse"
            AddHandler .Click, AddressOf WS_BrowseMI_Click
        End With

        With WSHelpCentreMI
            .Name = "WS_HelpCentreMI"
            .Text = "Help Centre"
            AddHandler .Click, AddressOf WS_HelpCentreMI_Click
        End With
        With WSConfigMI
            .Name = "WS_ConfigMI"
            .Text = "Configuration"
            AddHandler .Click, AddressOf WS_Configuration_Click
        End With
        With WSLauncherMI
            .Name = "WS_LauncherMI"
            .Text = "Launcher"
            AddHandler .Click, AddressOf WS_LauncherMI_Click
        End With
        With WSPelronorOnlineFacebookMI
            ' Tag is the index into PelronorOnlineLinks that WSPelronorOnlineMI opens.
            .Tag = 1
            .Text = " Facebook"
            AddHandler .Click, AddressOf WSPelronorOnlineMI
        End With
        With WSPelronorOnlineTwitterMI
            ' The Tag values 0 to 4 match the order in which PelronorOnlineSetLink fills the
            ' array. The order of items in the menu differs from the order of the tags.
            .Tag = 2
            .Text = " Twitter"
            AddHandler .Click, AddressOf WSPelronorOnlineMI
        End With
        With WSPelronorOnlineEvrnetworkMI
            .Tag = 0
            .Text = " The Evrnetwork"
            AddHandler .Click, AddressOf WSPelronorOnlineMI
        End With
        With WSPelronorOnlineProductMI
            .Tag = 3
            .Text = " Official Wallpaper Switcher"
            AddHandler .Click, AddressOf WSPelronorOnlineMI
        End With
        With WsPelronorOnlineFlattrMi
            .Text = " Flattr"
            .Tag = 4
            AddHandler .Click, AddressOf WSPelronorOnlineMI
        End With
        With WSExitMI
            .Name = "WS_ExitMI"
            .Text = "Exit"
            AddHandler .Click, AddressOf WS_Exit
        End With
        With WSContextMenu
            ' Menu order: Show, Browse, the Help, Configuration and Launcher group, a disabled
            ' heading above the five link items, then Exit, with separators between the groups.
            .MenuItems.AddRange(New MenuItem() {WSShowMI, New MenuItem("-"), WsBrowseMi, New MenuItem("-"), WSHelpCentreMI, WSConfigMI, WSLauncherMI, New MenuItem("-"), New MenuItem With {.Enabled = False, .Text = "Visit Pelronor Online"}, WSPelronorOnlineFacebookMI, WSPelronorOnlineTwitterMI, WsPelronorOnlineFlattrMi, WSPelronorOnlineEvrnetworkMI, WSPelronorOnlineProductMI, New MenuItem("-"), WSExitMI})
        End With
    End Sub

    ''' <summary>
    ''' Clears the restart flag, sets DefClose on the window and removes the tray icon before
    ''' restarting the application. Unlike the exit paths, it does not save the slot, the position
    ''' or the visibility.
    ''' </summary>
    Protected Friend Sub WS_RestartMI_Click(ByVal sender As Object, ByVal e As EventArgs)
        On Error Resume Next
        Registry.SetValue(RegSTR, "/R", 0)
        Switcher.DefClose = True
        WSNotification.Dispose()
        Application.Restart()
    End Sub

    Protected Friend Sub WS_ShowMI_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Mode 2 toggles the window using the state held in the Show item's text.
        Visibility(2)
    End Sub

    Protected Friend Sub WS_BrowseMI_Click(ByVal sender As Object, ByVal e As EventArgs)
        Switcher.BrowseWallpaper()
    End Sub

    ''' <summary>
    ''' Shows the window if it is hidden, then loads the launcher executable and calls the method
    ''' "Launch_HC" on type "Launcher.main", passing the product name. The Form it returns is kept
    ''' only in a local variable.
    ''' </summary>
    Protected Friend Sub WS_HelpCentreMI_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Switcher.Visible = False Then
                Visibility(2)
            End If

            Dim LauncherAssembly As [Assembly] = Nothing
            Dim LauncherClass As Type = Nothing

            LauncherAssembly = [Assembly].LoadFrom(CoreSTR + "\Launcher.exe")
            LauncherClass = LauncherAssembly.GetType("Launcher.main")
            Dim newform As System.Windows.Forms.Form

            newform = CType(LauncherClass.InvokeMember("Launch_HC",
            System.Reflection.BindingFlags.InvokeMethod,
            System.Type.DefaultBinder, "",
            New Object() {"Wallpaper Switcher"}),
            System.Windows.Forms.Form)

        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    Protected Friend Sub WS_Configuration_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Makes sure the window exists before the configuration dialog is launched.
            ShownSub()

            Dim LauncherAssembly As [Assembly] = Nothing
            Dim LauncherClass As Type = Nothing
            Dim newform As System.Windows.Forms.CommonDialog = Nothing

            LauncherAssembly = [Assembly].LoadFrom(CoreSTR + "\Launcher.exe")
            LauncherClass = LauncherAssembly.GetType("Launcher.main")

            newform = CType(LauncherClass.InvokeMember("Launch_Config",
            System.Reflection.BindingFlags.InvokeMethod,
            System.Type.DefaultBinder, "",
            New Object() {"Wallpaper Switcher"}),
            System.Windows.Forms.CommonDialog)
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the launcher only when no process named "Launcher" is running. Errors are ignored.
    ''' </summary>
    Protected Friend Sub WS_LauncherMI_Click(ByVal sender As Object, ByVal e As EventArgs)
        On Error Resume Next
        If Wallpaper_Switcher.ProcessRunning("Launcher") = False Then
            Process.Start(Startup.CoreSTR + "Launcher.exe")
        End If
    End Sub

    ''' <summary>
    ''' Loads the component assembly and stores it and its type on Switcher. It reads four static
    ''' string fields by name and takes the fifth link from resources. ReDim (4) creates five
    ''' elements, indices 0 to 4.
    ''' </summary>
    Private Function PelronorOnlineSetLink() As Boolean
        Try
            Switcher.CypherAssembly = [Assembly].LoadFrom(CoreSTR + "\Cypher.dll")
            Switcher.CypherType = Switcher.CypherAssembly.GetType("Cypher.Cypher")

            ReDim PelronorOnlineLinks(4)
            PelronorOnlineLinks(0) = CType(Switcher.CypherType.InvokeMember("PelronorBTN_OffLNK", System.Reflection.BindingFlags.GetField, System.Type.DefaultBinder, "", New Object() {}), String)      'Pelronor Online Link
            PelronorOnlineLinks(1) = CType(Switcher.CypherType.InvokeMember("PelronorBTN_FacLNK", System.Reflection.BindingFlags.GetField, System.Type.DefaultBinder, "", New Object() {}), String)      'Pelronor Facebook Link
            PelronorOnlineLinks(2) = CType(Switcher.CypherType.InvokeMember("PelronorBTN_TwiLNK", System.Reflection.BindingFlags.GetField, System.Type.DefaultBinder, "", New Object() {}), String)      'Pelronor Twitter Link
            PelronorOnlineLinks(3) = CType(Switcher.CypherType.InvokeMember("PelronorBTN_OffLNK_WS", System.Reflection.BindingFlags.GetField, System.Type.DefaultBinder, "", New Object() {}), String)
            PelronorOnlineLinks(4) = My.Resources.WsPelronorOnlineFlattrUsLink

            Return True
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills the links on first use. A later click retries when an earlier load failed before the
    ''' array was created. The item's numeric Tag chooses the URL, which Process.Start opens with
    ''' the default handler.
    ''' </summary>
    Private Sub WSPelronorOnlineMI(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If TypeOf sender Is System.Windows.Forms.MenuItem Then
                Dim senderMI As System.Windows.Forms.MenuItem = CType(sender, MenuItem)

                If PelronorOnlineLinks Is Nothing Then
                    PelronorOnlineSetLink()
                End If

                If Not (PelronorOnlineLinks Is Nothing) AndAlso IsNumeric(senderMI.Tag) Then
                    Process.Start(PelronorOnlineLinks(CInt(senderMI.Tag)))
                End If
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for confirmation first. Only an OK result saves state, closes and disposes the window,
    ''' removes the tray icon and ends this context's message loop.
    ''' </summary>
    Protected Friend Sub WS_Exit(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Wallpaper_Switcher.PresetMode_Text("Are you sure you want to exit?", 0, Nothing) = DialogResult.OK Then
                Call WS_Notification_ThreadExit()
                Switcher.DefClose = True
                Switcher.Close()
                Switcher.Dispose()
                WSNotification.Dispose()
                Me.ExitThreadCore()
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The Shared counterpart of WS_Configuration_Click, for callers without a Startup instance.
    ''' </summary>
    Friend Shared Sub WSConfig()
        Try

            ShownSub()

            Dim LauncherAssembly As [Assembly]
            Dim LauncherClass As Type

            LauncherAssembly = [Assembly].LoadFrom(CoreSTR + "\Launcher.exe")
            LauncherClass = LauncherAssembly.GetType("Launcher.main")

            Dim newform As System.Windows.Forms.CommonDialog
            newform = CType(LauncherClass.InvokeMember("Launch_Config",
            System.Reflection.BindingFlags.InvokeMethod,
            System.Type.DefaultBinder, "",
            New Object() {"Wallpaper Switcher"}),
            System.Windows.Forms.CommonDialog)
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    Friend Sub WSFullExit()
        WSFullExit(True)
    End Sub

    ''' <summary>
    ''' The same shutdown sequence as WS_Exit, with optional confirmation. It ends the message loop
    ''' through Application.ExitThread.
    ''' </summary>
    Friend Shared Sub WSFullExit(ByVal showConfirmation As Boolean)
        Try
            Dim WSFEComplete As Boolean = False

            If showConfirmation = True Then
                If Wallpaper_Switcher.PresetMode_Text("Are you sure you want to exit?", 0, Nothing) = DialogResult.OK Then
                    WSFEComplete = True
                End If
            Else
                WSFEComplete = True
            End If

            If WSFEComplete = True Then
                Call WS_Notification_ThreadExit()
                Switcher.DefClose = True
                Switcher.Close()
                Switcher.Dispose()
                WSNotification.Dispose()
                Application.ExitThread()
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    '---------------BEGIN WS NOTIFICATION CLICK HANDLER---------------

    Private Shared Sub WSNotify_ClickHandler(sender As Object, e As MouseEventArgs)
        Try
            If e.Button = MouseButtons.Left Then 'Check that it is the correct button, else ignore
                ' Windows' NotifyIcon reports the click of a single click with Clicks = 0, Mono's
                ' with Clicks = 1, and a double click with Clicks = 2. The first half of a double
                ' click also arrives here as a single click and starts the timer. Case 2 must stop
                ' that timer, or the single-click action would also fire.
                Select Case e.Clicks
                    Case 0, 1
                        ' isDoubleClick is True only while the double-click branch runs, for
                        ' example while SetWallpaper shows its error dialog and processes
                        ' messages. Clicks arriving then are ignored.
                        If isDoubleClick Then 'If this is a doubleclick, ignore it.
                            Exit Sub
                        End If
                        ' The timer measures the double-click window from this moment.
                        firstClickTime = Now
                        WSNotifyTimer.Start() 'This will start to check if this click was a doubleclick.

                    Case 2
                        isDoubleClick = True
                        WSNotifyTimer.Stop()
                        ' Uses the tray icon as the sender, so the slot toggles before the
                        ' wallpaper is applied.
                        SwitchImage(WSNotification, EmuMouseLeft)
                        isDoubleClick = False

                End Select
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Win32 message numbers for a left button press and a left button double click.
    ''' </summary>
    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WM_LBUTTONDBLCLK As Integer = &H203
    ''' <summary>
    ''' Its interval and Tick handler are set in the constructor.
    ''' </summary>
    Private Shared WSNotifyTimer As New Timer
    Private Shared isDoubleClick As Boolean
    Private Shared firstClickTime As Date
    Private Shared doubleClickInterval As Integer 'In milliseconds. Standard is 500 milliseconds.

    ''' <summary>
    ''' Brings a visible window to the front. A hidden window is shown only when the ShowHidden
    ''' setting allows it.
    ''' </summary>
    Private Sub WSNotifySingleClick()
        If Switcher.Visible = True Then
            Switcher.Activate()
        ElseIf ConfigShowHidden Then
            Visibility(2)
        End If
    End Sub

    Private Sub WSNotifyTimerTick()
        Try
            ' Until the interval passes, ticks do nothing and the timer keeps running. Once it
            ' passes with no double click, the single-click action runs once and the timer stops.
            If Now.Subtract(firstClickTime).TotalMilliseconds >= doubleClickInterval Then 'The time has elapsed without a doubleclick being released. This must have been a singleclick.
                isDoubleClick = False
                WSNotifySingleClick()
                WSNotifyTimer.Stop()
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub

    '---------------END WS NOTIFICATION CLICK HANDLER---------------
    '---------------BEGIN WS HARDWARE EVENTS---------------

    Private Shared Sub InternetWallpaperReload(sender As Object, e As FileSystemEventArgs)
        Switcher.BrowseWallpaper(e.FullPath, True, False, Switcher.OverrideImmediateSwitch.DONT_OVERRIDE)
    End Sub
End Class
End Namespace
