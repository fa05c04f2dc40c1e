' Stand-in for the vendor's Cypher.Pelronor.Controls.HoverImage picture box.
Namespace Cypher.Pelronor.Controls
    Public Class HoverImage
        Inherits PictureBox

        Private _showLink As Boolean

        ' While True, a small link mark (a box with an arrow) is drawn in the bottom-right corner.
        Public Property ShowLink As Boolean
            Get
                Return _showLink
            End Get
            Set(value As Boolean)
                If value <> _showLink Then
                    _showLink = value
                    Invalidate()
                End If
            End Set
        End Property

        Protected Overrides Sub OnPaint(pe As PaintEventArgs)
            MyBase.OnPaint(pe)
            If Not _showLink Then Return
            Dim r As New Rectangle(Width - 15, Height - 15, 11, 11)
            pe.Graphics.FillRectangle(Brushes.White, r)
            pe.Graphics.DrawRectangle(Pens.Black, r)
            pe.Graphics.DrawLine(Pens.Black, r.Left + 3, r.Bottom - 3, r.Right - 3, r.Top + 3)
            pe.Graphics.DrawLine(Pens.Black, r.Right - 3, r.Top + 3, r.Right - 7, r.Top + 3)
            pe.Graphics.DrawLine(Pens.Black, r.Right - 3, r.Top + 3, r.Right - 3, r.Top + 7)
        End Sub
    End Class
End Namespace
