' Paints grass tufts and registers them with shipped mini-bush frames in the tile set under
' numeric frame codes. It then composes 128×128 hex grass tiles from sprites chosen by those
' codes. LoadSheets gets each sheet through AnimationSheet and gives it four consecutive codes.
' PaintPatch picks sprite places and codes by habitat and draws them through a caller-supplied
' lookup from code to bitmap. Both seed Random from fixed numbers, so a given silhouette or tile
' code paints the same picture on every run.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports LORDETRA.Core
Imports LORDETRA.Terrain

Friend Module GrassTileArt
    Friend Sub LoadSheets(directory As String, artwork As TerrainTileSet, rebuild As Boolean)
        Dim sheets = {"grass.png", "grass-flowers.png", "mini-bush.png"}
        For index = 0 To sheets.Length - 1
            ' Index 1 paints tufts with flowers, and index 2 takes the shipped mini-bush frames
            ' instead of painting.
            Dim flowers = index = 1
            Dim miniBush = index = 2
            Dim sheetName = sheets(index)
            Dim filePath = Path.Combine(directory, sheetName)
            Dim origin As String = Nothing
            Dim frames = AnimationSheet.LoadOrBuild(filePath, rebuild, Function() If(miniBush, AnimationSheet.ShippedPlantFrames(sheetName), AnimationSheet.CreateFrames(4, Function(silhouette, first) PaintTuft(silhouette, flowers))), origin)
            ' Grass gets codes FirstGrassTuft to +3 and flowers +4 to +7, the codes PaintPatch uses.
            ' Mini-bush gets its own block of four.
            Dim frameCode = If(miniBush, TerrainArt.FirstMiniBush, TerrainArt.FirstGrassTuft + index * 4)
            For animationFrame = 0 To 3
                ' Each of the four codes gets a bitmap. A shorter sheet repeats frames by modulo,
                ' and each repeat is a clone; with three frames, code +3 gets a clone of frame 0.
                Dim frame = frames(animationFrame Mod frames.Length)
                artwork.AddTransition(frameCode + animationFrame, If(animationFrame < frames.Length, frame, DirectCast(frame.Clone(), Bitmap)))
            Next
            ' Frames past the fourth are never registered, so they are disposed here.
            For i = 4 To frames.Length - 1
                frames(i).Dispose()
            Next
            artwork.Files.Add(New AssetEntry(sheetName, origin & " / ground cover variants", filePath, frameCode, "Plant sheets"))
        Next
    End Sub

    ''' <summary>
    ''' silhouette must be 0 to 3 because it indexes the four bloom colours. It also seeds the
    ''' random sequence and shifts the greens.
    ''' </summary>
    Private Function PaintTuft(silhouette As Integer, flowers As Boolean) As Bitmap
        Dim image As New Bitmap(24, 16, Imaging.PixelFormat.Format32bppPArgb)
        Dim rng As New Random(391 + silhouette * 71)
        Dim outline = Color.FromArgb(60, 77, 46)
        Dim green = Color.FromArgb(96 + 4 * silhouette, 120 + 3 * silhouette, 57)
        Dim highlight = Color.FromArgb(154 + 6 * silhouette, 166 + 3 * silhouette, 82)
        Using canvas = Graphics.FromImage(image), shadow As New SolidBrush(Color.FromArgb(68, 56, 61, 38)), fill As New SolidBrush(outline), line As New Pen(highlight)
            canvas.SmoothingMode = SmoothingMode.None
            canvas.FillEllipse(shadow, 3, 11, 18, 3)
            ' Fifteen triangular blades. The first five use the dark outline colour as a back
            ' layer that later green blades cover, and every fourth blade rises two pixels higher.
            For i = 0 To 14
                Dim root = rng.Next(6, 18)
                Dim base = rng.Next(11, 15)
                ' Tips lean away from column 12. A root at 16 adds 2 plus a random −5 to 4, giving
                ' 13 to 22, then the tip is clamped to the 24-pixel width.
                Dim tip = Math.Max(0, Math.Min(23, root + (root - 12) \ 2 + rng.Next(-5, 5)))
                Dim top = base - rng.Next(4, 10) - If(i Mod 4 = 0, 2, 0)
                fill.Color = If(i < 5, outline, green)
                canvas.FillPolygon(fill, {New Point(root - 1, base), New Point(root + 2, base), New Point(tip, top)})
                If i Mod 3 = 1 Then canvas.DrawLine(line, tip, top, (tip + root) \ 2, (top + base) \ 2)
            Next
            If flowers Then
                Dim colors = {Color.FromArgb(239, 220, 161), Color.FromArgb(231, 179, 66), Color.FromArgb(191, 170, 210), Color.FromArgb(224, 224, 187)}
                Using stem As New Pen(outline), bloom As New SolidBrush(colors(silhouette)), center As New SolidBrush(Color.FromArgb(185, 127, 49))
                    For i = 0 To 2
                        ' Three blooms near x 5, 11 and 17. Each is a plus of two rectangles with
                        ' a one-pixel centre, on a stem down to y 12.
                        Dim x = 5 + i * 6 + rng.Next(-1, 2)
                        Dim top = 2 + rng.Next(4)
                        canvas.DrawLine(stem, x, top, x + If(i = 0, 3, -2), 12)
                        canvas.FillRectangle(bloom, x - 2, top, 5, 2)
                        canvas.FillRectangle(bloom, x - 1, top - 1, 2, 4)
                        canvas.FillRectangle(center, x, top, 1, 1)
                    Next
                End Using
            End If
        End Using
        Return image
    End Function

    Friend Function PaintPatch(code As Integer, sprite As Func(Of Integer, Bitmap)) As Bitmap
        ' code \ 16, capped at 4, picks the habitat and its base density. The count adds up to a
        ' third more, so density 38 gives 38 to 50 tufts.
        Dim habitat = CType(Math.Min(4, code \ 16), GrassHabitat)
        Dim rng As New Random(1489 + code * 1013)
        Dim density() As Integer = {38, 38, 28, 9, 7}
        Dim tuftCount = density(habitat) + rng.Next(density(habitat) \ 3 + 1)
        Dim dryNeighbours = If(habitat = GrassHabitat.Dry, 20, 0)
        ' Dry tiles instead use four times the first density's count, seeded only by code Mod 16,
        ' giving 152 to 200 tufts. They also add 20 mini-bush sprites.
        If dryNeighbours > 0 Then
            Dim dryRandom As New Random(1489 + (code Mod 16) * 1013)
            tuftCount = 4 * (density(0) + dryRandom.Next(density(0) \ 3 + 1))
        End If
        Dim tile As New Bitmap(128, 128, Imaging.PixelFormat.Format32bppPArgb)
        Dim geometry As New HexTileGeometry(0)
        Dim pebble As New Point(rng.Next(34, 95), rng.Next(36, 94))
        Dim pebbleVariant = rng.Next(4)
        ' Mountain and Volcano hillsides get narrower tufts and no flowers. Other habitats have
        ' flowers three times in four.
        Dim hillside = habitat = GrassHabitat.Dune OrElse habitat = GrassHabitat.Volcano
        Dim flowers = Not hillside AndAlso rng.Next(4) <> 0
        Dim hills() As Point = {New Point(85, 31), New Point(108, 64), New Point(85, 97), New Point(43, 97), New Point(20, 64), New Point(43, 31)}
        Dim hillCentre As Point
        ' The index stays inside the six hill points only for codes 64 through 87.
        If habitat = GrassHabitat.Dune Then hillCentre = hills((code - 64) \ 4)
        Using canvas = Graphics.FromImage(tile)
            canvas.InterpolationMode = InterpolationMode.NearestNeighbor
            canvas.PixelOffsetMode = PixelOffsetMode.Half
            Dim sprites As New List(Of (Integer, Rectangle))
            Dim dryFlowerCentres As New List(Of Point)(dryNeighbours)
            ' A rejected candidate is simply redrawn, so the loop ends only when every tuft and
            ' extra sprite is placed. Sprites past tuftCount are the wider mini-bush ones.
            While sprites.Count < tuftCount + dryNeighbours
                Dim centreX = rng.Next(5, 124)
                Dim baseY = rng.Next(9, 125)
                Dim width = If(hillside, rng.Next(8, 14), rng.Next(10, 21))
                Dim dryFlowerSource = sprites.Count >= tuftCount
                If dryFlowerSource Then width = rng.Next(22, 31)
                ' Tufts are about two thirds as tall as wide, so width 15 gives height 10.
                ' Mini-bush sprites are three fifths as tall, so width 25 gives 15.
                Dim height = If(dryFlowerSource, width * 3 \ 5, (width * 2 + 1) \ 3)
                If habitat = GrassHabitat.Dune Then
                    centreX = hillCentre.X + rng.Next(-13, 14)
                    baseY = hillCentre.Y + rng.Next(-11, 12)
                End If
                Dim bounds = New Rectangle(centreX - width \ 2, baseY - height, width, height)
                Dim pathMargin = If(habitat = GrassHabitat.Dune, 7, 3)
                ' The larger HorizontalInset of the sprite's top and bottom rows, plus the margin,
                ' must clear both sides of the tile.
                Dim pathInset = Math.Max(geometry.HorizontalInset(bounds.Top), geometry.HorizontalInset(bounds.Bottom - 1)) + pathMargin
                If bounds.Left < pathInset OrElse bounds.Right > 128 - pathInset Then Continue While
                Dim dx = centreX - pebble.X, dy = baseY - pebble.Y
                ' The test dx² + 2dy² < 950 reaches 30 pixels sideways and 21 up or down from the
                ' pebble.
                Dim nearPebble = dx * dx + 2 * dy * dy < 950
                Dim pebbleBelongsHere = flowers AndAlso nearPebble AndAlso rng.Next(If(habitat = GrassHabitat.Dry, 4, 2)) = 0
                ' Near the pebble, a flower tile may use the flower frame of pebbleVariant, with
                ' odds of one in four on Dry and one in two elsewhere. Otherwise it uses a random
                ' plain grass frame.
                Dim frame = TerrainArt.FirstGrassTuft + If(pebbleBelongsHere, 4 + pebbleVariant, rng.Next(4))
                If dryFlowerSource Then
                    ' A mini-bush within squared distance 75, about 8.7 pixels, of an earlier one
                    ' is redrawn.
                    If dryFlowerCentres.Exists(Function(p) (p.X - centreX) ^ 2 + (p.Y - baseY) ^ 2 < 75) Then Continue While
                    dryFlowerCentres.Add(New Point(centreX, baseY))
                    frame = TerrainArt.FirstMiniBush + rng.Next(4)
                End If
                sprites.Add((frame, bounds))
            End While
            ' Sorting by bottom edge draws lower sprites last, so they overlap the ones above
            ' them.
            sprites.Sort(Function(a, b) a.Item2.Bottom.CompareTo(b.Item2.Bottom))
            For Each entry In sprites
                ' Nearest-neighbour scaling into each bounds keeps hard pixel edges.
                canvas.DrawImage(sprite(entry.Item1), entry.Item2)
            Next
        End Using
        Return tile
    End Function
End Module
