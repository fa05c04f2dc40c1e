' Stand-in for the vendor's Launcher.exe host program (Help Centre and configuration windows).
Namespace Launcher
    Public Class main
        Public Shared Sub Main()
            Application.Run(Window("Pelronor Launcher (stand-in)"))
        End Sub

        Public Shared Function Launch_HC(product As String) As Form
            Dim f As Form = Window(product & " - Help Centre (stand-in)")
            f.Show()
            Return f
        End Function

        Public Shared Function Launch_Config(product As String) As CommonDialog
            Window(product & " - Configuration (stand-in)").Show()
            Return Nothing
        End Function

        Private Shared Function Window(title As String) As Form
            Dim f As New Form With {.Text = title, .Width = 420, .Height = 200}
            f.Controls.Add(New Label With {.Text = title, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
            Return f
        End Function
    End Class
End Namespace
