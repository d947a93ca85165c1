' Renders a sight-line preview as layered strokes. Draw works out the line's direction, the inset
' that keeps it off the target image and how far the sight got, then hands the solid part to
' DrawStroke, the unrevealed rest to DrawDashes and the blocker point to DrawBlocker. Every stroke
' is a dark 4-pixel outline under a 2-pixel coloured line. The target ring comes from two opacity
' masks built once by CreateRing and tinted with the status colour.
Imports System.Drawing
Imports LORDETRA.Core

''' <summary>
''' Draws a <see cref="PlayerSightPreview"/> over the map: a laser line from the source hex to the inclusive target hex, an X
''' marking the blocker the line struck, and a target marker that says at a glance whether the target is reached. The
''' line stops short of the target far enough to leave the target's image visible, and is dashed beyond the last revealed stretch so
''' the unreached remainder reads differently from what the line actually shows.
''' </summary>
Friend Module SightPreviewOverlay
    Private ReadOnly Outline As Color = Color.FromArgb(15, 24, 30)

    Private ReadOnly ClearColor As Color = Color.FromArgb(158, 234, 241)

    Private ReadOnly TerrainOnlyColor As Color = Color.FromArgb(244, 211, 139)

    Private ReadOnly BlockerColor As Color = Color.FromArgb(244, 167, 122)

    Private ReadOnly UnreachableColor As Color = Color.FromArgb(139, 155, 172)

    ''' <summary>
    ''' Outer dark ring, wider than the coloured ring drawn over it; both are 32x32 masks stretched
    ''' over the target marker's square.
    ''' </summary>
    Private ReadOnly EndpointOutline As OpacityMask = CreateRing(2.5)

    Private ReadOnly EndpointEdge As OpacityMask = CreateRing(1.2)

    Public Sub Draw(
        batch As DrawingBatch,
        viewport As Rectangle,
        tileSize As Integer,
        source As Point,
        target As Point,
        preview As PlayerSightPreview
    )
        ' Identical points would give a zero length and a division by zero when the direction is
        ' normalised below.
        If source = target Then Return

        ' inset clamps tileSize*2\15 to 6..18 pixels, so a 90-pixel tile gives 12, and the line
        ' ends inset-1 pixels short of the target centre.
        Dim deltaX = CDbl(target.X - source.X),
            deltaY = CDbl(target.Y - source.Y),
            length = Math.Sqrt(deltaX * deltaX + deltaY * deltaY),
            dirX = deltaX / length,
            dirY = deltaY / length,
            inset = Math.Max(6, Math.Min(18, tileSize * 2 \ 15)),
            lineLength = Math.Max(0.0, length - inset + 1)
        ' fraction is how far along the line the sight reached (1 means all the way) and stroke is
        ' the target marker colour; the default case covers a fully clear sight.
        Dim fraction = 1.0,
            stroke = ClearColor
        Dim blocker As Double? = Nothing
        Select Case preview.Status
            Case PlayerSightStatus.TerrainOnly
                stroke = TerrainOnlyColor
            Case PlayerSightStatus.OutOfRange,
                 PlayerSightStatus.UnknownTerrain
                fraction = 0
                stroke = UnreachableColor
            Case PlayerSightStatus.Blocked,
                 PlayerSightStatus.RidgeBlocked
                ' Without an Obstruction the blocker stays empty, fraction becomes 0 and the whole
                ' line is dashed with no X.
                If preview.Obstruction IsNot Nothing Then blocker = preview.ObstructionFraction
                fraction = blocker.GetValueOrDefault()
                stroke = UnreachableColor
        End Select

        ' A laser is as long as it has a range and no longer; every stretch the sight actually passed travels at full value.
        Dim revealFraction = Math.Min(lineLength, Math.Max(0.0, length * fraction))
        If revealFraction > 0 Then
            ' The solid part keeps the clear colour even when the status greys the marker.
            Dim revealStroke = If(preview.Status = PlayerSightStatus.TerrainOnly, TerrainOnlyColor, ClearColor)
            DrawStroke(batch, viewport, source, Along(source, dirX, dirY, revealFraction), revealStroke)
        End If

        ' Whatever the line could not reveal travels dashed instead, so it reads differently from the solid stretch next to it.
        If revealFraction < lineLength Then DrawDashes(batch, viewport, source, dirX, dirY, revealFraction, lineLength)

        ' The X is placed along the full length, not the inset line, and its radius is half the
        ' inset but at least 3.
        If blocker IsNot Nothing Then DrawBlocker(batch, viewport, Along(source, dirX, dirY, length * blocker.Value), Math.Max(3, inset \ 2))

        ' A marker for the target hex says at a glance whether the target is reached, without overlapping the image
        Dim targetBounds = New Rectangle(target.X - inset, target.Y - inset, inset * 2, inset * 2)
        ' Skip the marker when its square is entirely off screen.
        If viewport.IntersectsWith(targetBounds) Then
            batch.FillMask(EndpointOutline, targetBounds, Outline)
            batch.FillMask(EndpointEdge, targetBounds, stroke)
        End If
    End Sub

    ''' <summary>Draws the dashes that span not-reached portion of a target line, staying clear of the edge of the view.</summary>
    Private Sub DrawDashes(
        batch As DrawingBatch,
        viewport As Rectangle,
        source As Point,
        dirX As Double,
        dirY As Double,
        first As Double,
        last As Double
    )
        ' Three pixels of slack so a dash ending just outside the view still draws its outline
        ' edge.
        Dim bounds = Rectangle.Inflate(viewport, 3, 3)

        ' Clip the dashed range to the view so the dash pattern, anchored at the source, stays put as the view moves.
        Dim begin = first, finish = last
        ' Parametrise by the axis the line moves along most; its direction component is then at
        ' least about 0.707 in size, so the divisions below stay well away from zero.
        Dim horizontal = Math.Abs(dirX) >= Math.Abs(dirY),
            origin = If(horizontal, source.X, source.Y),
            direction = If(horizontal, dirX, dirY)
        ' entry and exit are the distances where the line crosses the two bounds on that axis;
        ' which is smaller depends on the direction's sign, hence the Min and Max.
        Dim entry = ((If(horizontal, bounds.Left, bounds.Top)) - origin) / direction,
            [exit] = ((If(horizontal, bounds.Right, bounds.Bottom)) - origin) / direction
        begin = Math.Max(begin, Math.Min(entry, [exit]))
        finish = Math.Min(finish, Math.Max(entry, [exit]))

        Const dashLength As Double = 7, gap As Double = 6
        ' Dashes are 7 pixels with 6-pixel gaps, the first starting one gap past first; their
        ' positions depend only on first, so clipping only chooses which are drawn. Example: first
        ' 80 gives dashes at 86–93, 99–106, 112–119.
        Dim start = first + gap
        ' Max(0, …) keeps the leading gap when begin lies before the first dash.
        For i = Math.Max(0, CInt(Math.Floor((begin - start) / (dashLength + gap)))) To CInt(Math.Floor((finish - start) / (dashLength + gap)))
            Dim dashFirst = Math.Max(begin, start + i * (dashLength + gap)),
                dashLast = Math.Min(finish, start + i * (dashLength + gap) + dashLength)
            ' Dashes cut by the clipped range are trimmed; any left empty are skipped.
            If dashLast <= dashFirst Then Continue For
            DrawStroke(batch, viewport, Along(source, dirX, dirY, dashFirst), Along(source, dirX, dirY, dashLast), UnreachableColor)
        Next
    End Sub

    ''' <summary>Marks a blocking hex's center with an X, so the obscuring hex is obvious at a glance.</summary>
    Private Sub DrawBlocker(
        batch As DrawingBatch,
        viewport As Rectangle,
        center As Point,
        radius As Integer
    )
        DrawStroke(batch, viewport, New Point(center.X - radius, center.Y - radius), New Point(center.X + radius, center.Y + radius), BlockerColor)
        DrawStroke(batch, viewport, New Point(center.X - radius, center.Y + radius), New Point(center.X + radius, center.Y - radius), BlockerColor)
    End Sub

    Private Sub DrawStroke(batch As DrawingBatch, viewport As Rectangle, source As Point, target As Point, color As Color)
        ' Outline first so the coloured line lies on top of it.
        MapOverlayStroke.DrawLine(batch, viewport, source, target, 4, Outline)
        MapOverlayStroke.DrawLine(batch, viewport, source, target, 2, color)
    End Sub

    Private Function Along(source As Point, directionX As Double, directionY As Double, distance As Double) As Point
        ' CInt rounds each offset to the nearest pixel, halves to even.
        Return New Point(source.X + CInt(directionX * distance), source.Y + CInt(directionY * distance))
    End Function

    Private Function CreateRing(halfWidth As Double) As OpacityMask
        ' Upper bound 1023 gives 1024 bytes, one per pixel of a 32x32 mask in row-major order.
        Dim alpha(31 * 32 + 31) As Byte
        For y = 0 To 31
            For x = 0 To 31
                Dim distance = Math.Sqrt((x + 0.5 - 16) * (x + 0.5 - 16) + (y + 0.5 - 16) * (y + 0.5 - 16))
                ' Full opacity within halfWidth of a circle of radius 12.5 around the centre,
                ' fading to zero over the next pixel. With halfWidth 2.5: distance 12.5 gives 1,
                ' 15 gives 0.5, 15.5 and beyond give 0.
                Dim coverage = Math.Max(0.0, Math.Min(1.0, halfWidth + 0.5 - Math.Abs(distance - 12.5)))
                alpha(y * 32 + x) = CByte(255 * coverage)
            Next
        Next
        Return New OpacityMask(New Size(32, 32), alpha)
    End Function
End Module
