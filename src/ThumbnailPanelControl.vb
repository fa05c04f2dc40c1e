''' <summary>
''' A Panel that draws entirely in WM_PAINT through an optimized double buffer, to reduce flicker.
''' </summary>
Public Class ThumbnailPanelControl
    Inherits Panel

    Public Sub New()
        MyBase.New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

End Class
