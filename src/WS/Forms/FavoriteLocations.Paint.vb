Imports System.Drawing.Drawing2D

Namespace WS.Forms

Partial Public Class FavoriteLocations

    ''' <summary>
    ''' Paints the background as a gradient to BackgroundFillColor2 and a frame around the list.
    ''' </summary>
    Private Sub Me_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        If Me.BackgroundFillBrush Is Nothing Then Me.Me_Resize()
        e.Graphics.FillRectangle(Me.BackgroundFillBrush, Me.ClientRectangle)
        e.Graphics.FillRectangle(Brushes.White, Me.MainListBackgroundRectangle)
        e.Graphics.DrawRectangle(Pens.Silver, Me.MainListBackgroundRectangle)
    End Sub

    ''' <summary>
    ''' Keeps the frame, the brush and the centred header to the new size.
    ''' </summary>
    Private Sub Me_Resize()
        If Me.ClientSize.Width <= 0 OrElse Me.ClientSize.Height <= 0 Then Return
        If Me.BackgroundFillBrush IsNot Nothing Then Me.BackgroundFillBrush.Dispose()
        Me.BackgroundFillBrush = New LinearGradientBrush(Me.ClientRectangle, Me.BackColor, _
            Me.BackgroundFillColor2, LinearGradientMode.Vertical)
        If Me.MainListView IsNot Nothing Then
            Me.MainListBackgroundRectangle = Me.MainListView.Bounds
            Me.MainListBackgroundRectangle.Inflate(1, 1)
        End If
        If Me.HeaderLabel IsNot Nothing Then Me.Header = Me.Header
        Me.Invalidate()
    End Sub

End Class

End Namespace
