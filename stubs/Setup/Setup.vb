' Stand-in for the vendor's installer and for what Windows keeps per user: writes the registry
' values the program reads (Mono keeps its registry in files) and makes the per-user folders.
Imports System
Imports System.IO
Imports Microsoft.Win32

Module Setup
    Sub Main()
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
        Dim coreStr As String = bin & Path.DirectorySeparatorChar
        Dim installStr As String = Path.GetDirectoryName(bin) & Path.DirectorySeparatorChar
        Dim appData As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        Directory.CreateDirectory(appData)
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.Desktop))
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "CoreSTR", coreStr)
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Pelronor", "InstallSTR", installStr)
        Registry.SetValue("HKEY_CURRENT_USER\Volatile Environment", "APPDATA", appData)
        Console.WriteLine("CoreSTR=" & coreStr)
        Console.WriteLine("InstallSTR=" & installStr)
        Console.WriteLine("APPDATA=" & appData)
    End Sub
End Module
