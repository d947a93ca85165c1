' Paints the capture popup and a small sky scene, both scaled from fixed logical grids onto
' whatever rectangle the caller supplies. The module's DaylightArt routines pick colours and sun
' or moon positions from tables indexed by the integer value of a DayPhase. FlagCaptureWindow
' keeps one elapsed-seconds counter, fed by Advance. Each redraw derives every timed effect from
' that counter: the flag swap, the hopping units and the confetti burst. LayoutSubParts must run
' before drawing, because the scale and origin it sets are what Box uses to place every rectangle.
Imports System.Drawing
Imports LORDETRA.Core

Friend Module DaylightArt
    ''' <summary>
    ''' Each table holds eight entries and is read with CInt(phase), so every DayPhase value passed
    ''' in must fall between 0 and 7; the third tint is Color.Empty, the same value the window later
    ''' passes to clear the sprite tint.
    ''' </summary>
    Private ReadOnly light() As Color = {
        Color.FromArgb(37, 231, 169, 151), Color.FromArgb(23, 255, 220, 149),
        Color.Empty, Color.FromArgb(32, 255, 184, 97),
        Color.FromArgb(51, 180, 111, 108), Color.FromArgb(65, 53, 60, 94),
        Color.FromArgb(82, 22, 34, 63), Color.FromArgb(94, 20, 33, 47)
    }
    Private ReadOnly skyTop() As Color = {
        Color.FromArgb(119, 104, 144), Color.SkyBlue,
        Color.SteelBlue, Color.CadetBlue, Color.FromArgb(121, 78, 118),
        Color.FromArgb(52, 53, 93), Color.FromArgb(21, 30, 63),
        Color.FromArgb(16, 29, 48)
    }
    Private ReadOnly horizon() As Color = {
        Color.FromArgb(255, 188, 133), Color.PaleGoldenrod,
        Color.LightSkyBlue, Color.Wheat, Color.Salmon,
        Color.FromArgb(159, 117, 137), Color.FromArgb(64, 81, 119),
        Color.FromArgb(66, 95, 111)
    }
    ''' <summary>
    ''' Points are in the 80 by 30 grid used by Paint; the body moves between consecutive points, so
    ''' a segment index needs a following entry.
    ''' </summary>
    Private ReadOnly sunArc() As Point = {New Point(14, 21), New Point(24, 15),
        New Point(35, 8), New Point(45, 8), New Point(60, 16), New Point(73, 26)}
    Private ReadOnly moonArc() As Point = {New Point(9, 22), New Point(32, 8),
        New Point(49, 8), New Point(72, 24)}
    Friend Function Tint(ByVal phase As DayPhase) As Color
        Return light(CInt(phase))
    End Function

    Friend Sub DrawAnimalEye(ByVal batch As DrawingBatch,
                             ByVal box As Rectangle, ByVal setId As Integer,
                             ByVal pose As UnitSpriteAnimation, ByVal frame As Integer,
                             ByVal left As Boolean)
        ' The eye position is given on a 48-unit sprite grid; a Nothing result means no eye is
        ' drawn for this set, pose and frame.
        Dim ePoint = UnitArt.AnimalEye(setId, pose, frame, left)
        If ePoint Is Nothing Then Return
        ' Adding 0.5 aims at the centre of the grid cell rather than its corner.
        Dim x As Integer = box.Left + CInt((ePoint.Value.X + 0.5R) * box.Width / 48)
        Dim y As Integer = box.Top + CInt((ePoint.Value.Y + 0.5R) * box.Height / 48)
        Dim r As Integer = Math.Max(1, CInt(box.Width / 48))
        ' The eye is 2r wide and r tall, so for a 96-pixel box r is 2, the core is 4 by 2 and the
        ' glow drawn first around it is 8 by 6.
        Dim eye As New Rectangle(x - r \ 2, y - r \ 2, Math.Max(1, r * 2), r)
        If left Then eye.Offset(-r, 0)
        batch.FillRectangle(Rectangle.Inflate(eye, r, r),
                            Color.FromArgb(115, 198, 15, 27))
        batch.FillRectangle(eye, Color.FromArgb(255, 46, 39))
    End Sub

    Friend Sub DrawSky(ByVal batch As DrawingBatch, ByVal box As Rectangle,
                       ByVal phase As DayPhase, Optional ByVal seconds As Double = -1.0,
                       Optional ByVal handoffProgress As Double = -1.0)
        ' Day phases use segment p on sunArc and night phases use p minus 5 on moonArc, so p at
        ' most 4 by day and 5 to 7 by night keep segment + 1 inside the arrays.
        Dim p As Integer = CInt(phase)
        Dim night As Boolean = DayCycle.IsNight(phase)
        ' The backdrop is one pixel larger on every side than the clipped area, leaving a frame
        ' around the scene.
        batch.FillRectangle(Rectangle.Inflate(box, 1, 1), Color.FromArgb(35, 49, 60))
        batch.PushClip(box)
        ' Seven bands of 4 units cover rows 0 to 28, fading linearly from skyTop at row 0 to
        ' horizon at row 6; water later paints over the lowest bands.
        For row As Integer = 0 To 6
            Dim amount As Double = row / 6.0R
            Dim top, bottom As Color
            top = skyTop(p)
            bottom = horizon(p)
            Dim ink As Color = Color.FromArgb(CInt(top.R * (1 - amount) + bottom.R * amount),
                                              CInt(top.G * (1 - amount) + bottom.G * amount),
                                              CInt(top.B * (1 - amount) + bottom.B * amount))
            Paint(batch, box, 0, row * 4, 80, 4, ink)
        Next
        If night Then
            ' Eleven stars are scattered with modular steps; star 1, for example, lands at x 38, y
            ' 10, always in the upper 16 rows.
            For star As Integer = 0 To 10
                Paint(batch, box, (7 + 31 * star) Mod 79, (3 + 7 * star) Mod 16,
                      1, 1, Color.FromArgb(222, 229, 201))
            Next
        End If

        Dim arc() As Point = If(night, moonArc, sunArc)
        Dim segment As Integer = If(night, p - 5, p)
        ' With no seconds the body sits halfway along its segment; otherwise it eases toward the
        ' next point, reaching about 63 percent at 22 seconds and never quite arriving.
        Dim eased As Double = If(seconds < 0.0R, 0.5R,
                                 1.0R - Math.Exp(-seconds / 22.0R))
        Dim sx As Integer = CInt(arc(segment).X +
                                 (arc(segment + 1).X - arc(segment).X) * eased)
        Dim sy As Integer = CInt(arc(segment).Y +
                                 (arc(segment + 1).Y - arc(segment).Y) * eased)
        If handoffProgress >= 0.0R Then
            ' The handoff slides the body in from the start of the previous segment, or from a low
            ' point at the left edge when there is none.
            Dim departed As Point = If(segment > 0, arc(Math.Max(0, segment - 1)),
                                       New Point(1, 26))
            ' This is the smoothstep curve, so the slide starts and ends with zero speed and is
            ' exactly halfway at progress 0.5.
            Dim eased_handoff As Double = handoffProgress * handoffProgress _
                                             * (3.0R - 2.0R * handoffProgress)
            sx = CInt(departed.X + (sx - departed.X) * eased_handoff)
            sy = CInt(departed.Y + (sy - departed.Y) * eased_handoff)
        End If
        Dim body As Color = If(night, Color.FromArgb(235, 231, 194),
                               Color.FromArgb(255, 230, 136))
        For dy As Integer = -4 To 4
            ' The chord gives a roughly round disc: 11 units wide at its middle row and 7 at the
            ' top and bottom rows.
            Dim chord As Integer = CInt(Math.Sqrt(23 - dy * dy))
            Paint(batch, box, sx - chord, sy + dy, chord * 2 + 1, 1,
                  If(Not night AndAlso dy > 1,
                     Color.FromArgb(255, 190, 91), body))
        Next
        ' Two darker cells on the moon's face.
        If night Then Paint(batch, box, sx - 2, sy + 1, 2, 1,
                            Color.FromArgb(175, 186, 177))

        ' Water and land, drawn after the sun with clipping so the disc dips
        ' toward and then disappears below the horizon.
        Dim water As Color = If(night, Color.FromArgb(34, 60, 80),
                                Color.FromArgb(83, 137, 150))
        Paint(batch, box, 0, 24, 80, 6, water)
        ' The shimmer runs on elapsed seconds normally, or on the handoff progress over half a
        ' sine period during a handoff.
        Dim phaseRadians As Double = If(handoffProgress < 0.0R, seconds * 1.4R,
                                        handoffProgress * Math.PI)
        For reflect As Integer = 0 To 2
            ' The offset is the rounded sine, so each reflection stripe shifts by -1, 0 or 1
            ' units, with stripes out of phase.
            Dim offset As Integer = CInt(Math.Sin(phaseRadians + reflect * 2))
            Paint(batch, box, sx - 4 + reflect + offset, 24 + reflect * 2,
                  8 - 2 * reflect, 1, body)
        Next
        For ridge As Integer = 0 To 9
            ' Ridge heights vary by modular step and shrink to the right, for example 3, 6, 5, 3
            ' units for the first four, covering x 0 to 30.
            Dim top As Integer = 3 + ((ridge * 7) Mod 4) - ridge \ 3
            Paint(batch, box, ridge * 3, 25 - top, 3, top,
                  Color.FromArgb(47, 68, 73))
        Next
        batch.PopClip()
    End Sub

    Private Sub Paint(ByVal batch As DrawingBatch, ByVal box As Rectangle,
                      ByVal x As Integer, ByVal y As Integer,
                      ByVal w As Integer, ByVal h As Integer, ByVal ink As Color)
        ' Both edges are rounded separately from grid to pixels, so neighbouring cells meet
        ' without gaps; at least one pixel is always filled.
        Dim px As Integer = box.X + CInt(x * box.Width / 80.0R)
        Dim py As Integer = box.Y + CInt(y * box.Height / 30.0R)
        Dim px2 As Integer = box.X + CInt((x + w) * box.Width / 80.0R)
        Dim py2 As Integer = box.Y + CInt((y + h) * box.Height / 30.0R)
        batch.FillRectangle(New Rectangle(px, py, Math.Max(1, px2 - px),
                                          Math.Max(1, py2 - py)), ink)
    End Sub
End Module

''' <summary>
''' A timed popup that runs for 2.15 seconds and then reports Finished; nothing is drawn beyond what
''' BuildDrawCommands recomputes from seconds.
''' </summary>
Friend NotInheritable Class FlagCaptureWindow
    Inherits OrderPopupWindow

    Private ReadOnly capture As UiFlagCaptured
    Private ReadOnly phase As DayPhase
    Private ReadOnly heading As String
    Private ReadOnly location As String
    Private Shared ReadOnly ink As Color = Color.FromArgb(27, 41, 51)
    Private Shared ReadOnly cream As Color = Color.FromArgb(255, 240, 200)
    Private seconds As Double
    Private scale As Double
    Private origin As Point

    Friend Sub New(ByVal capture As UiFlagCaptured, ByVal phase As DayPhase)
        Me.capture = capture
        Me.phase = phase
        Dim flag = capture.Flag
        Select Case flag.Site
            Case FlagSite.SupplyBase : heading = "BASE CAPTURED!"
            Case FlagSite.Village : heading = "VILLAGE CAPTURED!"
            Case Else : heading = "FLAG CAPTURED!"
        End Select
        ' A null or empty map label falls back to the hex coordinates of the flag.
        location = If(String.IsNullOrEmpty(flag.MapLabel),
                      $"Hex {flag.Position.X}, {flag.Position.Y}",
                      flag.MapLabel)
    End Sub

    Public Overrides Sub Advance(ByVal delta As Double)
        seconds += delta
    End Sub

    Public Overrides ReadOnly Property Finished As Boolean
        Get
            Return seconds >= 2.15
        End Get
    End Property

    Protected Overrides Sub LayoutSubParts()
        ' The panel is laid out on a 680 by 410 reference and never scaled beyond 1.65, so a 1360
        ' by 820 area gives 1.65 rather than 2; origin then centres the 540 by 250 panel.
        scale = Math.Min(1.65, Math.Min(Bounds.Width / 680.0R,
                                          Bounds.Height / 410.0R))
        origin = New Point(Bounds.Left + (Bounds.Width - CInt(540 * scale)) \ 2,
                           Bounds.Top + (Bounds.Height - CInt(250 * scale)) \ 2)
    End Sub

    Private Function Box(ByVal x As Double, ByVal y As Double,
                         ByVal w As Double, ByVal h As Double) As Rectangle
        ' Like Paint, the size comes from the difference of the rounded edges, so boxes sharing an
        ' edge touch exactly.
        Return New Rectangle(origin.X + CInt(x * scale),
                             origin.Y + CInt(y * scale),
                             Math.Max(1, CInt((x + w) * scale) - CInt(x * scale)),
                             Math.Max(1, CInt((y + h) * scale) - CInt(y * scale)))
    End Function

    Public Overrides Sub BuildDrawCommands(ByVal batch As DrawingBatch)
        Dim flag = capture.Flag
        ' Order matters: dimmed backdrop, offset shadow, panel, then the colour strip and heading
        ' on top.
        batch.FillRectangle(Bounds, Color.FromArgb(132, 11, 20, 26))
        batch.FillRectangle(Box(4, 5, 540, 250), Color.FromArgb(147, 9, 17, 23))
        batch.FillRectangle(Box(0, 0, 540, 250), ink)
        batch.FillRectangle(Box(0, 0, 540, 4), flag.Color)
        batch.DrawText(heading, Box(13, 5, 1, 1).Location,
                       "Arial Black", CSng(23 * scale), cream)

        Dim clip = Box(5, 39, 530, 169)
        batch.PushClip(clip)
        ' The daylight tint applies to the landscape, building, flags and celebrants, and is
        ' cleared before the confetti so the confetti keeps its plain colours.
        batch.SetSpriteTint(DaylightArt.Tint(phase))
        DrawLandscape(batch, capture.Ground, clip)
        If flag.HasBuilding Then
            Dim [structure] = Box(298, 77, 152, 124)
            batch.DrawSprite(HexMapView.BuildingArt(flag, False), [structure])
            batch.DrawSprite(HexMapView.BuildingArt(flag, True), [structure])
        End If
        Dim firstFlag As Integer = If(flag.HasBuilding, 347, 303)
        ' One pole per unit of flag.Value, 22 units apart; with a building they start further
        ' right and stand higher on the scene.
        For pole As Integer = 0 To flag.Value - 1
            DrawFlag(batch, firstFlag + pole * 22, If(flag.HasBuilding, 121, 193),
                     pole)
        Next
        DrawCelebrants(batch)
        batch.SetSpriteTint(Color.Empty)
        DrawConfetti(batch)
        batch.PopClip()

        batch.FillRectangle(Box(5, 209, 530, 1), flag.Color)
        batch.DrawText(location, Box(13, 215, 1, 1).Location,
                       "Georgia", CSng(21 * scale), cream)
        batch.DrawText(flag.RegimeName, Box(356, 216, 1, 1).Location,
                       "Segoe UI", CSng(18 * scale), flag.Color)
    End Sub

    Private Sub DrawFlag(ByVal batch As DrawingBatch, ByVal x As Integer,
                         ByVal foot As Integer, ByVal pole As Integer)
        ' Poles are half as tall on buildings, and the cloth is shorter there too.
        Dim height As Integer = If(capture.Flag.HasBuilding, 60, 122)
        Dim top As Integer = foot - height
        batch.FillRectangle(Box(x, top, 4, height), ink)
        batch.FillRectangle(Box(x, top, 2, height), cream)
        batch.FillRectangle(Box(x - 1, top - 3, 5, 4), Color.Gold)
        ' The old cloth is lowered first, then the new colour rises from the
        ' mast base to the top without changing the pole.
        Dim rise As Double = Math.Min(1.0R, seconds / 0.38R)
        Dim settle As Double = Math.Max(0.0R,
            Math.Min(1.0R, (seconds - 0.38R) / 0.65R))
        ' Over the first 0.38 seconds the old cloth slides from the mast top to its base; from
        ' 0.38 to 1.03 seconds the new colour rises back, so at 0.19 seconds the old cloth is
        ' halfway down.
        Dim displaced As Double = If(seconds < 0.38R, 1.0R - rise, settle)
        Dim colour As Color = If(seconds < 0.38R, capture.PreviousColor,
                                 capture.Flag.Color)
        Dim width As Integer = If(capture.Flag.IsBase, 28, 54)
        Dim clothHeight As Integer = If(capture.Flag.HasBuilding, 14, 24)
        Dim baseY As Double = top + 3 + (1.0R - displaced) *
                              (height - clothHeight - 6)
        For fold As Integer = 0 To 8
            ' Integer division spreads the width over nine folds that tile it exactly even when it
            ' is not a multiple of nine.
            Dim left As Integer = x + 3 + fold * width \ 9
            Dim visualWidth As Integer = x + 3 + (fold + 1) * width \ 9 - left
            ' The ripple grows toward the free end of the cloth.
            Dim sway As Double = Math.Sin(fold * 0.63R - seconds * 8.0R +
                pole * 0.5R) * fold * 0.45R
            ' Shading ranges from 0.78 to 1.0, so a channel is only ever darkened and never
            ' overflows 255.
            Dim light As Double = 0.89R + 0.11R * Math.Cos(fold * 0.63R -
                seconds * 8.0R + pole * 0.5R)
            batch.FillRectangle(Box(left, baseY + sway - 1, visualWidth,
                                    clothHeight + 2), ink)
            batch.FillRectangle(Box(left, baseY + sway + 1, visualWidth,
                                    clothHeight - 2),
                Color.FromArgb(CInt(colour.R * light),
                               CInt(colour.G * light),
                               CInt(colour.B * light)))
        Next
    End Sub

    Private Sub DrawCelebrants(ByVal batch As DrawingBatch)
        Dim dwarf = capture.Flag.FactionId = 2
        Dim marid = capture.Flag.FactionId = 3
        Dim cat = capture.Flag.FactionId = 4
        ' Only faction ids 1 to 4 get celebrants; any other faction shows the scene without them.
        If dwarf OrElse marid OrElse cat OrElse capture.Flag.FactionId = 1 Then
            For actor As Integer = 0 To 2
                ' Each of the three actors starts 0.1 seconds after the previous one, from 0.22
                ' seconds.
                Dim local As Double = Math.Max(0.0R, seconds - 0.22 - actor * 0.1)
                ' A damped bounce: at local 0.24 the hop is about 17 units, and after 1.3 seconds
                ' it is zero.
                Dim hop As Double = If(local < 1.3R,
                    Math.Abs(Math.Sin(local * 6.6R)) *
                    Math.Exp(-local * 1.1R) * 22.0R, 0.0R)
                Dim left As Integer = 46 + actor * 54
                ' The middle actor is drawn larger and lower, so it appears in front of the other
                ' two.
                Dim footY As Integer = If(actor = 1, 196, 183)
                Dim width As Integer = If(actor = 1, 84, 69)
                batch.FillRectangle(Box(left + width * 0.24R, footY - 3,
                                        width * 0.5R, 3),
                                    Color.FromArgb(140, 35, 48, 40))
                ' Faction 1 uses sprite 116 for all three actors; dwarfs get one sprite per actor,
                ' and the other two factions replace the choice with UnitArt ids, the cat cycling
                ' four walk frames at five per second.
                Dim sprite = If(dwarf, 122 + actor, 116)
                If marid Then sprite = UnitArt.GetSpriteId(
                    12, UnitSpriteAnimation.Idle, actor)
                If cat Then sprite = UnitArt.GetSpriteId(
                    17, UnitSpriteAnimation.Movement,
                    CInt(seconds * 5.0R + actor) Mod 4)
                batch.DrawSprite(sprite, Box(left, footY - width - hop,
                                              width, width))
            Next
        End If
    End Sub

    Private Sub DrawConfetti(ByVal batch As DrawingBatch)
        Dim local As Double = seconds - 0.48
        ' Confetti is visible only between 0.48 and 2.13 seconds.
        If local < 0.0R OrElse local > 1.65R Then Return
        For piece As Integer = 0 To 37
            ' Pieces leave in seven waves 0.035 seconds apart, by piece Mod 7.
            Dim t As Double = local - (piece Mod 7) * 0.035R
            If t < 0.0R Then Continue For
            ' Horizontal speed is (piece * 59) Mod 347 minus 173, between -173 and 173, so piece 1
            ' drifts left at 114 units per second.
            Dim x As Double = 255 + (piece * 59 Mod 347 - 173) * t
            ' A ballistic path: launch speed upward 99 to 228, here 128 for piece 1, pulled back
            ' down by the 116 t squared term.
            Dim y As Double = 150 - (99 + piece * 29 Mod 130) * t + 116 * t * t
            Dim colour As Color = If(piece Mod 3 = 0, cream,
                 If(piece Mod 3 = 1, capture.Flag.Color, Color.Gold))
            ' The width flickers between 2 and 5 units, which suggests spinning paper.
            batch.FillRectangle(Box(x, y, 2 + 3 * Math.Abs(Math.Cos(piece + t * 9)),
                                    3), colour)
        Next
    End Sub
End Class
