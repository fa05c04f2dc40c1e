' Stand-in for the vendor's Cypher.Pelronor.Controls.TextFadeLabel (a label whose text fades).
Imports System.Diagnostics

Namespace Cypher.Pelronor.Controls
    Public Class TextFadeLabel
        Inherits Label

        Public MinimumTextOpacity As Integer = 100
        Public MaximumTextOpacity As Integer = 255
        Public FadeTimerWaitEnter As Double = 0.3   ' seconds a fade-in takes
        Public FadeTimerWaitExit As Double = 0.3    ' seconds a fade-out takes
        Public EnableAutoFadeEffect As Boolean = True

        Private _opacity As Integer = 255
        Private _normal As Color = SystemColors.ControlText
        Private _active As Color = SystemColors.ControlText
        Private _toolTip As ToolTip
        Private _pressed As Boolean
        Private WithEvents FadeTimer As New Timer With {.Interval = 15}
        Private ReadOnly FadeClock As New Stopwatch()
        Private _fadeFrom, _fadeTo As Integer
        Private _fadeSeconds As Double

        Public Property TextOpacity As Integer
            Get
                Return _opacity
            End Get
            Set(value As Integer)
                _opacity = Math.Max(0, Math.Min(255, value))
                ApplyColor()
            End Set
        End Property

        Public Property TextColorNormal As Color
            Get
                Return _normal
            End Get
            Set(value As Color)
                _normal = value
                ApplyColor()
            End Set
        End Property

        Public Property TextColorActive As Color
            Get
                Return _active
            End Get
            Set(value As Color)
                _active = value
                ApplyColor()
            End Set
        End Property

        ' The label puts its own text on this tooltip.
        Public Property TextFadeToolTip As ToolTip
            Get
                Return _toolTip
            End Get
            Set(value As ToolTip)
                _toolTip = value
                If _toolTip IsNot Nothing Then _toolTip.SetToolTip(Me, Text)
            End Set
        End Property

        Public Sub BeginFadeEnter(Optional immediate As Boolean = False)
            StartFade(MaximumTextOpacity, FadeTimerWaitEnter, immediate)
        End Sub

        Public Sub BeginFadeExit(Optional immediate As Boolean = False)
            StartFade(MinimumTextOpacity, FadeTimerWaitExit, immediate)
        End Sub

        ' Pressed text is drawn darker until released.
        Public Sub BeginTextEffectPress()
            _pressed = True
            ApplyColor()
        End Sub

        Public Sub BeginTextEffectRelease()
            _pressed = False
            ApplyColor()
        End Sub

        Private Sub StartFade(target As Integer, seconds As Double, immediate As Boolean)
            FadeTimer.Stop()
            If immediate OrElse seconds <= 0 Then
                TextOpacity = target
                Return
            End If
            _fadeFrom = _opacity
            _fadeTo = target
            _fadeSeconds = seconds
            FadeClock.Restart()
            FadeTimer.Start()
        End Sub

        Private Sub FadeTimer_Tick(sender As Object, e As EventArgs) Handles FadeTimer.Tick
            Dim t As Double = Math.Min(1.0, FadeClock.Elapsed.TotalSeconds / _fadeSeconds)
            TextOpacity = CInt(_fadeFrom + (_fadeTo - _fadeFrom) * t)
            If t >= 1.0 Then FadeTimer.Stop()
        End Sub

        ' Colour: Normal at the minimum opacity to Active at the maximum, with the opacity as a
        ' blend toward the background (the parent's when the label's is transparent).
        Private Sub ApplyColor()
            Dim span As Integer = MaximumTextOpacity - MinimumTextOpacity
            Dim t As Double = If(span = 0, 1.0, Math.Max(0.0, Math.Min(1.0, (_opacity - MinimumTextOpacity) / span)))
            Dim c As Color = Mix(_normal, _active, t)
            Dim back As Color = BackColor
            If back.A < 255 Then back = If(Parent IsNot Nothing, Parent.BackColor, SystemColors.Control)
            c = Mix(back, c, _opacity / 255.0)
            If _pressed Then c = Mix(c, Color.Black, 0.35)
            ForeColor = c
        End Sub

        Private Shared Function Mix(a As Color, b As Color, t As Double) As Color
            Return Color.FromArgb(CInt(a.R + (CInt(b.R) - a.R) * t), CInt(a.G + (CInt(b.G) - a.G) * t), CInt(a.B + (CInt(b.B) - a.B) * t))
        End Function

        ' Drawn without Mono's whole-line limit, which leaves a label shorter than its font's
        ' line blank; the text is clipped to the label as on Windows.
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Using brush As New SolidBrush(ForeColor), format As New StringFormat(StringFormatFlags.NoWrap)
                format.Trimming = StringTrimming.EllipsisCharacter
                e.Graphics.DrawString(Text, Font, brush, ClientRectangle, format)
            End Using
        End Sub

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            If _toolTip IsNot Nothing Then _toolTip.SetToolTip(Me, Text)
        End Sub

        Protected Overrides Sub OnParentChanged(e As EventArgs)
            MyBase.OnParentChanged(e)
            ApplyColor()
        End Sub

        Protected Overrides Sub OnParentBackColorChanged(e As EventArgs)
            MyBase.OnParentBackColorChanged(e)
            ApplyColor()
        End Sub

        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            MyBase.OnMouseEnter(e)
            If EnableAutoFadeEffect Then BeginFadeEnter()
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            MyBase.OnMouseLeave(e)
            If EnableAutoFadeEffect Then BeginFadeExit()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then FadeTimer.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
