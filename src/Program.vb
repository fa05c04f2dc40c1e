''' <summary>
''' The program's start: the tray context runs on an STA thread.
''' </summary>
Friend NotInheritable Class Program

    <STAThread()>
    Shared Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        ' "/benchtest" times every switch into a results file on the desktop.
        WS.Startup.ArgsBenchTest = args.Contains("/benchtest", StringComparer.OrdinalIgnoreCase)

        AddHandler WS.Startup.Config_Timer.Tick, AddressOf WS.Startup.Config_Timer_Tick
        WS.Startup.Config_Timer.Start()

        Application.Run(New WS.Startup())
    End Sub

End Class
