' Builds 128x128 shore-edge bitmaps and 18x18 wildlife frames from an integer code with GDI+. For
' shore art, code \ 4 picks the hex edge and code Mod 4 a variant. ShoreSurface renders a
' per-pixel band along that edge; ShoreBank returns it for the land side, and ShoreRocks paints
' rocks over the water-side band. Wildlife unpacks kind, frame and facing from its code and hands
' one Graphics to one of four Draw routines. It then mirrors the finished bitmap if the facing bit
' is set.
Imports System.Drawing
Imports LORDETRA.Terrain

Friend Module MapDetailArt
    ' Screen-space vertices of the 6 hex corners (an unprojected 128px tile), mirroring the
    ' client's HexagonShapeHelper.corners.
    Private ReadOnly corners() As Point = {
        New Point(64, 0), New Point(128, 32), New Point(128, 96),
        New Point(64, 128), New Point(0, 96), New Point(0, 32)}

    ' Shore-rim decoration: sandy rocks scattered along the shore band between water and dry land.
    ' Mirrors the client's ShoreMarginSprite (Not DirectX): drawn over the water-side shore surface.
    Friend Function ShoreRocks(code As Integer) As Bitmap
        ' Codes 0 to 23 give edges 0 to 5, each with four variants.
        Dim edge = code \ 4 ' which hex edge / which side of water this covers
        ' The seed depends only on the code, so a code reproduces the same rocks each time. Every
        ' later rock depends on the order of jag calls, so inserting or reordering a draw changes
        ' the whole layout.
        Dim jag As New Random(109 + code * 103)
        Dim a = corners(edge), b = corners((edge + 1) Mod 6)

        ' The client's Not-DirectX sprites keep RGB flat black outside the liquid/land mask; NetCost
        ' flows still compare Color.B, so transparent shore pixels would cleanly sever the terrain.
        Dim bitmap = ShoreSurface(code, False)
        Using g = Graphics.FromImage(bitmap)
            Using grove As New SolidBrush(Color.FromArgb(79, 109, 154, 141)),
                  dark As New SolidBrush(Color.FromArgb(155, 25, 52, 57)),
                  lDark As New SolidBrush(Color.FromArgb(61, 70, 65)),
                  base As New SolidBrush(Color.FromArgb(117, 115, 97)),
                  lit As New SolidBrush(Color.FromArgb(166, 157, 128)),
                  glint As New SolidBrush(Color.FromArgb(181, 184, 208, 191))
                ' 4 to 8 rocks of mixed small/medium/large sizes; half huddle around one spot of the edge,
                ' the rest stray along it; each with its own facets and cast shadow
                Dim n = jag.Next(4, 9), huddle = 0.2 + jag.NextDouble() * 0.6
                For r = 0 To n - 1
                    ' Takes the edge parameter t, from 0 at corner a to 1 at corner b. With n = 5,
                    ' rocks 0 and 1 cluster within ±0.1 of huddle, and rocks 2 to 4 stray over
                    ' 0.07 to 0.93.
                    Dim t = If(r < n \ 2, huddle + (jag.NextDouble() - 0.5) * 0.2, 0.07 + jag.NextDouble() * 0.86)
                    ' The power of 1.5 skews the inset toward its low end (0.045), so most rocks
                    ' sit near the edge and fewer drift toward the tile centre.
                    Dim inset = 0.045 + Math.Pow(jag.NextDouble(), 1.5) * 0.31
                    ' Lerps the edge point toward the centre (64,64). For edge 0 with t = 0.5 the
                    ' edge point is (96,16). An inset of 0.1 gives 92.8 and 20.8, which round to
                    ' (93,21).
                    Dim rx = CInt((a.X + (b.X - a.X) * t) * (1 - inset) + 64 * inset)
                    Dim ry = CInt((a.Y + (b.Y - a.Y) * t) * (1 - inset) + 64 * inset)
                    ' The If operator evaluates only the chosen branch, so each rock consumes
                    ' exactly one jag.Next here.
                    Dim w = If(r = 1, jag.Next(6, 9), jag.Next(2, 6)) ' second stone large, rest small/medium
                    Dim rh = Math.Max(2, CInt(w * 0.7))
                    ' Builds the rock from a left and a right top point, the outer ends tp and rr,
                    ' and an inner ridge point ri. The layered polygons below share these points.
                    Dim l = New Point(rx - w \ 3, ry - rh), rt = New Point(rx + w \ 3, ry - rh + 1) ' facets differ in height
                    Dim tp = New Point(rx - w, ry), ri = New Point(rx, ry - 1), rr = New Point(rx + w, ry)
                    ' Order matters because each fill covers the last. The two shadows go first,
                    ' then the sunken base, the upper slab, the lit planes, and finally the glints
                    ' on top.
                    g.FillEllipse(grove, rx - w - 3, ry - 2, 2 * w + 7, Math.Max(4, w)) ' soft water-darkening shadow
                    g.FillEllipse(dark, rx - w + 1, ry - 1, 2 * w + 2, Math.Max(2, rh)) ' deep cast shadow (vertically squashed)
                    g.FillPolygon(lDark, {tp, l, rt, rr, New Point(rx + w - 2, ry + 2), New Point(rx - w + 2, ry + 2)}) ' sunken base
                    g.FillPolygon(base, {tp, l, rt, rr, ri}) ' upper slab
                    g.FillPolygon(lit, {tp, l, rt, ri}) ' sun-struck upper planes
                    g.FillRectangle(glint, rx - w - 2, ry + 1, Math.Max(2, w \ 2), 1) ' faint glint on the rounded rim
                    If w > 4 Then g.FillRectangle(glint, rx + 1, ry + 3, w - 2, 1)
                Next
            End Using
        End Using
        Return bitmap
    End Function

    ' Land-side shore surface of one hex edge.
    Friend Function ShoreBank(code As Integer) As Bitmap
        Return ShoreSurface(code, True)
    End Function

    ' Outdoor-lit natural-RGB surface of one shore side: a band along one hex edge whose centre
    ' line wanders with a sine ridge. Alpha fades out across the band and past the edge's ends;
    ' the colour shifts with the distance from the ridge, plus a little per-pixel noise and terraces.
    Private Function ShoreSurface(code As Integer, landSide As Boolean) As Bitmap
        Dim edge = code \ 4, side = code Mod 4
        Dim a = corners(edge), b = corners((edge + 1) Mod 6)
        Dim dx = b.X - a.X, dy = b.Y - a.Y
        Dim span = Math.Sqrt(dx * dx + dy * dy)
        ' For the land side, every pixel is sampled at (x + ox, y + oy) in the water tile's frame.
        ' The offset a + b - 128 is the step from this hex's centre to the hex across the edge;
        ' edge 0 gives (64,-96). Both tiles therefore compute the ridge and noise from the same
        ' coordinates.
        Dim ox = If(landSide, a.X + b.X - 128, 0), oy = If(landSide, a.Y + b.Y - 128, 0)
        ' Gives each edge and variant a different phase for the ridge and terrace waves.
        Dim offset = side * 1.8 + edge * 0.75
        Dim geometry As New HexTileGeometry(0)
        Dim surface As New Bitmap(128, 128, Imaging.PixelFormat.Format32bppPArgb)

        For y = 0 To 127
            Dim inset = geometry.HorizontalInset(y)
            ' Pixels outside the inset range are never written, so they keep the bitmap's initial
            ' value.
            For x = inset To 127 - inset
                Dim px = x + ox + 0.5 - a.X, py = y + oy + 0.5 - a.Y
                ' Projects the pixel onto the edge: 0 at corner a, 1 at corner b. Values beyond
                ' -0.23 or 1.23 are skipped outright.
                Dim t = (px * dx + py * dy) / (span * span)
                If t < -0.23 OrElse t > 1.23 Then Continue For
                Dim clampedT = Math.Min(1.0, Math.Max(0.0, t))
                ' The sin(πt) envelope pins the ridge to zero at both corners. Only the middle of
                ' the edge wanders, by up to about 8.6 px.
                Dim ridge = Math.Sin(clampedT * Math.PI) * (5.5 * Math.Sin(8 * clampedT + offset) + 3.1 * Math.Sin(19 * clampedT - offset))
                ' Signed perpendicular distance from the edge, measured from the wandering ridge
                ' instead of the straight edge.
                Dim normal = (px * dy - py * dx) / span - ridge
                ' Equals 1 along the edge itself and fades to 0 over 15 px past either corner.
                ' Edge 0 has a span of about 71.6, so its cut-off at t = 1.23 lies 16.5 px out,
                ' where the mask is already 0.
                Dim mask = 1 - Math.Min(1.0, Math.Abs(t - clampedT) * span / 15)
                ' A 4-bit hash of the shared coordinates gives -7 to 8. The +180 keeps both sums
                ' positive, since x + ox reaches -128 and y + oy reaches -96.
                Dim variation = (((x + ox + 180) * 31 Xor (y + oy + 180) * 59) And 15) - 7
                Dim luminance = variation + CInt(4 * Math.Sin(0.68 * (clampedT * span) + normal * 0.45))
                ' The alpha factor is 1 within roughly 8 px of the ridge and reaches 0 at about 22
                ' px. Noise jitters the boundary so it is not a clean line.
                Dim blue = Math.Min(1.0, Math.Max(0.0, (22 - Math.Abs(normal) + 0.34 * variation) / 14))
                If blue <= 0 OrElse mask <= 0 Then Continue For
                ' Blends from 0 at about normal -7 to 1 at about normal 9. Red 0 gives the base
                ' colour (78,132,134) and red 1 gives (143,129,96).
                Dim red = Math.Max(0.0, Math.Min(1.0, (normal + 7 + 0.19 * variation) / 16))
                ' Brightens dashed strips in a narrow band 2 to 4.4 px on the negative side of the
                ' ridge. The sine on t sets where the dashes fall along the edge.
                Dim terrace = If(normal < -2 AndAlso normal > -4.4 AndAlso Math.Sin(28 * clampedT + offset) > 0.12, 18, 0)
                ' With luminance at most ±12 and a terrace of 18, every channel stays between 67
                ' and 173. That keeps Color.FromArgb within its 0 to 255 range.
                surface.SetPixel(x, y, Color.FromArgb(
                    CInt(255 * blue * mask),
                    CInt(78 + 65 * red) + luminance + terrace,
                    CInt(132 - 3 * red) + luminance + terrace,
                    CInt(134 - 38 * red) + luminance + terrace))
            Next
        Next

        Return surface
    End Function

    ' Pedestrian wildlife sprites: 18x18 animation frames mirroring the client's populace
    ' sprites (butterfly/rabbit/bird/fish under Data/plr/*). Palettes echo the client art.
    Friend Function Wildlife(code As Integer) As Bitmap
        ' Bits of the code: code \ 8 is the kind, Mod 4 the frame, and bit 2 the facing. For
        ' example, 13 gives kind 1, frame 1, mirrored. A kind matching no case leaves the bitmap
        ' blank.
        Dim kind = CType(code \ 8, WildlifeKind), frame = code Mod 4
        Dim bitmap As New Bitmap(18, 18, Imaging.PixelFormat.Format32bppPArgb)
        Using g = Graphics.FromImage(bitmap)
            Select Case kind
                Case WildlifeKind.Butterfly : DrawButterfly(g, frame)
                Case WildlifeKind.Rabbit : DrawRabbit(g, frame)
                Case WildlifeKind.Songbird : DrawBird(g, frame)
                Case WildlifeKind.Fish : DrawFish(g, frame)
            End Select
        End Using
        ' Here \ binds tighter than And, and a nonzero result converts to True. The flip runs
        ' after the Using block has released the Graphics.
        If code \ 4 And 1 Then bitmap.RotateFlip(RotateFlipType.RotateNoneFlipX)
        Return bitmap
    End Function

    ' Four 18x18 frames: two tail flicks and two swims; mirrors the client's aqua sprites.
    Private Sub DrawFish(g As Graphics, frame As Integer)
        ' Flick frames 0 and 3 use translucent colours, add two tail lines, and omit the fin and
        ' eye.
        Dim flick = frame = 0 OrElse frame = 3
        Using body As New SolidBrush(If(flick, Color.FromArgb(134, 37, 84, 94), Color.FromArgb(43, 83, 86))),
              belly As New SolidBrush(If(flick, Color.FromArgb(120, 133, 177, 164), Color.FromArgb(202, 211, 178))),
              fin As New SolidBrush(Color.FromArgb(154, 169, 115, 70)),
              eye As New SolidBrush(Color.FromArgb(32, 42, 43)),
              edge As New Pen(Color.FromArgb(155, 171, 209, 194))
            If flick Then
                g.DrawLine(edge, 1, 7, 5, 9)
                g.DrawLine(edge, 0, 14, 5, 11)
            Else
                Dim angle = If(frame = 1, -32, 27)
                ' Translating to (9,9), rotating and translating back turns frames 1 and 2 about
                ' the sprite centre. The transform stays on the Graphics, so every shape drawn
                ' after it is rotated too.
                g.TranslateTransform(9, 9)
                g.RotateTransform(angle)
                g.TranslateTransform(-9, -9)
            End If
            g.FillPolygon(body, {New Point(2, 6), New Point(6, 9), New Point(2, 13), New Point(3, 10)}) ' tail
            g.FillPolygon(body, {New Point(5, 10), New Point(9, 6), New Point(14, 7), New Point(16, 9), New Point(13, 12), New Point(9, 12)}) ' body
            g.FillPolygon(belly, {New Point(6, 10), New Point(11, 9), New Point(16, 9), New Point(12, 12), New Point(9, 11)})
            If Not flick Then
                g.FillPolygon(fin, {New Point(8, 7), New Point(9, 4), New Point(12, 7)}) ' dorsal fin
                g.FillRectangle(eye, 13, 8, 1, 1)
            End If
        End Using
    End Sub

    ' Four 18x18 frames of wing spans: wide, half, nearly closed, and a glide pose.
    Private Sub DrawButterfly(g As Graphics, frame As Integer)
        ' The half-width of each wing per frame. Frame 0 puts the tips at x 2 and 14; frame 2 puts
        ' them at 7 and 9.
        Dim span = {6, 3, 1, 4}(frame)
        Using body As New SolidBrush(Color.FromArgb(73, 56, 43)),
              fill As New SolidBrush(Color.FromArgb(240, 166, 63)),
              spot As New SolidBrush(Color.FromArgb(255, 229, 151))
            ' Draws the left wing (-1) and then the right wing (1) as mirrors of each other. The
            ' dark outline goes first, with the coloured fill and spot inset over it. The body bar
            ' is drawn last so it sits on top of both wings.
            For Each side In {-1, 1}
                Dim tip = 8 + side * span
                g.FillPolygon(body, {New Point(8, 11), New Point(tip, 4), New Point(tip + side, 8),
                                     New Point(tip, 11), New Point(8 + side * (span \ 2), 14), New Point(8, 12)})
                g.FillPolygon(fill, {New Point(8, 11), New Point(tip, 6), New Point(tip, 9), New Point(8 + side, 12)})
                g.FillRectangle(spot, tip, 6, 1, 2)
            Next
            g.FillRectangle(body, 8, 8, 1, 6)
        End Using
    End Sub

    ' Four 18x18 frames: a sit, two hops, and a raised head.
    Private Sub DrawRabbit(g As Graphics, frame As Integer)
        Dim hop = frame = 1 OrElse frame = 2
        ' Hop frames 1 and 2 stretch the body to 12 px and push the head and front legs forward.
        ' Frame 3 lifts the head 2 px.
        Dim headX = If(hop, 12, 10)
        Dim headY = If(frame = 3, 7, 9)
        Using fur As New SolidBrush(Color.FromArgb(157, 132, 98)),
              dark As New SolidBrush(Color.FromArgb(83, 73, 57)),
              pale As New SolidBrush(Color.FromArgb(214, 195, 155)),
              ear As New SolidBrush(Color.FromArgb(188, 144, 125))
            g.FillEllipse(dark, 2, 10, If(hop, 12, 10), 7)
            g.FillEllipse(fur, 2, 9, If(hop, 12, 10), 7) ' body
            g.FillRectangle(pale, 1, 11, 3, 3) ' tail
            g.FillRectangle(dark, If(hop, 1, 4), 15, If(hop, 5, 4), 2) ' hind legs
            g.FillRectangle(fur, If(hop, 12, 9), 14, 4, 2) ' front legs
            g.FillEllipse(fur, headX - 1, headY - 2, 6, 7) ' head
            g.FillRectangle(pale, headX + 2, headY + 2, 4, 2) ' muzzle
            ' In the hop frames the ear tip swings 2 px further back.
            Dim twitch = If(hop, 3, 1)
            g.FillPolygon(dark, {New Point(headX, headY), New Point(headX - twitch - 1, headY - 6),
                                 New Point(headX - twitch, headY - 7), New Point(headX + 2, headY - 1)})
            g.FillRectangle(fur, headX + 1, headY - 7, 2, 6)
            g.FillRectangle(ear, headX + 2, headY - 6, 1, 3)
            g.FillRectangle(dark, headX + 3, headY, 1, 1) ' eye
        End Using
    End Sub

    ' Four 18x18 frames: hop, crouch, high flight, mid flight; mirrors the client's bird grids.
    Private Sub DrawBird(g As Graphics, frame As Integer)
        ' The y of the wing tip at (3, wing) per frame. A value of 2 lifts the wing well above the
        ' body, and 12 drops it below the body line.
        Dim wing = {2, 5, 12, 7}(frame)
        Using body As New SolidBrush(Color.FromArgb(59, 82, 85)),
              lit As New SolidBrush(Color.FromArgb(95, 135, 142)),
              beak As New SolidBrush(Color.FromArgb(226, 172, 83)),
              eye As New SolidBrush(Color.FromArgb(241, 222, 173))
            g.FillPolygon(body, {New Point(2, 8), New Point(8, 10), New Point(12, 8), New Point(13, 12), New Point(7, 13)}) ' body
            ' Reuses the beak brush for the rectangle under the body.
            g.FillRectangle(beak, 8, 11, 5, 2) ' tail
            g.FillRectangle(body, 12, 7, 3, 4) ' head
            g.FillRectangle(eye, 13, 9, 2, 1) ' eye
            g.FillRectangle(beak, 15, 9, 2, 1) ' beak
            g.FillPolygon(lit, {New Point(7, 10), New Point(3, wing), New Point(7, wing + 1), New Point(12, 10)}) ' wing
            g.FillRectangle(eye, 6, wing + 2, 2, 1) ' wing
        End Using
    End Sub
End Module
