' Shows a balloon-shaped window, a rectangle with a downward arrow, placed above a calling control
' on its owner form and painted with a fill brush and a border pen. Setting BalloonWidth,
' BalloonHeight or ArrowLocationX rebuilds the window region and client size through CreateRegion,
' and OnPaint fills that region and outlines a matching polygon. BalloonStartPosition,
' BalloonLocation and CenterBalloontoParent place the window from the caller's screen position, so
' the size, Owner and BalloonCaller must be set before them. Dragging in OnMouseMove, which
' AddMovementHandler can also feed from child controls, moves the balloon only while its arrow is
' over the caller, and OnMouseUp snaps it back inside the caller's edges. Closing by the close
' button, Escape or deactivation first fades the window with balloonTimer, and the fadeComplete
' flag lets the final Close pass through to the base handler.
#Region " Balloon SkinForm "

Option Explicit On
Imports System
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace Pelronor.GUI
    Partial Public Class BalloonPopup
        Inherits Form

#Region " ========================== Declarations ========================== "

        ''' <summary>
        ''' Window class style bit that CreateParams ORs into ClassStyle when EnableDropShadow is
        ''' True and masks out when it is False.
        ''' </summary>
        Const popupDropShadow As Integer = &H20000

        ''' <summary>
        ''' Added to the screen cursor position in OnMouseMove to give the new window Location while
        ''' dragging.
        ''' </summary>
        Private mouseOffset As Point
        ''' <summary>
        ''' When one of these is False, OnMouseMove keeps that axis at the current Location while
        ''' dragging; OnMouseMove also sets AllowMovementY to False on the first left-button move.
        ''' </summary>
        Protected Friend Property AllowMovementX As Boolean
        Protected Friend Property AllowMovementY As Boolean

        ''' <summary>
        ''' Backing values for BalloonWidth, BalloonHeight and ArrowLocationX; CreateRegion and
        ''' OnPaint read these fields directly, and CreateRegion makes the client area 2 pixels
        ''' wider and 10 taller than them to make room for the arrow.
        ''' </summary>
        Private regionWidth As Integer
        Private regionHeight As Integer
        Private regionArrowX As Integer
        Private balloonOwner As Control
        ''' <summary>
        ''' Extra offset added to the arrow position in the placement, drag and snap arithmetic,
        ''' shifting where the arrow may sit relative to the caller's edges.
        ''' </summary>
        Private bPadding As Point
        ''' <summary>
        ''' Caller's screen position, refreshed by the BalloonStartPosition setter only when both
        ''' Owner and BalloonCaller are set; otherwise the value stored earlier, initially (0,0), is
        ''' used.
        ''' </summary>
        Private tempLocation As Point
        Private bFillBrush As Drawing.Brush
        ''' <summary>
        ''' Bottom colour of the default gradient that BalloonFillBrush builds when it is given
        ''' Nothing.
        ''' </summary>
        Private bFillBrushDark As Drawing.Color
        Private bFillBorder As Pen
        Private bStartPosition As BalloonStartPositionStates
        Private bLocation As Point
        ''' <summary>
        ''' Flag shared by OnFormClosing, BalloonClose and balloonTimer_Tick: False while a close
        ''' must still fade, True once the fade is done or skipped, after which close requests go to
        ''' the base handler.
        ''' </summary>
        Private fadeComplete As Boolean

        Public Property BalloonCloseButton As Label
        Public Property BalloonToolTip As ToolTip
        Protected Friend Property EnableDropShadow As Boolean
        Protected Friend Property ExitOnDeactivate As Boolean
        Protected Friend Property ShowMovementCursor As Boolean

        Protected Friend Property BalloonGradientBlackLight As Drawing.Color
        Protected Friend Property BalloonGradientBlackDark As Drawing.Color

        ''' <summary>
        ''' mousePos holds the drag target worked out in OnMouseMove; pastMousePos keeps the target
        ''' from the move before.
        ''' </summary>
        Private pastMousePos As Point
        Private mousePos As Point

        ''' <summary>
        ''' Drives the fade-out: each Tick lowers Opacity, and the Tick that reaches the threshold
        ''' calls Close.
        ''' </summary>
        Private WithEvents balloonTimer As System.Windows.Forms.Timer

#End Region

#Region " ========================== Balloon Properties ========================== "

        ''' <summary>
        ''' Each assignment rebuilds the region at once, so setting width, height and arrow position
        ''' one after another runs CreateRegion three times, each time with whatever the other two
        ''' fields hold then.
        ''' </summary>
        Protected Friend Property BalloonHeight As Integer
            Set(ByVal value As Integer)
                regionHeight = value
                CreateRegion()
            End Set
            Get
                Return regionHeight
            End Get
        End Property

        Protected Friend Property BalloonWidth As Integer
            Set(ByVal value As Integer)
                regionWidth = value
                CreateRegion()
            End Set
            Get
                Return regionWidth
            End Get
        End Property

        ''' <summary>
        ''' Left offset of the arrow within the shape: CreateRegion runs the arrow base from client
        ''' x arrow + 8 to arrow + 27 with its tip at arrow + 17, so 82 puts the tip at x 99.
        ''' </summary>
        Protected Friend Property ArrowLocationX As Integer
            Set(ByVal value As Integer)
                regionArrowX = value
                CreateRegion()
            End Set
            Get
                Return regionArrowX
            End Get
        End Property

        ''' <summary>
        ''' Nothing selects a vertical gradient from WhiteSmoke at the top to bFillBrushDark at the
        ''' current client height; the gradient is fixed to that height, so assign it after the size
        ''' is final, because it does not follow a later resize.
        ''' </summary>
        Protected Friend Property BalloonFillBrush As Drawing.Brush
            Set(ByVal value As Drawing.Brush)
                Try
                    If value Is Nothing Then
                        bFillBrush = New System.Drawing.Drawing2D. _
                            LinearGradientBrush(New Point(0, 0), _
                            New Point(0, Me.ClientSize.Height), _
                            System.Drawing.Color.WhiteSmoke, _
                            bFillBrushDark)
                    Else
                        bFillBrush = value
                    End If
                    Me.Refresh()
                Catch ex As Exception
                    Console.WriteLine(ex.ToString)
                End Try
            End Set
            Get
                Return bFillBrush
            End Get
        End Property

        ''' <summary>
        ''' Nothing falls back to the shared Pens.DarkGray; OnPaint draws the outline with this pen.
        ''' </summary>
        Protected Friend Property BalloonFillBorder As Pen
            Set(ByVal value As Pen)
                Try
                    If value Is Nothing Then
                        bFillBorder = Pens.DarkGray
                    Else
                        bFillBorder = value
                    End If
                    Me.Refresh()
                Catch ex As Exception
                    Console.WriteLine(ex.ToString)
                End Try
            End Set
            Get
                Return bFillBorder
            End Get
        End Property

        ''' <summary>
        ''' Control the balloon points at. Its Location is turned into screen coordinates with
        ''' Owner.PointToScreen throughout, which gives its real place only when it sits directly on
        ''' the Owner form; the drag and snap code needs both set.
        ''' </summary>
        Protected Friend Property BalloonCaller As Control
            Set(ByVal value As Control)
                balloonOwner = value
            End Set
            Get
                Return balloonOwner
            End Get
        End Property

        Protected Friend Property BalloonPadding As Point
            Set(ByVal value As Point)
                bPadding = value
            End Set
            Get
                Return bPadding
            End Get
        End Property

        ''' <summary>
        ''' Placement happens inside this setter, using the ClientSize current at that moment, so
        ''' set the size, Owner and caller before this property; assigning it again re-runs the
        ''' placement. The setter has no Try, so a missing Owner in the Left and Right cases throws
        ''' to the caller.
        ''' </summary>
        Protected Friend Property BalloonStartPosition As BalloonStartPositionStates
            Set(ByVal value As BalloonStartPositionStates)
                bStartPosition = value
                ' The caller's place on screen, which AboveCallingControl and CenterCallingControl
                ' place the balloon against.
                If Owner IsNot Nothing AndAlso BalloonCaller IsNot Nothing Then tempLocation = Owner.PointToScreen(BalloonCaller.Location)

                'Set system default positions
                If bStartPosition <> BalloonStartPositionStates.WindowsDefaultPosition Then Me.StartPosition = FormStartPosition.Manual

                Select Case bStartPosition
                    ' This is the one state that leaves positioning to Windows Forms; every other
                    ' state switched to Manual just above.
                    Case BalloonStartPositionStates.WindowsDefaultPosition
                        Me.StartPosition = FormStartPosition.CenterParent

                    ' Example: caller at screen (300, 400) and client height 110 give Location
                    ' (285, 305).
                    Case BalloonStartPositionStates.AboveCallingControl
                        'Set Balloon to Default Above Calling Control
                        Me.Location = New Point(tempLocation.X - 15, _
                                                tempLocation.Y - _
                                                Me.ClientSize.Height + 15)
                    ' Example: caller X 300, ArrowLocationX 82 and padding 0 give Location.X 218,
                    ' the same X OnMouseUp snaps to when the arrow passes the caller's left edge.
                    Case BalloonStartPositionStates.AboveCallingControlLeft
                        If Not (BalloonCaller Is Nothing) Then
                            With Owner.PointToScreen(BalloonCaller.Location)
                                Me.Location = New Point( _
                                    .X - ArrowLocationX - bPadding.X, _
                                    .Y - Me.ClientSize.Height + 15)
                            End With
                        End If
                    Case BalloonStartPositionStates.AboveCallingControlRight
                        If Not (BalloonCaller Is Nothing) Then
                            ' Places the arrow inside the caller's right edge, where OnMouseUp
                            ' snaps back a right overshoot, at the height of AboveCallingControlLeft.
                            With Owner.PointToScreen(BalloonCaller.Location)
                                ' Example: caller X 300, width 80, ArrowLocationX 82 and padding 0
                                ' give Location.X 380 - 107 = 273, the right-hand limit
                                ' OnMouseMove still accepts.
                                Me.Location = New Point( _
                                    .X + BalloonCaller.Width - (ArrowLocationX + 10 + 15) - bPadding.X, _
                                    .Y - Me.ClientSize.Height + 15)
                            End With
                        End If
                    Case BalloonStartPositionStates.CenterCallingControl
                        ' Runs first because it sets ArrowLocationX, which rebuilds the region and
                        ' sets ClientSize before the X below reads ClientSize.Width; BalloonCaller
                        ' must be set for this case.
                        CenterArrowLocationX()
                        ' Example: caller X 300, width 80 and client width 202 give CInt(40 - 101)
                        ' = -61, so X = 241, and the arrow tip at client x 99 lands at screen x
                        ' 340, the caller's centre.
                        Me.Location = New Point(tempLocation.X + CInt( _
                                                (BalloonCaller.Width / 2) - _
                                          (Me.ClientSize.Width / 2)) + 2, _
                                                tempLocation.Y - _
                                                Me.ClientSize.Height + 15)

                End Select

            End Set
            Get
                Return bStartPosition
            End Get
        End Property

        Protected Friend Enum BalloonStartPositionStates
            WindowsDefaultPosition
            AboveCallingControl
            AboveCallingControlLeft
            AboveCallingControlRight
            CenterCallingControl
        End Enum

        ''' <summary>
        ''' Get returns the arrow anchor on screen: Location moved right by ArrowLocationX + 12 plus
        ''' padding and down by the client height less 8 plus padding; Location (241, 305), arrow
        ''' 82, height 110 and no padding give (335, 407).
        ''' </summary>
        Protected Friend Property BalloonLocation As Point
            Get
                'Defined location relative to parent display control
                Dim tempLocation As Point = Me.Location
                tempLocation.X += (Me.ArrowLocationX + 12) + bPadding.X
                tempLocation.Y += (Me.ClientSize.Height - 8) + bPadding.Y
                Return tempLocation
            End Get
            Set(ByVal value As Point)
                ' The setter takes an anchor point and works back to Location, pulling any anchor
                ' that lies left of or above the caller's top-left corner plus padding back onto
                ' that corner.
                bLocation = value

                'Increasting sensitivity of border detection.
                Dim balloonLocationX As Integer = value.X - (ArrowLocationX + 18)
                Dim balloonLocationY As Integer = value.Y - (Me.ClientSize.Height - 8)

                'Checking X-Movement. I'm adjusting the border sensitivity
                'relative to the left and bottom (detection) padding
                If (Not (BalloonCaller Is Nothing)) Then
                    'Editing left border sensitivity to screen parent
                    Dim parentLocation As Point = _
                        Owner.PointToScreen(BalloonCaller.Location)

                    ' Example: caller at (300, 400), padding 0: anchor X 250 lies left of 300, so
                    ' X becomes 300 - 100 = 200, the Location an anchor at exactly 300 would give.
                    If (value.X) < (parentLocation.X) + (bPadding.X) Then
                        balloonLocationX = (parentLocation.X) - _
                           (ArrowLocationX + 18) + bPadding.X
                    End If

                    'Checking for Y-movement
                    If (value.Y) < (parentLocation.Y) + (bPadding.Y) Then
                        ' Same for Y: with client height 110 an anchor above y 400 gives
                        ' Location.Y 400 - 102 = 298.
                        balloonLocationY = (parentLocation.Y) - _
                            (Me.ClientSize.Height - 8) + bPadding.Y
                    End If
                    Console.WriteLine(regionHeight.ToString())
                End If

                ' With no BalloonCaller the unclamped values from the start of the setter are
                ' used.
                Me.Location = New Point(balloonLocationX, balloonLocationY)
            End Set
        End Property

