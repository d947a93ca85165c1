' Draws per-hex fog, daylight and shroud overlays and the unknown-unit badge for the player's map.
' DrawHex reads the visibility of a hex and its six neighbours and packs undrawn cells into a fog
' bitmask. Off-map or undiscovered neighbours go into a shroud bitmask, and antialiased masks for
' those unions fill the hex's bounds, so fog and darkness fade in from the sides they border.
' Masks come from a per-zoom-level SoftHexMasks cache, which samples pixels near the hex outline
' once and keeps one mask per bitmask and fade mode. SetMap must be called before drawing.
Imports LORDETRA.Core
Imports LORDETRA.Terrain
Imports System.Drawing

''' <summary>
''' Renders terrain-translucent fog as contiguous atmospheric fields rather
''' than repeatable per-hex decals.
''' </summary>
Friend NotInheritable Class HexFogView
    Private Shared ReadOnly MarkerEdge As Color = Color.FromArgb(214, 171, 160, 116)
    Private Shared ReadOnly MarkerFill As Color = Color.FromArgb(240, 28, 35, 34)
    Private Shared ReadOnly MarkerGlyph As Color = Color.FromArgb(251, 236, 186)
    Private Shared ReadOnly MarkerCircle As OpacityMask = CreateMarkerCircle()

    Private map As PlayerMapView
    Private ReadOnly softenedMasks As New Dictionary(Of Integer, SoftHexMasks)

    Public Sub SetMap(map As PlayerMapView)
        Me.map = map
    End Sub

    ''' <summary>
    ''' Blends the fog tint over an ink colour, keeping the ink's alpha.
    ''' </summary>
    Friend Shared Function Shade(ByVal ink As Color) As Color
        ' Alpha blend of the fog tint over the ink's RGB with truncating integer division; if
        ' the fog alpha were 64, each channel would be (ink × 191 + fog × 64) \ 255.
        Dim inverse = 255 - TerrainArt.FogTint.A
        Return Color.FromArgb(
            ink.A,
            (ink.R * inverse + CInt(TerrainArt.FogTint.R) * TerrainArt.FogTint.A) \ 255,
            (ink.G * inverse + CInt(TerrainArt.FogTint.G) * TerrainArt.FogTint.A) \ 255,
            (ink.B * inverse + CInt(TerrainArt.FogTint.B) * TerrainArt.FogTint.A) \ 255)
    End Function

    ''' <summary>
    ''' Combines the fog tint beneath a daylight tint into a single colour.
    ''' </summary>
    Friend Shared Function SpriteTint(ByVal daylight As Color) As Color
        ' Fog keeps only the share daylight leaves uncovered, e.g. daylight alpha 51 passes
        ' 80% of the fog alpha; channels are alpha-weighted averages, so transparent daylight
        ' returns the fog tint itself.
        Dim fog = TerrainArt.FogTint.A * (1 - daylight.A / 255.0)
        Dim total = fog + daylight.A
        Return Color.FromArgb(
            CInt(total),
            CInt((TerrainArt.FogTint.R * fog + CInt(daylight.R) * daylight.A) / total),
            CInt((TerrainArt.FogTint.G * fog + CInt(daylight.G) * daylight.A) / total),
            CInt((TerrainArt.FogTint.B * fog + CInt(daylight.B) * daylight.A) / total))
    End Function

    Public Sub DrawHex(
        batch As DrawingBatch,
        geometry As HexTileGeometry,
        bounds As Rectangle,
        column As Integer,
        row As Integer,
        prism As PrismShape,
        Optional daylightTint As Color = Nothing)

        Dim visibility = map.GetHexVisibility(column, row)
        If visibility = PlayerHexVisibility.Unexplored Then
            Return
        End If

        ' Odd rows sit half a hex right, so diagonal neighbours' columns shift by parity. Bits
        ' 1 to 6 run upper-left, upper-right, right, lower-right, lower-left, left, matching
        ' SampleHex; bit 0 is the hex itself.
        Dim parity = row And 1
        Dim shroud As Integer
        ' Undiscovered hexes returned above, so the centre can add fog but never shroud.
        Dim fog As Integer = If(visibility = PlayerHexVisibility.Explored, 1, 0)
        AddNeighbor(column + parity - 1, row - 1, 1, shroud, fog)
        AddNeighbor(column + parity, row - 1, 2, shroud, fog)
        AddNeighbor(column + 1, row, 3, shroud, fog)
        AddNeighbor(column + parity, row + 1, 4, shroud, fog)
        AddNeighbor(column + parity - 1, row + 1, 5, shroud, fog)
        AddNeighbor(column - 1, row, 6, shroud, fog)

        If fog <> 0 Then
            batch.FillPrismMask(SoftMask(geometry, fog), bounds, TerrainArt.FogTint, prism)
        End If

        ' Daylight overlay, drawn above the fog and below the shroud.
        If daylightTint.A <> 0 Then
            ' 127 selects all seven cells, so every sampled pixel has full coverage and
            ' daylight fills the whole hex shape.
            batch.FillPrismMask(SoftMask(geometry, 127), bounds, daylightTint, prism)
        End If

        If shroud <> 0 Then
            ' fadeToBlack steepens the ramp, so shroud turns solid well before the shared
            ' edge.
            batch.FillPrismMask(SoftMask(geometry, shroud, True), bounds, Color.Black, prism)
        End If
    End Sub

    Public Sub DrawUnitMarker(
        batch As DrawingBatch,
        bounds As Rectangle,
        column As Integer,
        row As Integer)

        ' Only Discovered hexes get a badge; undrawn and undiscovered ones show none.
        If map.GetHexVisibility(column, row) <> PlayerHexVisibility.Explored Then
            Return
        End If

        DrawUnknownUnitMarker(batch, bounds)
    End Sub

    Private Sub AddNeighbor(
        column As Integer,
        row As Integer,
        index As Integer,
        ByRef shroud As Integer,
        ByRef fog As Integer)
        ' Cells beyond the map edge count as shroud, so the map border fades to black.
        If column < 0 OrElse column >= map.Width OrElse row < 0 OrElse row >= map.Height Then
            shroud = shroud Or (1 << index)
            Return
        End If

        Select Case map.GetHexVisibility(column, row)
            Case PlayerHexVisibility.Unexplored
                shroud = shroud Or (1 << index)
            Case PlayerHexVisibility.Explored
                fog = fog Or (1 << index)
        End Select
    End Sub

    Private Function SoftMask(
        geometry As HexTileGeometry,
        cells As Integer,
        Optional fadeToBlack As Boolean = False) As OpacityMask
        ' Negative levels share level 0's masks, and masks are built from a fresh geometry for
        ' the level, so the cache is keyed by level alone.
        Dim level = Math.Max(0, geometry.Level)
        Dim masks As SoftHexMasks = Nothing
        If Not softenedMasks.TryGetValue(level, masks) Then
            masks = New SoftHexMasks(New HexTileGeometry(level))
            softenedMasks.Add(level, masks)
        End If
        Return masks.ForCells(cells, fadeToBlack)
    End Function

    Private Shared Sub DrawUnknownUnitMarker(batch As DrawingBatch, hex As Rectangle)
        ' A sixth of the hex width held to 8–24 pixels: width 96 gives 16, width 300 gives 24.
        Dim diameter = Math.Max(8, Math.Min(24, hex.Width \ 6))
        Dim center = New Point(
            hex.Left + hex.Width \ 2,
            hex.Top + hex.Height \ 2)
        Dim badge = New Rectangle(
            center.X - diameter \ 2,
            center.Y - diameter \ 2,
            diameter,
            diameter)

        batch.FillMask(MarkerCircle, badge, MarkerEdge)
        ' The fill is one pixel smaller on each side, leaving a one-pixel ring in the edge
        ' colour.
        batch.FillMask(MarkerCircle, Rectangle.Inflate(badge, -1, -1), MarkerFill)
        ' Two thirds of the diameter, at least 7: diameter 16 gives 10, and the glyph starts 3
        ' pixels left and 5 up from the centre.
        Dim fontSize = Math.Max(7, diameter * 2 \ 3)
        batch.DrawText(
            "?",
            New Point(center.X - CInt(fontSize * 0.3), center.Y - fontSize \ 2),
            "Consolas",
            fontSize,
            MarkerGlyph)
    End Sub

    Private Shared Function CreateMarkerCircle() As OpacityMask
        Const side = 24
        Dim alpha(side * side - 1) As Byte
        For row = 0 To side - 1
            For column = 0 To side - 1
                Dim x = column + 0.5 - side / 2.0
                Dim y = row + 0.5 - side / 2.0
                Dim distance = Math.Sqrt(x * x + y * y)
                ' Alpha falls to zero over the last pixel of the 12-pixel radius, e.g. a pixel
                ' centre 11.6 from the middle gets 255 × 0.4 = 102.
                alpha(row * side + column) = CByte(255 * Math.Min(1.0, Math.Max(0.0, side / 2.0 - distance)))
            Next
        Next
        Return New OpacityMask(New Size(side, side), alpha)
    End Function

    ''' <summary>
    ''' Cached antialiased masks for every union of the centre cell and its
    ''' six neighbours. Each border pixel counts samples taken on two rings
    ''' of eight offsets around it to soften the perimeters.
    ''' </summary>
    Private NotInheritable Class SoftHexMasks
        ''' <summary>
        ''' Mask index of an outline pixel and, for each cell 0 to 6, how many of its 17 samples
        ''' land there.
        ''' </summary>
        Private Structure BorderPixel
            Public ReadOnly Index As Integer
            Public ReadOnly Counts As Byte()

            Public Sub New(pixelIndex As Integer, pixelCounts As Byte())
                Me.Index = pixelIndex
                Me.Counts = pixelCounts
            End Sub
        End Structure

        Private Const HexCount = 7
        Private Const SampleCount = 17
        Private ReadOnly geometry As HexTileGeometry
        Private ReadOnly solidPixels As Byte()
        Private ReadOnly border As New List(Of BorderPixel)
        Private ReadOnly masks As New Dictionary(Of (Cells As Integer, FadeToBlack As Boolean), OpacityMask)

        Public Sub New(geometry As HexTileGeometry)
            Me.geometry = geometry
            solidPixels = New Byte(geometry.Size * geometry.Size - 1) {}

            ' Integer offsets on two rings of eight directions around each pixel.
            Dim vertexRadius = Math.Max(2, geometry.ScalePixels(12))
            ' Rings lie at half and full radius, so radius 6 samples about 3 and 6 pixels out.
            Dim sampleOffsets As New List(Of Point)(16)
            For ring = 1 To 2
                For vertex = 0 To 7
                    Dim angle = Math.PI * vertex / 4
                    sampleOffsets.Add(New Point(
                        CInt(Math.Cos(angle) * vertexRadius * ring / 2),
                        CInt(Math.Sin(angle) * vertexRadius * ring / 2)))
                Next
            Next

            For row = 0 To geometry.Size - 1
                Dim inset = geometry.HorizontalInset(row)
                For column = inset To geometry.Size - inset - 1
                    Dim index = row * geometry.Size + column
                    ' Pixels at least three radii from both slanted sides of their row are
                    ' solid without sampling. Pixels outside the row's inset span are never
                    ' touched, so every mask covers only the hex's own footprint.
                    If column - inset >= 3 * vertexRadius AndAlso
                        geometry.Size - 1 - inset - column >= 3 * vertexRadius Then
                        solidPixels(index) = 255
                        Continue For
                    End If

                    Dim counts(HexCount - 1) As Byte
                    ' The pixel itself counts for the centre cell.
                    counts(0) = 1
                    For Each offset In sampleOffsets
                        Dim neighbour = SampleHex(column + offset.X, row + offset.Y)
                        counts(neighbour) += CByte(1)
                    Next

                    ' All 17 samples in the centre means the pixel is opaque in any mask that
                    ' includes the centre, so it needs no blending.
                    If counts(0) = SampleCount Then
                        solidPixels(index) = 255
                    Else
                        border.Add(New BorderPixel(index, counts))
                    End If
                Next
            Next
        End Sub

        Public Function ForCells(
            cells As Integer,
            fadeToBlack As Boolean) As OpacityMask
            Dim key = (cells, fadeToBlack)
            Dim mask As OpacityMask = Nothing
            If masks.TryGetValue(key, mask) Then
                Return mask
            End If

            ' The solid template is copied when the centre cell is selected, otherwise
            ' interior pixels start transparent; cloning keeps the shared template unchanged.
            Dim alpha = If((cells And 1) <> 0, CType(solidPixels.Clone(), Byte()),
                New Byte(solidPixels.Length - 1) {})
            For Each pixel In border
                Dim covered = 0
                For neighbour = 0 To HexCount - 1
                    If (cells And (1 << neighbour)) <> 0 Then
                        covered += pixel.Counts(neighbour)
                    End If
                Next

                ' Coverage goes through smoothstep 3c² − 2c³: 8 of 17 samples gives c ≈ 0.47
                ' and alpha 116. With fadeToBlack, ×2.6 lifts that to 1 (alpha 255), so full
                ' black starts near 39% coverage.
                Dim coverage = covered / CDbl(SampleCount)
                If fadeToBlack Then
                    coverage = Math.Min(1.0, coverage * 2.6)
                End If
                alpha(pixel.Index) = CByte(255 * coverage * coverage * (3 - 2 * coverage))
            Next

            mask = New OpacityMask(New Size(geometry.Size, geometry.Size), alpha)
            masks.Add(key, mask)
            Return mask
        End Function

        Private Function SampleHex(x As Integer, y As Integer) As Integer
            ' Tile rows overlap vertically, so the row found by dividing by RowStep is tried
            ' first, then the one above; local coordinates place the centre hex at row 0,
            ' column 0.
            For row = CInt(Math.Floor(CDbl(y) / geometry.RowStep)) To _
                CInt(Math.Floor(CDbl(y) / geometry.RowStep)) - 1 Step -1
                Dim localY = y - row * geometry.RowStep
                If localY >= geometry.Size Then
                    Continue For
                End If

                ' Odd rows shift right by half a hex before the column is found; the inset
                ' test rejects points beyond the slanted edges.
                Dim localX = x - (row And 1) * geometry.HalfSize
                Dim column = CInt(Math.Floor(CDbl(localX) / geometry.Size))
                Dim px = localX - column * geometry.Size
                Dim inset = geometry.HorizontalInset(localY)
                If px < inset OrElse px >= geometry.Size - inset Then
                    Continue For
                End If

                ' In rows -1 and 1 the column -1 and 0 hexes are the two diagonal neighbours;
                ' other columns map by sign, e.g. row 0 column 2 counts as the right
                ' neighbour.
                Select Case row
                    Case -1
                        Return If(column < 0, 1, 2)
                    Case 1
                        Return If(column < 0, 5, 4)
                    Case Else
                        Return If(column < 0, 6, If(column > 0, 3, 0))
                End Select
            Next
            ' A point inside no candidate hex counts as the centre.
            Return 0
        End Function
    End Class
End Class
