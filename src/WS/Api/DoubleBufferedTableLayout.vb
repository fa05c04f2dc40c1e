' A TableLayoutPanel that turns on double buffering and all-in-WM_PAINT drawing as soon as it is
' constructed.
Option Strict On
Option Explicit On
Option Infer Off

Namespace WS.Api

    Public Class DoubleBufferedTableLayout
        Inherits TableLayoutPanel

        Public Sub New()
            DoubleBuffered = True
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        End Sub

    End Class

End Namespace
