' Keeps the city map camera as a world-space centre plus a scaled top-left scroll position inside
' the current render layout. Held pan keys move it, as do cursor drags, which set a target the
' camera glides to, and explicit recentring. Each frame the caller asks MovementDirection for a
' direction and passes it with a Stopwatch timestamp to ProposeFramePosition. It then hands the
' result to CommitFrame, which stores it, resyncs the centre and arms or stops the pan clock.
' Resize must supply a layout before any frame or drag call, since clamping and commits read it.
Imports LORDETRA.Core
Imports System.Drawing

''' <summary>
''' Owns the screen, zoom, continuous key panning, recentring and cursor dragging.
''' </summary>
Friend NotInheritable Class CameraController
    ''' <summary>
    ''' Pan speeds in output pixels per second, picked by speedIndex; the default index 3 gives
    ''' 720, and AdjustPanSpeed clamps the index so stepping past either end keeps the slowest
    ''' or fastest entry.
    ''' </summary>
    Private Shared ReadOnly PanSpeeds As Integer() = {
        60,
        180,
        360,
        720,
        1200,
        1800,
        2400
    }

    ''' <summary>
    ''' Caps the time one frame may advance the camera, so after a stall at 720 px/s it moves at
    ''' most 36 pixels instead of jumping.
    ''' </summary>
    Private Const MaxPanFrameSeconds As Double = 0.05

    Private ReadOnly map As PlayerMapView
    ''' <summary>
    ''' World-space point at the middle of the viewport; layout rebuilds recentre on it, so zoom
    ''' and resize keep the same spot in view.
    ''' </summary>
    Private center As PointF
    ''' <summary>
    ''' Top-left of the viewport in scaled output pixels; fractional between frames, rounded
    ''' when a drag starts or the camera is recentred.
    ''' </summary>
    Private position As PointF
    Private currentLayout As RenderLayout
    Private renderPercent As Integer = 100
    Private zoomLevel As Integer
    Private speedIndex As Integer = 3
    Private dragPoint As Point
    Private dragTarget As PointF?
    Private dragging As Boolean
    ''' <summary>
    ''' Stopwatch timestamp of the last committed moving frame, or 0 while paused so the next
    ''' frame only starts the clock.
    ''' </summary>
    Private panTimestamp As Long

    Public Sub New(map As PlayerMapView)
        Me.map = map
        center = map.StartingCenter
    End Sub

    Public ReadOnly Property Layout As RenderLayout
        Get
            Return currentLayout
        End Get
    End Property

    Public ReadOnly Property PanSpeed As Integer
        Get
            Return PanSpeeds(speedIndex)
        End Get
    End Property

    Public ReadOnly Property IsDragging As Boolean
        Get
            Return dragging
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when a positive, changed size rebuilt the layout.
    ''' </summary>
    Public Function Resize(screen As Size) As Boolean
        If screen.Width <= 0 OrElse screen.Height <= 0 Then
            Return False
        End If

        If currentLayout IsNot Nothing AndAlso currentLayout.ScreenSize = screen Then
            Return False
        End If

        UpdateLayout(screen)
        Return True
    End Function

    ''' <summary>
    ''' Before the first Resize the value is only stored; the layout picks it up when it is
    ''' first built.
    ''' </summary>
    Public Function SetRenderPercent(percent As Integer) As Boolean
        If renderPercent = percent Then
            Return False
        End If

        renderPercent = percent
        If currentLayout IsNot Nothing Then
            UpdateLayout(currentLayout.ScreenSize)
        End If
        Return True
    End Function

    Public Function SetZoomLevel(level As Integer) As Boolean
        If zoomLevel = level Then
            Return False
        End If

        zoomLevel = level
        If currentLayout IsNot Nothing Then
            UpdateLayout(currentLayout.ScreenSize)
        End If
        Return True
    End Function

    Public Sub AdjustPanSpeed(stepDirection As Integer)
        speedIndex = Math.Max(0, Math.Min(speedIndex + stepDirection, PanSpeeds.Length - 1))
    End Sub

    Public Sub BeginDrag(location As Point)
        If currentLayout Is Nothing OrElse Not currentLayout.MapViewport.Contains(location) Then
            Return
        End If

        dragging = True
        dragPoint = location
        position = Point.Round(position)
        dragTarget = position
    End Sub

    Public Sub MoveDrag(location As Point)
        If Not dragging Then
            Return
        End If

        Dim target = dragTarget.GetValueOrDefault(position)
        ' The target moves opposite the cursor so the map follows the hand: dragging 10 pixels
        ' right lowers the target X by 10.
        dragTarget = Clamp(New PointF(
            target.X + dragPoint.X - location.X,
            target.Y + dragPoint.Y - location.Y))
        dragPoint = location
    End Sub

    Public Sub EndDrag(location As Point)
        MoveDrag(location)
        dragging = False

        ' A reached target is cleared; otherwise it stays, and later frames carry the camera
        ' on to it after release.
        If dragTarget.HasValue AndAlso dragTarget.Value = position Then
            dragTarget = Nothing
        End If
    End Sub

    Public Sub CancelDragTarget()
        If Not dragging Then
            dragTarget = Nothing
        End If
    End Sub

    Public Sub ResetInteraction()
        dragging = False
        dragTarget = Nothing
        PauseMotion()
    End Sub

    Public Sub PauseMotion()
        panTimestamp = 0
    End Sub

    Public Function MovementDirection(panKeys As HashSet(Of InputKey)) As PointF
        ' With a target the result is the raw offset, not a unit vector; ProposeFramePosition
        ' uses its length to detect arrival.
        If dragTarget.HasValue Then
            Return New PointF(dragTarget.Value.X - position.X, dragTarget.Value.Y - position.Y)
        End If

        If dragging Then
            Return PointF.Empty
        End If

        Dim directionX As Integer
        Dim directionY As Integer

        If panKeys.Contains(InputKey.A) OrElse panKeys.Contains(InputKey.Left) Then
            directionX -= 1
        End If
        If panKeys.Contains(InputKey.D) OrElse panKeys.Contains(InputKey.Right) Then
            directionX += 1
        End If
        If panKeys.Contains(InputKey.W) OrElse panKeys.Contains(InputKey.Up) Then
            directionY -= 1
        End If
        If panKeys.Contains(InputKey.S) OrElse panKeys.Contains(InputKey.Down) Then
            directionY += 1
        End If

        ' A one-pixel trial step through Clamp zeroes any axis pinned at an edge, e.g. Left at
        ' X = 0 yields 0 on X, so a blocked pan reports no motion and the clock can stop.
        Dim nextPosition = Clamp(New PointF(
            position.X + directionX,
            position.Y + directionY))

        Return New PointF(
            Math.Sign(nextPosition.X - position.X),
            Math.Sign(nextPosition.Y - position.Y))
    End Function

    Public Function ProposeFramePosition(direction As PointF, timestamp As Long) As PointF
        ' With the clock paused this frame stays put; CommitFrame then records the timestamp
        ' and movement starts on the next frame.
        If direction = PointF.Empty OrElse panTimestamp = 0 Then
            Return position
        End If

        Dim elapsedSeconds = Math.Min(
            CDbl(timestamp - panTimestamp) / Stopwatch.Frequency,
            MaxPanFrameSeconds)
        ' Dividing by the direction's length keeps speed uniform, so the diagonal (1, 1) still
        ' moves PanSpeed pixels per second; at 720 px/s and 1/60 s that is 12 pixels.
        Dim distance = Math.Sqrt(CDbl(direction.X) * direction.X + CDbl(direction.Y) * direction.Y)
        Dim pixels = PanSpeed * elapsedSeconds

        ' Landing exactly on the target avoids overshoot and lets the equality checks in
        ' EndDrag and CommitFrame clear it.
        If dragTarget.HasValue AndAlso pixels >= distance Then
            Return dragTarget.Value
        End If

        Return Clamp(New PointF(
            CSng(position.X + direction.X * pixels / distance),
            CSng(position.Y + direction.Y * pixels / distance)))
    End Function

    Public Function CommitFrame(
        nextPosition As PointF,
        timestamp As Long,
        panKeys As HashSet(Of InputKey)) As Boolean
        ' The centre changes only on an axis whose rounded pixel changed, and is derived from
        ' that whole pixel, so sub-pixel drift leaves it alone.
        Dim previous = Point.Round(position)
        Dim whole = Point.Round(nextPosition)
        position = nextPosition
        If Not dragging AndAlso dragTarget.HasValue AndAlso dragTarget.Value = position Then
            dragTarget = Nothing
        End If

        If whole.X <> previous.X Then
            ' E.g. position X 1600 with an 800-pixel viewport at scale 2 gives centre X (1600
            ' + 400) / 2 = 1000.
            center.X = CSng((whole.X + currentLayout.MapViewport.Width / 2) / currentLayout.WorldScale)
        End If
        If whole.Y <> previous.Y Then
            center.Y = CSng((whole.Y + currentLayout.MapViewport.Height / 2) / currentLayout.WorldScale)
        End If

        ' Re-checking the direction after the move tells the caller whether another frame is
        ' needed; the timestamp is kept only while motion continues.
        Dim active = MovementDirection(panKeys) <> PointF.Empty
        panTimestamp = If(active, timestamp, 0)
        Return active
    End Function

    Private Sub UpdateLayout(screen As Size)
        currentLayout = New RenderLayout(map, screen, renderPercent, zoomLevel)
        CenterOn(center)
    End Sub

    Public Sub CenterOn(worldCenter As PointF)
        center = worldCenter
        If currentLayout Is Nothing Then
            Return
        End If

        Dim viewport = currentLayout.MapViewport
        Dim scale As Double = currentLayout.WorldScale
        ' E.g. centre (1000, 600) at scale 2 with an 800 × 600 viewport gives (1600, 900)
        ' before clamping; recentring also drops any glide and pauses motion.
        Dim x = CSng(center.X * scale - viewport.Width / 2)
        Dim y = CSng(center.Y * scale - viewport.Height / 2)

        position = Point.Round(Clamp(New PointF(x, y)))
        dragTarget = Nothing
        PauseMotion()
    End Sub

    Private Function Clamp(value As PointF) As PointF
        ' Y bounds are offset by WorldTop. When the world is smaller than the viewport the
        ' upper bound falls below the lower, and the outer Math.Max makes the lower bound win.
        Dim maxX As Single = currentLayout.WorldOutputSize.Width - currentLayout.MapViewport.Width
        Dim maxY As Single = currentLayout.WorldTop + currentLayout.WorldOutputSize.Height -
            currentLayout.MapViewport.Height

        Return New PointF(
            Math.Max(0, Math.Min(value.X, maxX)),
            Math.Max(currentLayout.WorldTop, Math.Min(value.Y, maxY)))
    End Function
End Class
