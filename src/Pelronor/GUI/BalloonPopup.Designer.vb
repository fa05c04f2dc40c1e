Namespace Pelronor.GUI
    Partial Public Class BalloonPopup

        ''' <summary>
        ''' A borderless form outside the taskbar, shown over its owner, with the close button
        ''' and the fade timer its other part uses.
        ''' </summary>
        Public Sub New()
            Me.SuspendLayout()
            Me.balloonTimer = New System.Windows.Forms.Timer With {.Interval = 50}
            Me.BalloonCloseButton = New Label
            Me.BalloonToolTip = New ToolTip
            Me.FormBorderStyle = FormBorderStyle.None
            Me.ShowInTaskbar = False
            Me.StartPosition = FormStartPosition.Manual
            Me.BalloonLoadControls()
            Me.ResumeLayout(False)
        End Sub

        ''' <summary>
        ''' Shown balloons take the focus, as Show gives it on Windows, so that Escape and
        ''' ExitOnDeactivate reach them under Mono's window managers too.
        ''' </summary>
        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            MyBase.OnShown(e)
            Me.Activate()
        End Sub

        ''' <summary>
        ''' The drag start: OnMouseMove adds mouseOffset to MousePosition to place the balloon.
        ''' </summary>
        Private Sub BalloonControlMouseDownEvent(ByVal sender As Object, ByVal e As MouseEventArgs)
            If e.Button = MouseButtons.Left Then
                Me.mouseOffset = New Point(Me.Location.X - MousePosition.X, Me.Location.Y - MousePosition.Y)
                If Me.ShowMovementCursor Then Me.Cursor = Cursors.SizeAll
            End If
        End Sub

    End Class
End Namespace
