' Blocky combat effects laid out on a 48 by 48 design grid. Each routine describes rectangles in
' grid units, and DrawBlock scales them into the given bounds and can mirror them horizontally.
' DrawBloodSpatter animates over a progress value from 0 to 1, fading in six alpha steps while
' droplets spread and fall. DrawBloodPool draws a static stain. DrawBoulder flies a stone along an
' arc for the first BoulderFlight of its age, then bursts into dust for BoulderDust. The machine
' flag swaps the blood palette for slate, teal and gold.
Imports System.Drawing
Imports LORDETRA.Core

''' <summary>Low-resolution impact presentation shared by hand-to-hand and
''' ranged combat.  It deliberately stays abstract rather than bespoke to any one
''' creature: dark seed, reddish core and small droplets compose a bio-mechanical body.</summary>
Friend Module CombatEffects
    ''' <summary>
    ''' Flight and dust together span 0.98, which matches the cutoff at the start of DrawBoulder.
    ''' </summary>
    Friend Const BoulderFlight As Double = 0.6
    Friend Const BoulderDust As Double = 0.38

    Private ReadOnly BloodDark As Color = Color.FromArgb(128, 16, 26)
    Private ReadOnly BloodBright As Color = Color.FromArgb(231, 42, 50)
    ''' <summary>
    ''' Grid offsets from the spatter centre at (24, 27). Most are negative in y, so droplets fly
    ''' upward before the fall term pulls them down.
    ''' </summary>
    Private ReadOnly DropletPaths As Point() = {
        New Point(-23, -7), New Point(-14, -20), New Point(-7, -26), New Point(5, -21), New Point(15, -16),
        New Point(25, -9), New Point(19, 4), New Point(10, 10), New Point(-11, 7), New Point(-18, 5)
    }

    Public Sub DrawBloodSpatter(batch As DrawingBatch, spriteBounds As Rectangle, individualId As Integer, progress As Double, Optional machine As Boolean = False)
        If progress >= 1 Then Return

        ' Progress 0.5 gives block 3 and alpha 255 - 132 = 123. The last block, 5, gives alpha 35,
        ' and progress of 1 or more has already returned.
        Dim blockIndex As Integer = Math.Min(5, CInt(Math.Floor(progress * 6)))
        Dim dark As Color = Color.FromArgb(255 - blockIndex * 44, If(machine, Color.DarkSlateGray, BloodDark))
        Dim bright As Color = Color.FromArgb(255 - blockIndex * 44, If(machine, Color.Gold, BloodBright))
        ' Spread grows from 0.22 to 1.0, while the fall is quadratic, reaching 19 grid units at
        ' the end.
        Dim spread As Double = 0.22 + 0.78 * progress
        Dim fall As Double = 19.0 * progress * progress
        ' The parity of individualId mirrors the droplet pattern, so even and odd ids splash in
        ' opposite directions.
        Dim side As Integer = If((individualId And 1) = 0, 1, -1)

        ' The central clot shows only during the first 45% of the animation.
        If progress < 0.45 Then
            DrawBlock(batch, spriteBounds, 20, 24, 9, 7, dark)
            DrawBlock(batch, spriteBounds, 22, 23, 5, 6, bright)
        End If

        For i As Integer = 0 To DropletPaths.Length - 1
            Dim droplet As Point = DropletPaths(i)
            ' For droplet (-23, -7) with side 1 at progress 0.5: spread is 0.61 and fall is 4.75,
            ' giving x = 24 - 14 = 10 and y = 27 + CInt(0.48) = 27.
            Dim x As Integer = 24 + CInt(droplet.X * side * spread)
            Dim y As Integer = 27 + CInt(droplet.Y * spread + fall)
            ' Droplets 0, 3, 6 and 9 are 4-unit blocks with a 2-unit bright centre; the rest are
            ' plain 2-unit blocks.
            Dim block As Integer = If(i Mod 3 = 0, 4, 2)
            DrawBlock(batch, spriteBounds, x, y, block, block, dark)
            If block = 4 Then DrawBlock(batch, spriteBounds, x, y, 2, 2, bright)
        Next
    End Sub

    Public Sub DrawBloodPool(batch As DrawingBatch, bounds As Rectangle, facesLeft As Boolean, Optional machine As Boolean = False)
        If machine Then
            ' A smear of slate, teal and gold: wrecked machinery.
            DrawBlock(batch, bounds, 9, 43, 25, 3, Color.DarkSlateGray, facesLeft)
            DrawBlock(batch, bounds, 15, 39, 9, 5, Color.CadetBlue, facesLeft)
            DrawBlock(batch, bounds, 29, 40, 6, 3, Color.DarkGoldenrod, facesLeft)
            Return
        End If

        Dim edge As Color = Color.FromArgb(91, 24, 34)
        DrawBlock(batch, bounds, 12, 43, 20, 5, edge, facesLeft)
        DrawBlock(batch, bounds, 7, 44, 29, 3, edge, facesLeft)
        DrawBlock(batch, bounds, 16, 42, 11, 2, edge, facesLeft)
        DrawBlock(batch, bounds, 10, 44, 23, 2, BloodDark, facesLeft)
        DrawBlock(batch, bounds, 16, 43, 11, 2, BloodDark, facesLeft)
        DrawBlock(batch, bounds, 13, 44, 6, 1, BloodBright, facesLeft)
        ' A drop trailing off, as though it had walked before stopping.
        DrawBlock(batch, bounds, 37, 46, 3, 2, edge, facesLeft)
        DrawBlock(batch, bounds, 5, 42, 2, 1, BloodDark, facesLeft)
    End Sub

    Friend Sub DrawBoulder(batch As DrawingBatch, source As Point, target As Point, age As Double, size As Integer, arc As Integer)
        ' Ages below 0 or above 0.98 draw nothing.
        If age < 0 OrElse age > 0.98 Then Return

        ' Sizes are clamped to at least 4 pixels.
        size = Math.Max(4, size)
        If age < BoulderFlight Then
            Dim phase As Double = age / BoulderFlight
            Dim x As Integer = CInt(source.X + (target.X - source.X) * phase)
            ' The arc term peaks at arc pixels when phase is 0.5 and is subtracted to lift the
            ' stone upward. From (0, 100) to (100, 100) with arc 20, mid-flight is (50, 80).
            Dim y As Integer = CInt(source.Y + (target.Y - source.Y) * phase - 4 * arc * phase * (1 - phase))
            Dim bounds As New Rectangle(x - size \ 2, y - size \ 2, size, size)
            Dim dark As Color = Color.FromArgb(48, 48, 44)
            Dim pale As Color = Color.FromArgb(135, 134, 118)
            DrawBlock(batch, bounds, 10, 0, 27, 48, dark)
            DrawBlock(batch, bounds, 0, 9, 48, 28, dark)
            DrawBlock(batch, bounds, 5, 12, 38, 21, pale)
            DrawBlock(batch, bounds, 13, 4, 21, 36, pale)
            ' The highlight's x swings between 8 and 24 grid units to suggest rotation.
            Dim spin As Integer = 16 + CInt(8 * Math.Sin(phase * 12))
            DrawBlock(batch, bounds, spin, 8, 12, 8, Color.FromArgb(209, 205, 177))
        Else
            ' Rescales the dust span, so an age of 0.6 gives phase 0 and an age of 0.98 gives
            ' phase 1.
            Dim phase As Double = (age - BoulderFlight) / BoulderDust
            For i As Integer = 0 To 8
                ' Nine particles sit at -4 to 4 times size from the target. Their outward fraction
                ' grows from 0.16 to 0.73.
                Dim side As Double = (i - 4) * size
                Dim out As Double = side * (0.16 + 0.57 * phase)
                ' (i * 3 Mod 7) varies the height per particle. Lift peaks at mid-phase, while
                ' alpha falls from 240 to 0.
                Dim lift As Double = (1 - (i * 3 Mod 7) / 10.0) * size * 7 * phase * (1 - phase)
                Dim dustSize As Integer = Math.Max(1, CInt(size * (0.62 - 0.46 * phase)))
                Dim dustColor As Color = If(i Mod 2 = 0, Color.FromArgb(183, 164, 129), Color.FromArgb(132, 112, 91))
                batch.FillRectangle(New Rectangle(target.X + CInt(out) - dustSize \ 2, target.Y - CInt(lift) - dustSize, dustSize, dustSize), Color.FromArgb(CInt(240 * (1 - phase)), dustColor))
            Next
        End If
    End Sub

    Private Sub DrawBlock(batch As DrawingBatch, bounds As Rectangle, x As Integer, y As Integer, width As Integer, height As Integer, fill As Color, Optional facesLeft As Boolean = False)
        ' Mirrors within the 48-unit grid, so x 9 with width 25 becomes x 14.
        If facesLeft Then x = 48 - x - width
        Dim sx As Double = bounds.Width / 48.0
        Dim sy As Double = bounds.Height / 48.0
        Dim left As Integer = CInt(Math.Floor(x * sx))
        Dim top As Integer = CInt(Math.Floor(y * sy))
        ' Each block keeps at least one pixel in each dimension, even when bounds are smaller than
        ' 48.
        Dim right As Integer = Math.Max(left + 1, CInt(Math.Floor((x + width) * sx)))
        Dim bottom As Integer = Math.Max(top + 1, CInt(Math.Floor((y + height) * sy)))
        batch.FillRectangle(New Rectangle(bounds.Left + left, bounds.Top + top, right - left, bottom - top), fill)
    End Sub
End Module