#End Region

#Region " ========================== BalloonSkinForm Methods ========================== "

        'Adds the drop shadow class style when enabled
        Protected Overrides ReadOnly Property CreateParams() As CreateParams
            Get
                ' Windows Forms reads CreateParams when the window handle is created, so changing
                ' EnableDropShadow afterwards takes effect only once the handle is recreated.
                Dim cp As CreateParams = MyBase.CreateParams
                If EnableDropShadow Then
                    cp.ClassStyle = cp.ClassStyle Or popupDropShadow
                Else
                    ' This clears only the shadow bit; the base's class styles, such as double
                    ' clicks, stay.
                    cp.ClassStyle = cp.ClassStyle And Not popupDropShadow
                End If
                Return cp
            End Get
        End Property

        'Forces Deactivate routine to evaluate to passed form
        Protected Overrides Sub OnDeactivate(ByVal e As EventArgs)
            ' Calling the override directly with Nothing takes its fade path; the Deactivate event
            ' itself still fires through the base call below.
            If ExitOnDeactivate Then Me.OnFormClosing(Nothing)
            MyBase.OnDeactivate(e)
        End Sub

        'Overridden formclosing method
        'Used to handle balloon transition effect on parent-form closing
        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            ' A close with Nothing (close button, Escape, deactivate) or with reason UserClosing
            ' starts the fade on the first pass. Any other reason, such as the owner or the
            ' application closing, sets fadeComplete and goes straight to the base handler,
            ' because the timer could not run. Starting the timer does not close anything, and a
            ' UserClosing close is cancelled; the Tick handler calls Close, which comes back here
            ' with fadeComplete True.
            Try
                If (Not fadeComplete AndAlso Not e Is Nothing) AndAlso _
                    Not e.CloseReason = CloseReason.UserClosing Then
                    fadeComplete = True
                End If
                If Not fadeComplete Then
                    If Not e Is Nothing Then e.Cancel = True
                    ' Start on a timer that is already running leaves it running, so a repeated
                    ' close request during the fade neither restarts nor speeds it up.
                    Me.balloonTimer.Start()
                Else
                    'Call Base-Class OnFormClosing Event
                    MyBase.OnFormClosing(e)
                End If
            Catch ex As Exception
                ' Any failure while setting up the fade hands the event to the base handler
                ' without cancelling it.
                Console.WriteLine(ex.ToString)
                'Call Base-Class OnFormClosing Event
                MyBase.OnFormClosing(e)
            End Try
        End Sub

        ''' <summary>
        ''' Snaps the balloon sideways so the arrow is back over the caller: the left test compares
        ''' Location.X + ArrowLocationX with the caller's left edge, the right test compares
        ''' Location.X + ArrowLocationX + 28 plus padding with its right edge; Y is not changed.
        ''' Owner and BalloonCaller must be set, otherwise the exception is logged and nothing
        ''' moves.
        ''' </summary>
        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            Try
                Dim callerLeft, arrowLeft, callerRight As Integer
                Me.Cursor = Cursors.Default
                callerLeft = Owner.PointToScreen(BalloonCaller.Location).X
                arrowLeft = Me.Location.X + ArrowLocationX
                callerRight = callerLeft + BalloonCaller.Width
                Dim balloonArrow As Integer = (Me.Location.X + (ArrowLocationX + 18)) + 10 + bPadding.X

                ' Example: caller from 300 to 380, ArrowLocationX 82, padding 0: a Location.X
                ' below 218 snaps to 218, and one above 270, where 270 + 110 passes 380, snaps to
                ' 273.
                If arrowLeft < callerLeft Then
                    Me.Location = New Point( _
                            callerLeft - ArrowLocationX - bPadding.X, Me.Location.Y)

                ElseIf balloonArrow > callerRight Then
                    Me.Location = New Point( _
                        callerRight - ((ArrowLocationX) + (10) + 15) - bPadding.X, _
                         Me.Location.Y)

                End If

            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try

            MyBase.OnMouseUp(e)

        End Sub

        ''' <summary>
        ''' Moves the window with the left button to the screen cursor plus mouseOffset. The bounds
        ''' test uses the Location before this move, so one step can carry the arrow past the
        ''' caller's edge; later moves are then refused until OnMouseUp snaps the balloon back.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
            Try
                Dim callerLeft, arrowLeft, callerRight As Integer
                If e.Button = Windows.Forms.MouseButtons.Left Then
                    'Moves form to a defined position 
                    If Me.AllowMovementY Then
                        'Stops Y-Movement. Just cancels last Y-Movement
                        Me.AllowMovementY = False
                    End If

                    Me.pastMousePos = Me.mousePos
                    ' MousePosition is the cursor in screen coordinates whatever control raised
                    ' the event, which is what lets child controls forward their moves here.
                    Me.mousePos = MousePosition
                    Me.mousePos.Offset(Me.mouseOffset.X, Me.mouseOffset.Y)

                    If Not Me.AllowMovementX Then _
                                Me.mousePos.X = Me.Location.X
                    ' Because AllowMovementY was cleared just above, this always holds Y at the
                    ' current Location.
                    If Not Me.AllowMovementY Then _
                                    Me.mousePos.Y = Me.Location.Y

                    callerLeft = Owner.PointToScreen(BalloonCaller.Location).X
                    arrowLeft = Me.Location.X + ArrowLocationX + bPadding.X
                    callerRight = callerLeft + BalloonCaller.Width
                    Dim balloonArrow As Integer = (Me.Location.X + (ArrowLocationX + 15)) + 10 + bPadding.X

                    'Code block checks for parent left and right border
                    'movement.
                    Console.WriteLine(callerLeft & " - " & _
                        callerRight & " | " & balloonArrow)

                    ' Example: caller from 300 to 380, ArrowLocationX 82, padding 0: moves are
                    ' accepted while the current Location.X lies between 218 and 273, the two
                    ' positions the snap and the Left/Right start positions use.
                    If (arrowLeft >= callerLeft AndAlso _
                            balloonArrow <= callerRight) Then
                        'Continues movement
                        Me.Location = Me.mousePos

                    End If ' arrowLeft >= callerLeft AndAlso balloonArrow <= callerRight

                End If ' e.Button = Windows.Forms.MouseButtons.Left
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
            End Try

            MyBase.OnMouseMove(e)
        End Sub

        Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
            Try
            Catch ex As Exception
            End Try
            MyBase.OnLocationChanged(e)
        End Sub

        ''' <summary>
        ''' Fills the window region with the fill brush, then outlines the polygon CreateRegion
        ''' uses, drawn one pixel further in along the bottom, the right side and the arrow's left
        ''' base point.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            Try

                e.Graphics.CompositingQuality = System.Drawing.Drawing2D. _
                                                    CompositingQuality.HighQuality
                e.Graphics.InterpolationMode = System.Drawing.Drawing2D. _
                                                    InterpolationMode.HighQualityBicubic
                ' Needs the Region set by CreateRegion; without one the exception is caught and
                ' logged and nothing is painted.
                e.Graphics.FillRegion(bFillBrush, Me.Region)

                Dim borderRect As Rectangle
                ' Same rectangle as CreateRegion: width 200 and height 100 give x 2 to 198 and y 2
                ' to 92, with the arrow tip drawn at y 102.
                borderRect = _
                    New Rectangle( _
                        New Point(2, 2), _
                        New Size(Me.regionWidth - 4, Me.regionHeight - 10))

                ' DrawPolygon closes the outline itself with a line from the last point back to
                ' the first.
                e.Graphics.DrawPolygon(bFillBorder, _
                                       New Point() {New Point(borderRect.Left, _
                                                             borderRect.Top), _
                                                  New Point(borderRect.Left - 1, _
                                                             borderRect.Top + 1), _
                                                  New Point(borderRect.Left - 1, _
                                                             borderRect.Bottom - 1), _
                                                  New Point(borderRect.Left, _
                                                             borderRect.Bottom), _
                                                  New Point(borderRect.Left + 5 + _
                                                                 regionArrowX, _
                                                             borderRect.Bottom), _
                                                  New Point(borderRect.Left + 15 + _
                                                                 regionArrowX, _
                                                             borderRect.Bottom + 10), _
                                                  New Point(borderRect.Left + 25 + _
                                                                regionArrowX, _
                                                             borderRect.Bottom), _
                                                  New Point(borderRect.Right - 1, _
                                                             borderRect.Bottom), _
                                                  New Point(borderRect.Right, _
                                                             borderRect.Bottom), _
                                                  New Point(borderRect.Right, _
                                                             borderRect.Top), _
                                                  New Point(borderRect.Right, _
                                                             borderRect.Top)})


            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
            MyBase.OnPaint(e)
        End Sub

        ''' <summary>
        ''' The balloon disposes itself once closed, so a closed instance cannot be shown again; a
        ''' new one has to be created.
        ''' </summary>
        Protected Overrides Sub OnClosed(ByVal e As EventArgs)
            MyBase.OnClosed(e)
            MyBase.Dispose()
        End Sub

        ''' <summary>
        ''' Each tick lowers Opacity by 0.1; from full opacity the fade ends after about three
        ''' ticks, at 0.7, so the window closes while still mostly visible. Visual Basic lets a
        ''' Handles method omit the event parameters.
        ''' </summary>
        Private Sub balloonTimer_Tick() Handles balloonTimer.Tick
            Try
                Opacity -= 0.1
                If Opacity <= 0.7 Then
                    balloonTimer.Stop()
                    ' Set before Close so the OnFormClosing pass that Close triggers goes to the
                    ' base handler instead of starting the timer again.
                    fadeComplete = True

                    'Redirect everything to the standard form close event
                    Me.Close()

                End If

            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
        End Sub


        'Creates the actual balloon shape based on user-defined properties
        Protected Friend Overridable Sub CreateRegion()
            Try
                ' Example: regionWidth 200 and regionHeight 100 give a 202 by 110 client area, the
                ' extra height holding the arrow.
                Me.ClientSize = New Size(regionWidth + 2, regionHeight + 10)

                'Creating path for nifty form specifications
                Dim path As New System.Drawing.Drawing2D.GraphicsPath
                Dim borderRect As Rectangle

                ' The rectangle spans (2, 2) to (regionWidth - 2, regionHeight - 8); the polygon
                ' clips each corner by a pixel and hangs the arrow below it. With 200 by 100 and
                ' arrow 82 the base runs from x 90 to 109 at y 93 and the tip is at (99, 102).
                borderRect = _
                    New Rectangle(New Point(2, 2), _
                    New Size(Me.regionWidth - 4, Me.regionHeight - 10))

                path.AddPolygon(New Point() {New Point(borderRect.Left, _
                                                    borderRect.Top), _
                                            New Point(borderRect.Left - 1, _
                                                    borderRect.Top + 1), _
                                            New Point(borderRect.Left - 1, _
                                                    borderRect.Bottom - 1), _
                                            New Point(borderRect.Left, _
                                                    borderRect.Bottom + 1), _
                                            New Point(borderRect.Left + 6 + _
                                                     regionArrowX, _
                                                    borderRect.Bottom + 1), _
                                            New Point(borderRect.Left + 15 + _
                                                     regionArrowX, _
                                                    borderRect.Bottom + 10), _
                                            New Point(borderRect.Left + 25 + _
                                                     regionArrowX, _
                                                    borderRect.Bottom + 1), _
                                            New Point(borderRect.Right - 1, _
                                                    borderRect.Bottom + 1), _
                                            New Point(borderRect.Right + 1, _
                                                    borderRect.Bottom - 1), _
                                            New Point(borderRect.Right + 1, _
                                                    borderRect.Top + 1), _
                                            New Point(borderRect.Right, _
                                                    borderRect.Top)})

                'Setting the form region to the new path
                Me.Region = New Drawing.Region(path)
                path.Dispose()
                Me.Refresh()

            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
        End Sub

        'Calculates ArrowLocationX to the center of the form based on the
        'the Width property
        Protected Friend Sub CenterArrowLocationX()
            Try
                ' Example: width 200 gives CInt(100 - 18) = 82, putting the tip at client x 99,
                ' close to the centre of a 202-wide client area; CInt rounds halves to even, so
                ' width 201 gives CInt(82.5) = 82. The assignment goes through ArrowLocationX, so
                ' it also rebuilds the region.
                ArrowLocationX = CInt((Me.BalloonWidth / 2) - 18)
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
            End Try
        End Sub

        'Method centers this balloon instance to a calling control.
        Protected Friend Sub CenterBalloontoParent(ByVal BallCaller As Control)
            Try
                Dim difCenteredX As Integer

                ' Replaces BalloonCaller. Unlike BalloonStartPosition, the caller's position is
                ' converted through its own Parent, which must exist, and the centring uses
                ' BalloonWidth, not the client width; ArrowLocationX is left unchanged.
                balloonOwner = BallCaller
                Me.StartPosition = FormStartPosition.Manual

                ' Example: BalloonWidth 200 and caller client width 80 give 60; with the caller at
                ' screen (300, 400) and BalloonHeight 100 the balloon goes to (240, 320).
                difCenteredX = CInt((Me.BalloonWidth / 2) - _
                                    (balloonOwner.ClientSize.Width / 2))

                'Move Form Properly
                Me.Location = New Point( _
                    balloonOwner.Parent.PointToScreen(balloonOwner.Location).X - difCenteredX, _
                    balloonOwner.Parent.PointToScreen(balloonOwner.Location).Y - _
                        (Me.BalloonHeight - 20))

            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
        End Sub

        'Sets up the close button and adds it to the form's controls
        Protected Sub BalloonLoadControls()
            Try
                ' BalloonCloseButton and BalloonToolTip must both be assigned before this runs,
                ' otherwise the exception is logged and the button is not added; each call adds
                ' the mouse handlers again.
                Dim formClientSize As Rectangle = Me.ClientRectangle

                With BalloonCloseButton

                    'BalloonClosebutton placement
                    .Anchor = AnchorStyles.Top Or AnchorStyles.Right
                    .BackColor = Color.Transparent
                    .ClientSize = New Size(16, 16)
                    ' Example: a 202-wide client area puts the 16 by 16 button at (181, 4); the
                    ' Top and Right anchor keeps that gap from the right edge when CreateRegion
                    ' resizes the form afterwards.
                    .Location = New Point((formClientSize.Right - 5) - _
                        .ClientSize.Width, formClientSize.Top + 4)

                    ' The image is assigned only when the resource manager finds it by name.
                    If Not My.Resources.ResourceManager.GetObject( _
                        "BalloonCloseButtonNorm") Is Nothing Then _
                        .Image = My.Resources.BalloonCloseButtonNorm

                    .Text = vbNullString

                    BalloonToolTip.SetToolTip(BalloonCloseButton, _
                                              "Close")

                    'Mouse Events
                    AddHandler .MouseClick, _
                    AddressOf BalloonCloseButton_MouseClick
                    AddHandler .MouseDown, _
                    AddressOf BalloonCloseButton_MouseDown
                    AddHandler .MouseUp, _
                    AddressOf BalloonCloseButton_MouseUp
                    AddHandler .MouseLeave, _
                    AddressOf BalloonCloseButton_MouseLeave

                    .Refresh()
                End With

                Me.Controls.AddRange(New Control() _
                    {BalloonCloseButton})

            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Public close entry used by the Escape handler: Nothing or a UserClosing argument starts
        ''' the fade, any other reason goes to the base OnFormClosing. It never sets Cancel and
        ''' calls the base handler directly, not this class's OnFormClosing override.
        ''' </summary>
        Public Sub BalloonClose( _
                                ByVal e As FormClosingEventArgs)

            Try
                Try
                    If (Not fadeComplete AndAlso Not e Is Nothing) AndAlso _
                        Not e.CloseReason = CloseReason.UserClosing Then
                        fadeComplete = True
                    End If
                    If Not fadeComplete Then
                        Me.balloonTimer.Start()
                    Else
                        'Call Base-Class OnFormClosing Event
                        MyBase.OnFormClosing(e)
                    End If
                Catch ex As Exception
                    Console.WriteLine(ex.ToString)
                    'Call Base-Class OnFormClosing Event
                    MyBase.OnFormClosing(e)
                End Try
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
        End Sub

        'Use this method to add a keyEscape handler for a specific control. 
        'Use the method on the owner form Form_Load event:
        'Ex: MyBalloon.AddEscapeHandler(form_MyForm) or MyBalloon.AddEscapeHandler(Me)
        'I made the event Public Sub so can access from an object instance
        'of a balloon outside of the balloon class.
        Public Sub AddEscapeHandler(ByVal bControl As Control)
            Try
                ' On a form this sees keys from its child controls only when KeyPreview is True.
                ' Closing the balloon removes the handler, so the control lets the balloon go.
                AddHandler bControl.KeyUp, _
                    AddressOf BalloonControlKeyEvent
                ' RemoveHandler with AddressOf the same method on this instance matches the
                ' delegate added just above.
                AddHandler Me.FormClosed, _
                    Sub() RemoveHandler bControl.KeyUp, AddressOf BalloonControlKeyEvent
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
        End Sub


        'Overload method for AddEscapeHandler(Control)
        Public Sub AddEscapeHandler(ByVal bControls() As Control)
            Try
                Dim cControl As Control

                ' Each control goes through the single-control overload, which catches its own
                ' exceptions, so a Nothing entry is logged and the loop goes on.
                For Each cControl In bControls
                    Me.AddEscapeHandler(cControl)
                Next
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
        End Sub

        'Use this method to set a mouse-movement handler for a specific 
        'control. Use this method on (Contained) form Load or Shown event:
        'Ex: MyBalloon.AddMovementHandler(MyBalloon.BalloonCloseButton)
        Public Sub AddMovementHandler(ByVal bControl As Control)
            Try

                With bControl

                    ' Sends the control's mouse events into the balloon's own drag and snap
                    ' handling, so dragging on a child moves the window; the move handling reads
                    ' the screen cursor and not the child's coordinates.
                    AddHandler bControl.MouseDown, _
                        AddressOf BalloonControlMouseDownEvent
                    AddHandler bControl.MouseUp, _
                        AddressOf BalloonControlMouseUpEvent
                    AddHandler bControl.MouseMove, _
                        AddressOf BalloonControlMouseMovement

                End With

            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
        End Sub

        Public Sub AddMovementHandler(ByVal bControls() As Control)
            Try
                Dim cControl As Control

                ' As with AddEscapeHandler, each control is registered on its own, so one failing
                ' entry does not stop the rest.
                For Each cControl In bControls
                    Me.AddMovementHandler(cControl)
                Next
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
        End Sub


#End Region

#Region " ========================== Balloon Events ========================== "

        Protected Overrides Sub OnControlAdded(ByVal e As System.Windows.Forms.ControlEventArgs)
            MyBase.OnControlAdded(e)
        End Sub

        ''' <summary>
        ''' Only a left click closes, and it takes the same fade path as deactivation.
        ''' </summary>
        Private Sub BalloonCloseButton_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
            Try
                If e.Button = Windows.Forms.MouseButtons.Left Then
                    Me.OnFormClosing(Nothing)
                End If
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Shows the pressed image while the left button is down; mouse-up or leaving the button
        ''' puts the normal image back.
        ''' </summary>
        Private Sub BalloonCloseButton_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
            If e.Button = Windows.Forms.MouseButtons.Left AndAlso _
                Not My.Resources.ResourceManager.GetObject( _
                    "BalloonCloseButtonPres") Is Nothing Then
                BalloonCloseButton.Image = My.Resources.BalloonCloseButtonPres
            End If
        End Sub

        ''' <summary>
        ''' Takes no parameters, which Visual Basic's relaxed delegate conversion accepts for
        ''' AddHandler.
        ''' </summary>
        Private Sub BalloonCloseButton_MouseUp()
            Try
                If Not My.Resources.ResourceManager.GetObject( _
                    "BalloonCloseButtonNorm") Is Nothing Then
                    BalloonCloseButton.Image = My.Resources.BalloonCloseButtonNorm
                End If
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
        End Sub

        Private Sub BalloonCloseButton_MouseLeave()
            Try
                If Not My.Resources.ResourceManager.GetObject( _
                    "BalloonCloseButtonNorm") Is Nothing Then
                    BalloonCloseButton.Image = My.Resources.BalloonCloseButtonNorm
                End If
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Only Escape acts: the key press is suppressed and the fade starts through BalloonClose;
        ''' other keys pass through untouched.
        ''' </summary>
        Private Sub BalloonControlKeyEvent(ByVal sender As Object, ByVal e As KeyEventArgs)
            Try
                If e.KeyCode = Keys.Escape Then
                    e.SuppressKeyPress = True
                    BalloonClose(Nothing)
                End If
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' Forwarders for AddMovementHandler; the child's arguments are passed on, and OnMouseMove
        ''' uses only their Button value.
        ''' </summary>
        Private Sub BalloonControlMouseUpEvent(ByVal sender As Object, ByVal e As MouseEventArgs)
            Me.OnMouseUp(e)
        End Sub

        Private Sub BalloonControlMouseMovement(ByVal sender As Object, ByVal e As MouseEventArgs)
            Me.OnMouseMove(e)
        End Sub

#End Region

    End Class

End Namespace

#End Region
