' Stand-in for the vendor's EFH.exe (Pelronor framework hook): does nothing and exits.
Module EFH
    Sub Main()
    End Sub
End Module
