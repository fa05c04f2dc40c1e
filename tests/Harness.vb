Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports WallpaperSwitcher.WS

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the stand-ins' registry values, fresh settings and per-user files, one
''' UI thread for every form (My.Forms keeps one Switcher per thread), and answers to dialogs.
''' </summary>
Friend Module Harness

    Friend ReadOnly OutputFolder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
    Friend ReadOnly AppDataFolder As String = Path.Combine(OutputFolder, "home", "appdata")
    Friend ReadOnly PicturesFolder As String = Path.Combine(OutputFolder, "home", "pictures")
    Friend ReadOnly DesktopFile As String = Path.Combine(OutputFolder, "home", "user32-desktop")
    Friend Const SettingsKey As String = "HKEY_CURRENT_USER\Software\Pelronor\Wallpaper Switcher"
    Friend Const FavoritesKey As String = "Software\Pelronor\Wallpaper Switcher\Favorites"

    Private uiControl As Control
    ''' <summary>
    ''' Captions and texts of the dialogs Answer closed, in order.
    ''' </summary>
    Friend ReadOnly AnsweredDialogs As New List(Of String)

    ''' <summary>
    ''' Runs the action on the UI thread, after the stand-ins' values, empty settings with their
    ''' defaults (prompts off) and an empty per-user folder are in place.
    ''' </summary>
    Friend Sub RunFresh(ByVal action As Action)
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "CoreSTR", OutputFolder)
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "InstallSTR", OutputFolder)
        Registry.SetValue("HKEY_CURRENT_USER\Volatile Environment", "APPDATA", AppDataFolder)
        Registry.CurrentUser.DeleteSubKeyTree("Software\Pelronor\Wallpaper Switcher", False)
        Registry.CurrentUser.DeleteSubKeyTree("Control Panel", False)
        ' No prompts and no switch on select, also after the program reloads its settings.
        Registry.SetValue(SettingsKey & "\Config", "WallpaperPrompts", 0, RegistryValueKind.DWord)
        Registry.SetValue(SettingsKey & "\Config", "SwitchOnSelect", 0, RegistryValueKind.DWord)
        If Directory.Exists(AppDataFolder) Then Directory.Delete(AppDataFolder, True)
        Directory.CreateDirectory(AppDataFolder)
        Directory.CreateDirectory(PicturesFolder)
        File.Delete(DesktopFile)
        Environment.SetEnvironmentVariable("USER32_DESKTOP_FILE", DesktopFile)
        AnsweredDialogs.Clear()
        RunOnUi(Sub()
                    Startup.LoadRegistrySettings()
                    action()
                End Sub)
    End Sub

    Private Sub RunOnUi(ByVal action As Action)
        Dim failure As ExceptionDispatchInfo = Nothing
        If uiControl Is Nothing Then
            Dim ready As New ManualResetEventSlim()
            ' A UI thread that can't open the display reports it here, instead of leaving the wait.
            Dim ui As New Thread(Sub()
                                     Try
                                         Dim control As New Control()
                                         control.CreateControl()
                                         uiControl = control
                                     Catch ex As Exception
                                         failure = ExceptionDispatchInfo.Capture(ex)
                                         Return
                                     Finally
                                         ready.Set()
                                     End Try
                                     Application.Run()
                                 End Sub) With {.IsBackground = True}
            ui.SetApartmentState(ApartmentState.STA)
            ui.Start()
            ready.Wait()
            If failure IsNot Nothing Then failure.Throw()
        End If
        uiControl.Invoke(Sub()
                             Try
                                 action()
                             Catch ex As Exception
                                 failure = ExceptionDispatchInfo.Capture(ex)
                             End Try
                         End Sub)
        If failure IsNot Nothing Then failure.Throw()
    End Sub

    ''' <summary>
    ''' The program's window: the UI thread's default Switcher.
    ''' </summary>
    Friend ReadOnly Property Window As Switcher
        Get
            Return Global.WallpaperSwitcher.My.MyProject.Forms.Switcher
        End Get
    End Property

    ''' <summary>
    ''' The window, loaded and shown, on slot One.
    ''' </summary>
    Friend Function ShownSwitcher() As Switcher
        Dim form As Switcher = Window
        form.Show()
        form.SetWallpaperSlot("One")
        Return form
    End Function

    ''' <summary>
    ''' The shown window with a new picture of the given size loaded into slot One, without dialogs.
    ''' </summary>
    Friend Function LoadIntoSlotOne(ByVal name As String, Optional ByVal width As Integer = 320, Optional ByVal height As Integer = 200) As Switcher
        Dim form As Switcher = ShownSwitcher()
        Assert.True(form.BrowseWallpaper(WritePicture(name, width, height), True, True, Switcher.OverrideImmediateSwitch.OVERRIDE_SKIP))
        Return form
    End Function

    ''' <summary>
    ''' Clicks the button named buttonText in each modal dialog that opens while action runs.
    ''' </summary>
    Friend Sub Answer(ByVal buttonText As String, ByVal action As Action)
        Using answering As New Windows.Forms.Timer With {.Interval = 100}
            AddHandler answering.Tick,
                Sub()
                    For Each dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList()
                        Dim button As Button = AllControls(dialog).OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = buttonText)
                        If button IsNot Nothing Then
                            AnsweredDialogs.Add(dialog.Text & ": " & String.Join(" ", AllControls(dialog).Select(Function(c) c.Text)))
                            button.PerformClick()
                        End If
                    Next
                End Sub
            answering.Start()
            action()
        End Using
    End Sub

    Private Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>
    ''' Lets timers and paints run for the given time.
    ''' </summary>
    Friend Sub Pump(ByVal milliseconds As Integer)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        While clock.ElapsedMilliseconds < milliseconds
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>
    ''' Calls a non-public member, such as a control's OnClick or a private handler.
    ''' </summary>
    Friend Function CallHidden(ByVal target As Object, ByVal name As String, ParamArray args As Object()) As Object
        Dim type As Type = If(TypeOf target Is Type, CType(target, Type), target.GetType())
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static
        While type.GetMethods(flags).All(Function(m) m.Name <> name OrElse m.GetParameters().Length <> args.Length)
            type = type.BaseType
        End While
        Dim method As MethodInfo = type.GetMethods(flags).First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
        Return method.Invoke(If(TypeOf target Is Type, Nothing, target), args)
    End Function

    ''' <summary>
    ''' Writes a picture whose pixel (x, y) is (x Mod 256, y Mod 256, (x \ 256) * 16 + y \ 256).
    ''' </summary>
    Friend Function WritePicture(ByVal name As String, ByVal width As Integer, ByVal height As Integer) As String
        Dim file As String = Path.Combine(PicturesFolder, name)
        Dim pixels(width * height - 1) As Integer
        For y As Integer = 0 To height - 1
            For x As Integer = 0 To width - 1
                pixels(y * width + x) = PixelAt(x, y).ToArgb()
            Next
        Next
        Using picture As New Bitmap(width, height, Imaging.PixelFormat.Format32bppArgb)
            Dim data As Imaging.BitmapData = picture.LockBits(New Rectangle(0, 0, width, height), Imaging.ImageLockMode.WriteOnly, picture.PixelFormat)
            Runtime.InteropServices.Marshal.Copy(pixels, 0, data.Scan0, pixels.Length)
            picture.UnlockBits(data)
            picture.Save(file, Imaging.ImageFormat.Png)
        End Using
        Return file
    End Function

    Friend Function PixelAt(ByVal x As Integer, ByVal y As Integer) As Color
        Return Color.FromArgb(x Mod 256, y Mod 256, (x \ 256) * 16 + y \ 256)
    End Function

    Friend Function DesktopWallpaper() As String
        Return File.ReadAllLines(DesktopFile).First(Function(l) l.StartsWith("Wallpaper=")).Substring(10)
    End Function

End Module
