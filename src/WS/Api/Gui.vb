Namespace WS.Api

    ''' <summary>
    ''' Window-side helpers of the Switcher form: its display name, the wallpaper file browser and
    ''' its visibility.
    ''' </summary>
    Public Class Gui

        Private ReadOnly switcherForm As Switcher

        Public Sub New(ByVal form As Switcher)
            switcherForm = form
        End Sub

        ''' <summary>
        ''' The title ApplyRegistrySettings gives the window: the full name with classic titles,
        ''' else "WS " and the first three characters of ProductVersion.
        ''' </summary>
        Public Shared Function GetDisplayName() As String
            If Startup.ConfigRetro Then
                Return "Wallpaper Switcher"
            End If
            Return "WS " & Application.ProductVersion.Substring(0, 3)
        End Function

        ''' <summary>
        ''' A new dialog for the image types the window accepts by drag and drop. It is not shown
        ''' here; the caller calls ShowDialog.
        ''' </summary>
        Public Shared Function ShowWallpaperBrowser() As OpenFileDialog
            Return New OpenFileDialog With {
                .Title = GetDisplayName() & " - Browse",
                .Filter = "Image Files|*.bmp;*.gif;*.jpeg;*.jpg;*.png;*.tif|All Files|*.*"}
        End Function

        Public Function IsVisible() As Boolean
            Return switcherForm.Visible
        End Function

    End Class

End Namespace
