' Generates hexagon terrain artwork and gathers it into a TerrainTileSet. CreateSet, reached
' through LoadOrBuild or BuildAndSave, walks the sizes 16 to 128 in steps of 16 and loads or
' paints the sea, land and sand tiles. It derives relief and elevation-band variants from each
' land tile, adds edge overlays and facet strips for the six edges, and loads the plant and grass
' sheets last; on any failure it disposes the partial set. The remaining Friend helpers build
' derived sprites from arguments passed in: raised prisms, warped surfaces, shore blends, seabeds,
' and the encoded water patterns with their palette. Pixel work passes through ReadPixels and
' WritePixels as row-major premultiplied ARGB integers, edge and corner math works in the 128-unit
' hex frame of CliffCorners scaled to the tile size, and every random pattern uses a fixed seed,
' so repeated builds paint the same pixels.
Imports System.Drawing
Imports LORDETRA.Core
Imports LORDETRA.Terrain

Public NotInheritable Class TerrainTileBuilder
    ''' <summary>
    ''' Facet paint strips are 72 by 16 pixels. CreatePrismTexture walks TileCount * 4 columns,
    ''' which equals this width, and ProjectPrism clamps its strip lookups to these bounds.
    ''' </summary>
    Private Const StripWidth = 72
    Private Const StripHeight = 16
    Public Const TileCount = 18
    Public Const TreeFileName = "tree.png"
    Public Const TreeWidth = 64
    Public Const TreeHeight = 96
    Public Const TreeFrameCount = 4
    Public Const PlantSpriteCount = 12
    ''' <summary>
    ''' These constants set the water palette layout shared by CreateWaterPalette,
    ''' CreateCoastWash and CreateWaterPattern. Column 0 is empty, columns 1 to 15 are
    ''' open-water tints and 16 to 31 are foam. From 32 on there are ShoreDistanceCount columns
    ''' for each of the SeaColorCount sampled sea colours, so 32 + 8 * 28 = 256 columns in all.
    ''' </summary>
    Private Const FirstFoamColumn = 16

    Private Const FirstShoreColumn = 32
    Private Const ShoreDistanceCount = 28
    Private Const SeaColorCount = 8
    ''' <summary>
    ''' CreateSet handles the kinds in this order at every size.
    ''' </summary>
    Private Shared ReadOnly GroundKinds As TerrainKind() = {TerrainKind.Sea, TerrainKind.Plains, TerrainKind.Beach}
    ''' <summary>
    ''' The default artwork folder is a TileArt subfolder of the application's base directory.
    ''' </summary>
    Public Shared ReadOnly DefaultDirectory As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TileArt")
    ''' <summary>
    ''' Both floor textures are painted once, when the type initialises, and every
    ''' CreateWoodlandGround call shares them. Each is a 128 by 128 premultiplied pixel array.
    ''' </summary>
    Private Shared ReadOnly forestFloor As Integer() = PaintWoodlandFloor(False)
    Private Shared ReadOnly crushedFloor As Integer() = PaintWoodlandFloor(True)
    ''' <summary>
    ''' Hex corners in the 128-unit tile frame, starting at the top point and going clockwise on
    ''' screen. Edge i runs from corner i to corner i + 1 (mod 6), so edge 0 is the upper-right
    ''' side and edges 2 and 3 are the two lower sides. The edge bitmasks taken by
    ''' BlendBeachGround, DepthFade and CreateWaterPattern use bit i for edge i.
    ''' </summary>
    Private Shared ReadOnly CliffCorners As PointF() = {
        New PointF(64.0F, 0.0F), New PointF(128.0F, 32.0F), New PointF(128.0F, 96.0F),
        New PointF(64.0F, 128.0F), New PointF(0.0F, 96.0F), New PointF(0.0F, 32.0F)}

    ''' <summary>
    ''' Softens the seam between a sand tile and a grass tile along the edges set in the
    ''' bitmask. sandSide picks which bitmap is this tile's own; within 24 world units of a
    ''' marked edge, its colour is mixed with the other material sampled at the mirror position
    ''' across that edge. Both sides mix 50/50 at the edge and return to their own colour at the
    ''' blend width. Both bitmaps must be geometry.Size square, since they are indexed with that
    ''' row length.
    ''' </summary>
    Friend Shared Function BlendBeachGround(geometry As HexTileGeometry, sand As Bitmap, grass As Bitmap, sandSide As Boolean, edges As Integer) As Bitmap
        Dim ownPixels As Integer() = ReadPixels(If(sandSide, sand, grass))
        Dim otherPixels As Integer() = ReadPixels(If(sandSide, grass, sand))
        Dim blendedPixels As Integer() = CType(ownPixels.Clone, Integer())
        Dim distances As Single() = New Single(ownPixels.Length - 1) {}
        ' With a 64-pixel tile this is 0.5, so the 24-unit blend band is 12 pixels wide.
        Dim pixelsPerWorldUnit As Double = geometry.Size / 128
        Dim blendWidth As Double = 24 * pixelsPerWorldUnit
        For corner As Integer = 0 To 5
            If (edges And (1 << corner)) = 0 Then Continue For
            Dim cornerA As PointF = CliffCorners(corner)
            Dim cornerB As PointF = CliffCorners((corner + 1) Mod 6)
            Dim ax As Double = cornerA.X * pixelsPerWorldUnit
            Dim ay As Double = cornerA.Y * pixelsPerWorldUnit
            Dim bx As Double = cornerB.X * pixelsPerWorldUnit
            Dim by As Double = cornerB.Y * pixelsPerWorldUnit
            Dim dx As Double = bx - ax
            Dim dy As Double = by - ay
            Dim lengthSquared As Double = dx * dx + dy * dy
            ' This is the offset from this tile to the tile across the edge: twice the edge
            ' midpoint minus the tile size. Subtracting it moves a mirrored point into the
            ' neighbour's own frame, so otherPixels is read as if it were that neighbour.
            Dim mirrorOriginX = ax + bx - CDbl(geometry.Size)
            Dim mirrorOriginY = ay + by - CDbl(geometry.Size)
            ' The search box is the edge's bounding box grown by the blend width. Rows are
            ' clipped to the bitmap and columns to each row's hex outline.
            Dim left As Integer = CInt(Math.Floor(Math.Min(ax, bx) - blendWidth))
            Dim right As Integer = CInt(Math.Ceiling(Math.Max(ax, bx) + blendWidth))
            Dim top As Integer = Math.Max(0, CInt(Math.Floor(Math.Min(ay, by) - blendWidth)))
            Dim bottom As Integer = Math.Min(geometry.Size - 1, CInt(Math.Ceiling(Math.Max(ay, by) + blendWidth)))
            For y As Integer = top To bottom
                Dim inset As Integer = geometry.HorizontalInset(y)
                For x As Integer = Math.Max(inset, left) To Math.Min(geometry.Size - 1 - inset, right)
                    Dim px As Double = x + 0.5
                    Dim py As Double = y + 0.5
                    ' The pixel centre is projected onto the edge and clamped to 0..1, so
                    ' points beyond a corner measure their distance to that corner.
                    Dim fraction As Double = Math.Max(0, Math.Min(1, ((px - ax) * dx + (py - ay) * dy) / lengthSquared))
                    Dim nearestX As Double = ax + fraction * dx
                    Dim nearestY As Double = ay + fraction * dy
                    Dim distanceSquared As Double = (px - nearestX) * (px - nearestX) + (py - nearestY) * (py - nearestY)
                    Dim index As Integer = y * geometry.Size + x
                    ' distances keeps the smallest squared distance found so far for each
                    ' pixel, with zero meaning not yet visited. Where two marked edges overlap
                    ' near a shared corner, the nearer edge decides the blend.
                    If distanceSquared >= blendWidth * blendWidth OrElse (distances(index) > 0 AndAlso distanceSquared >= distances(index)) Then Continue For
                    distances(index) = CSng(distanceSquared)
                    ' The pixel is reflected across its nearest edge point and then shifted
                    ' into the neighbour's frame. InteriorTexel keeps the sample at least two
                    ' pixels inside the hex outline.
                    Dim mirror As Integer = InteriorTexel(otherPixels, geometry, 2 * nearestX - px - mirrorOriginX, 2 * nearestY - py - mirrorOriginY)
                    ' Within 3 pixels of the edge (squared distance under 9), the own colour
                    ' is also taken from at least two pixels inside the outline instead of
                    ' from the outline pixels themselves.
                    Dim own As Integer = If(distanceSquared < 9, InteriorTexel(ownPixels, geometry, px, py), ownPixels(index))
                    Dim distance As Double = Math.Sqrt(distanceSquared) / blendWidth
                    Dim wave As Double = 2 * Math.PI * px / geometry.HalfSize
                    Dim rowAngle As Double = 2 * Math.PI * py / geometry.RowStep
                    ' This wavy offset bends the 50/50 line along the shore, and a positive
                    ' value adds grass on both sides. The (1 - distance²) factor shrinks it to
                    ' zero at the blend width, so the band still ends cleanly.
                    Dim shorelineLoss As Double = (0.09 * Math.Sin(wave + rowAngle) + 0.05 * Math.Sin(3 * wave - 2 * rowAngle)) * (1 - distance * distance)
                    ' On the sand side the input falls from 0.5 at the edge to 0 at the band's
                    ' end; on the grass side it rises from 0.5 to 1. MixGround's amount is the
                    ' weight of the other material, so both cases give 0.5 at the edge.
                    ' Example: distance 0.5 with no wave gives SmoothFraction(0.25) = 0.156 of
                    ' grass on the sand side, and 1 - SmoothFraction(0.75) = 0.156 of sand on
                    ' the grass side.
                    Dim ownFraction As Double = SmoothFraction(0.5 + If(sandSide, -0.5, 0.5) * distance + shorelineLoss)
                    blendedPixels(index) = MixGround(own, mirror, If(sandSide, ownFraction, 1 - ownFraction))
                Next
            Next
        Next
        ' Pixels outside every band keep the own tile's colour, including its transparent
        ' corners.
        Return WritePixels(geometry.Size, geometry.Size, blendedPixels)
    End Function

    ''' <summary>
    ''' Returns the pixel nearest (x, y) after clamping the row to 2..Size-3 and the column to
    ''' two pixels inside that row's outline. Example: at row 0 the row becomes 2, and the
    ''' column is kept between HorizontalInset(2) + 2 and Size - HorizontalInset(2) - 3.
    ''' </summary>
    Private Shared Function InteriorTexel(pixels As Integer(), geometry As HexTileGeometry, x As Double, y As Double) As Integer
        Dim rowY As Integer = Math.Max(2, Math.Min(geometry.Size - 3, CInt(Math.Floor(y))))
        Dim minimumX As Integer = geometry.HorizontalInset(rowY) + 2
        Dim rowX As Integer = Math.Max(minimumX, Math.Min(geometry.Size - minimumX - 1, CInt(Math.Floor(x))))
        Return pixels(rowY * geometry.Size + rowX)
    End Function

    ''' <summary>
    ''' Mixes two packed pixels channel by channel, alpha included, with amount as the weight of
    ''' other in 256ths; adding 128 rounds to nearest. Example: amount 0.25 gives weights 192
    ''' and 64, so channels 200 and 100 mix to (192*200 + 64*100 + 128) &gt;&gt; 8 = 175.
    ''' </summary>
    Private Shared Function MixGround(own As Integer, other As Integer, amount As Double) As Integer
        Dim otherWeight As Integer = CInt(256 * amount)
        Dim ownWeight As Integer = 256 - otherWeight
        Dim mixed As Integer = 0
        For shift As Integer = 0 To 24 Step 8
            Dim ownPart As Integer = (own >> shift) And &HFF
            Dim otherPart As Integer = (other >> shift) And &HFF
            mixed = mixed Or (((ownWeight * ownPart + otherWeight * otherPart + 128) >> 8) << shift)
        Next
        Return mixed
    End Function

    ''' <summary>
    ''' Builds one elevation-band variant of the land tile. It blends three parts relief pixel
    ''' to one part original, adds 5 red and 4 green per band, then covers the result with
    ''' TerrainArt.ElevationTint for that band; negative bands lower red and green but reuse the
    ''' band-0 tint. Tint coverage is scaled by each pixel's alpha, red and green are capped at
    ''' alpha, and transparent relief pixels stay transparent. Example: band 2 adds 10 red and 8
    ''' green before tinting.
    ''' </summary>
    Private Shared Function CreatePrismGround(size As Integer, meadow As Integer(), original As Integer(), band As Integer) As Bitmap
        Dim elevationPixels As Integer() = New Integer(meadow.Length - 1) {}
        Dim tint As Color = TerrainArt.ElevationTint(Math.Max(0, band))
        ' keep is the share of the base colour left under the tint, as in an over composite:
        ' base * (255 - tintA) / 255 + tint * tintA * alpha / 255.
        Dim keep As Integer = 255 - tint.A
        For index As Integer = 0 To elevationPixels.Length - 1
            Dim meadowPixel As Integer = meadow(index)
            Dim sourcePixel As Integer = original(index)
            If meadowPixel = 0 Then Continue For
            Dim red As Integer = ((meadowPixel >> 16 And &HFF) * 3 + (sourcePixel >> 16 And &HFF)) \ 4 + band * 5
            Dim green As Integer = ((meadowPixel >> 8 And &HFF) * 3 + (sourcePixel >> 8 And &HFF)) \ 4 + band * 4
            Dim blue As Integer = ((meadowPixel And &HFF) * 3 + (sourcePixel And &HFF)) \ 4
            Dim sourceAlpha As Integer = meadowPixel >> 24 And &HFF
            Dim tintAlpha As Integer = (tint.A * sourceAlpha + 127) \ 255
            red = (Math.Min(sourceAlpha, Channel(red)) * keep + tint.R * tintAlpha + 127) \ 255
            green = (Math.Min(sourceAlpha, Channel(green)) * keep + tint.G * tintAlpha + 127) \ 255
            blue = (blue * keep + tint.B * tintAlpha + 127) \ 255
            elevationPixels(index) = (meadowPixel And &HFF000000) Or (red << 16) Or (green << 8) Or blue
        Next
        Return WritePixels(size, size, elevationPixels)
    End Function

    Private Shared Function Channel(value As Integer) As Integer
        Return Math.Max(0, Math.Min(255, value))
    End Function

    ''' <summary>
    ''' Paints one 72 x 16 strip that textures a facet of a raised hex side, seeded by edge so
    ''' each side gets its own repeatable grain. Rock strips are banded grey with lit tops,
    ''' slanted fractures at the end of each random column run, and a dark seam; tall rock adds
    ''' a warm lit cap above a wavy line. Turf strips are translucent green, densest in the
    ''' middle rows, with bright flecks, five tufts and one rootlet. The output is
    ''' premultiplied.
    ''' </summary>
    Private Shared Function CreatePrismTexture(edge As Integer, rock As Boolean, Optional tall As Boolean = False) As Bitmap
        Dim pixels As Integer() = New Integer(StripHeight * StripWidth - 1) {}
        Dim rng As New Random(101 + edge)
        ' This per-edge lightness shift makes the six sides of a raised hex read as
        ' differently lit faces.
        Dim offsets As Integer() = {4, -5, -11, -5, 5, 10}
        Dim columnLength As Integer = 0
        Dim columnOffset As Integer = 0
        For column As Integer = 0 To TileCount * 4 - 1
            ' columnLength is the column where the current run ends. Each run is 6 to 12
            ' columns wide and has its own lightness offset from -10 to 13.
            If column >= columnLength Then
                columnLength += rng.Next(6, 13)
                columnOffset = rng.Next(-10, 14)
            End If
            For row As Integer = 0 To 15
                ' A grain value is drawn for every pixel in both modes. The random sequence,
                ' and every later pattern from this generator, therefore depends on keeping
                ' these calls in this order.
                Dim grain As Integer = rng.Next(-4, 5)
                Dim color As Color
                If rock Then
                    Dim lightness = 22 - 2 * row + offsets(edge) + columnOffset + grain
                    ' Rows 0-1 are brightened, or rows 0-2 in alternate 7-column blocks,
                    ' giving an uneven lit lip.
                    If row <= 1 + column \ 7 Mod 2 Then lightness += 14
                    ' The fracture sits at the run's last column on the top rows and slants
                    ' left by one column every 3 rows when the run end is even, or every 5
                    ' when it is odd. The three columns before it are brightened, and the
                    ' fracture column itself is darkened below row 2.
                    Dim fractureTop As Integer = columnLength - 1 - row \ If((columnLength And 1) = 0, 3, 5)
                    If (column >= fractureTop - 3) AndAlso (column < fractureTop) Then
                        lightness += 7 - row \ 2
                    End If
                    If column = fractureTop AndAlso row > 2 Then lightness -= 31
                    ' A dark seam runs at row 8, 9 or 10, stepping every 9 columns, and is
                    ' skipped on 6 of every 17 columns.
                    If row = 8 + (column + 2) \ 9 Mod 3 AndAlso column Mod 17 < 11 Then
                        lightness -= 12
                    End If
                    If tall Then
                        ' rockTop wobbles about row 6 by -1..+1 from the sine, plus 0 or 1 in
                        ' alternate 19-column blocks. Rows at or above it use the warm lit
                        ' base; rows below it use the grey base.
                        Dim rockTop As Integer = 6 + CInt(Math.Round(1.4 * Math.Sin((column + edge * 9) * 0.11))) + column \ 19 Mod 2
                        Dim lit As Boolean = row <= rockTop
                        If row = rockTop Then lightness += 22
                        If row = rockTop + 1 OrElse row = 15 Then lightness -= 26
                        If row = rockTop + 2 Then lightness -= 9
                        ' Sparse darker streaks appear below the lit band, once every 23
                        ' column steps, shifted by row and edge.
                        Dim slid As Boolean = Not lit AndAlso (column + row \ 3 + edge * 3) Mod 23 = 0
                        If slid Then lightness -= 18
                        color = Color.FromArgb(255,
                                               Channel(If(lit, 145, 104) + lightness),
                                               Channel(If(lit, 132, 107) + lightness),
                                               Channel(If(lit, 106, 105) + lightness))
                    Else
                        color = Color.FromArgb(255, Channel(113 + lightness), Channel(113 + lightness), Channel(94 + lightness))
                    End If
                Else
                    ' Turf alpha follows a hump: 0 at row 0, about 143 at row 7, and 29 at row
                    ' 15.
                    Dim progress As Double = row / (StripHeight - 1)
                    Dim hump As Double = Math.Sin(Math.PI * progress)
                    Dim breadth As Integer = offsets(edge) + grain + CInt(Math.Round(7 * Math.Sin(column / 8.5 + row * 0.32)))
                    Dim red As Integer = 80 + breadth
                    Dim green As Integer = 107 + breadth
                    Dim blue As Integer = 56 + breadth
                    Dim alpha As Integer = CInt(Math.Round(130 * hump)) + CInt(Math.Round(29 * progress))
                    ' rng.Next(24) is evaluated first, so a value is drawn for every turf
                    ' pixel whatever its row.
                    If rng.Next(24) = 0 AndAlso row > 2 AndAlso row < PlantSpriteCount Then
                        red += 21
                        green += 22
                        blue += 9
                    End If
                    color = Color.FromArgb(alpha, Channel(red), Channel(green), Channel(blue))
                End If
                pixels(row * StripWidth + column) = Premultiplied(color)
            Next
        Next
        ' Tufts of bright grass poke up through the turf of a woodland edge,
        ' and here and there a darker root-mass shows against the ground.
        If Not rock Then
            ' The tuft and root colours use the same per-edge shift as the strip body.
            Dim offset As Integer = offsets(edge)
            Dim shoot As Integer = Premultiplied(Color.FromArgb(165, 142 + offset, 157 + offset, 84 + offset))
            Dim root As Integer = Premultiplied(Color.FromArgb(152, 76 + offset, 99 + offset, 55 + offset))
            ' There are five tufts, one per 12-column block, at columns 7 to 61. With top
            ' 5..12 and a lean of one or two columns, every write stays inside rows 3..12 and
            ' columns 5..63.
            For tuft As Integer = 0 To 4
                Dim column As Integer = 6 + PlantSpriteCount * tuft + rng.Next(1, 8)
                Dim top As Integer = rng.Next(5, 13)
                Dim lean As Integer = If(rng.Next(2) = 0, -1, 1)
                pixels(top * StripWidth + column) = root
                pixels((top - 1) * StripWidth + column + lean) = shoot
                If rng.Next(3) <> 0 Then
                    pixels((top - 2) * StripWidth + column + 2 * lean) = shoot
                    pixels(top * StripWidth + column + 2 * lean) = root
                End If
            Next
            ' One rootlet is drawn as three pixels at row 8..13 and column 11..59.
            Dim rootletColumn As Integer = rng.Next(11, 60)
            Dim rootletRow As Integer = rng.Next(8, 14)
            pixels(rootletRow * StripWidth + rootletColumn) = Premultiplied(Color.FromArgb(170, 126 + offset, 127 + offset, 91 + offset))
            pixels(rootletRow * StripWidth + rootletColumn + 1) = Premultiplied(Color.FromArgb(147, 113 + offset, 112 + offset, 76 + offset))
            pixels((rootletRow + 1) * StripWidth + rootletColumn) = root
        End If
        Return WritePixels(StripWidth, StripHeight, pixels)
    End Function

    ''' <summary>
    ''' Converts a straight-alpha colour to a packed premultiplied integer, truncating. Example:
    ''' alpha 128 with red 200 gives red 200 * 128 \ 255 = 100.
    ''' </summary>
    Private Shared Function Premultiplied(color As Color) As Integer
        Dim alpha As Integer = color.A
        Return (alpha << 24) Or ((color.R * alpha \ 255) << 16) Or ((color.G * alpha \ 255) << 8) Or (color.B * alpha \ 255)
    End Function

    ''' <summary>
    ''' Renders a raised hex from a flat ground bitmap. Each triangle facet of shape is filled
    ''' by mapping output pixels back to the source, offset by the facet's drop, and is overlaid
    ''' with its strip texture when paintEdges is set. Facet groups are drawn in
    ''' PrismShape.DrawingOrder and pixels are overwritten, so later groups cover earlier ones.
    ''' Facet coordinates are in 128 units scaled to size, and the output is taller than wide to
    ''' leave room for the drop.
    ''' </summary>
    Friend Shared Function ProjectPrism(source As Bitmap, size As Integer, shape As PrismShape, paintEdges As Boolean, artwork As TerrainTileSet) As Bitmap
        ' The extra height is 8 units per 128 for one drop level, or 16 when DoubleDrops is
        ' non-zero. Example: size 64 gives 64 + 64 * 8 \ 128 = 68 rows, or 72 with double
        ' drops.
        Dim height As Integer = size + size * If(shape.DoubleDrops <> 0, 2, 1) * 8 \ 128
        Dim output As Integer() = New Integer(size * height - 1) {}
        Dim sourcePixels As Integer() = ReadPixels(source)
        Dim scale As Double = size / 128
        For Each facetIndex As Integer In PrismShape.DrawingOrder
            For Each facet As PrismFacet In shape.Facets(facetIndex)
                Dim a As PrismVertex = facet.A
                Dim b As PrismVertex = facet.B
                Dim c As PrismVertex = facet.C
                Dim left As Integer = Math.Max(0, CInt(Math.Floor(Math.Min(a.X, Math.Min(b.X, c.X)) * scale)))
                Dim right As Integer = Math.Min(size - 1, CInt(Math.Ceiling(Math.Max(a.X, Math.Max(b.X, c.X)) * scale)))
                Dim top As Integer = Math.Max(0, CInt(Math.Floor(Math.Min(a.ScreenY, Math.Min(b.ScreenY, c.ScreenY)) * scale)))
                Dim bottom As Integer = Math.Min(height - 1, CInt(Math.Ceiling(Math.Max(a.ScreenY, Math.Max(b.ScreenY, c.ScreenY)) * scale)))
                ' Facets with material None, and every facet when paintEdges is false, show
                ' the ground only.
                Dim paint As Integer() = Nothing
                If paintEdges AndAlso facet.Material <> PrismMaterial.Top Then
                    ' The strip is looked up by facet index, by whether the facet is scree,
                    ' and by whether that facet's bit is set in TallCliffs.
                    paint = artwork.PrismTexturePixels(facetIndex, facet.Material = PrismMaterial.Rock, (shape.TallCliffs And (1 << facetIndex)) <> 0)
                End If
                For y As Integer = top To bottom
                    Dim localY As Double = (y + 0.5) / scale
                    For x As Integer = left To right
                        Dim localX As Double = (x + 0.5) / scale
                        Dim weightA, weightB As Double
                        ' Weights returns false for pixels outside the triangle. Otherwise
                        ' weightA and weightB are the barycentric weights of B and C, which
                        ' the drop and the paint lookup both use.
                        If Not facet.Weights(localX, localY, True, weightA, weightB) Then Continue For
                        ' Subtracting the drop reads the source from higher up, so the facet
                        ' shows ground displaced downward by Drop.
                        Dim sourceY As Integer = Math.Max(0, Math.Min(source.Height - 1, CInt(Math.Floor((localY - facet.Drop(weightA, weightB)) * source.Height / 128))))
                        ' Hex rows near the top and bottom are narrow, so the column is pulled
                        ' toward the centre there. Example: with a 128-wide source, row 0
                        ' allows only columns 63 and 64, row 10 allows 43..84, and from row 32
                        ' on the full width is allowed.
                        Dim padding As Integer = Math.Max(0, source.Width \ 2 - 1 - 2 * Math.Min(sourceY, source.Height - 1 - sourceY))
                        Dim sourceX As Integer = Math.Max(padding, Math.Min(source.Width - 1 - padding, CInt(Math.Floor(localX * source.Width / 128))))
                        Dim ground As Integer = sourcePixels(sourceY * source.Width + sourceX)
                        If paint IsNot Nothing Then
                            ' The strip coordinate is interpolated from the vertex U and V
                            ' values with the same weights, then scaled to the 72 x 16 strip
                            ' and clamped.
                            Dim paintX As Double = a.U + weightA * (b.U - a.U) + weightB * (c.U - a.U)
                            Dim paintY As Double = a.V + weightA * (b.V - a.V) + weightB * (c.V - a.V)
                            Dim paintColumn As Integer = Math.Max(0, Math.Min(StripWidth - 1, CInt(Math.Floor(paintX * StripWidth))))
                            Dim paintRow As Integer = Math.Max(0, Math.Min(StripHeight - 1, CInt(Math.Floor(paintY * StripHeight))))
                            ground = PaintOver(ground, paint(paintRow * StripWidth + paintColumn))
                        End If
                        output(y * size + x) = ground
                    Next
                Next
            Next
        Next
        Return WritePixels(size, height, output)
    End Function

    ''' <summary>
    ''' Composites a premultiplied paint pixel over a ground pixel and returns it fully opaque;
    ''' a fully opaque paint pixel is returned unchanged. Example: paint alpha 51 keeps 204/255,
    ''' or 80%, of the ground colour.
    ''' </summary>
    Private Shared Function PaintOver(ground As Integer, paint As Integer) As Integer
        Dim groundWeight As Integer = 255 - ((paint >> 24) And &HFF)
        If groundWeight = 0 Then Return paint
        Dim red As Integer = ((paint >> 16) And &HFF) + ((ground >> 16) And &HFF) * groundWeight \ 255
        Dim green As Integer = ((paint >> 8) And &HFF) + ((ground >> 8) And &HFF) * groundWeight \ 255
        Dim blue As Integer = (paint And &HFF) + (ground And &HFF) * groundWeight \ 255
        Return &HFF000000 Or (red << 16) Or (green << 8) Or blue
    End Function

    ''' <summary>
    ''' Copies a bitmap into a row-major array of premultiplied ARGB integers. LockBits converts
    ''' to that format whatever the bitmap's own format is. Rows are copied one at a time
    ''' because the locked stride can be wider than Width * 4, and UnlockBits runs even if a
    ''' copy fails.
    ''' </summary>
    Friend Shared Function ReadPixels(image As Bitmap) As Integer()
        Dim pixels As Integer() = New Integer(image.Width * image.Height - 1) {}
        Dim data As Imaging.BitmapData = image.LockBits(New Rectangle(Point.Empty, image.Size), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppPArgb)
        Try
            For row As Integer = 0 To image.Height - 1
                Runtime.InteropServices.Marshal.Copy(
                    IntPtr.Add(data.Scan0, row * data.Stride), pixels, row * image.Width, image.Width)
            Next
        Finally
            image.UnlockBits(data)
        End Try
        Return pixels
    End Function

    ''' <summary>
    ''' The inverse of ReadPixels: builds a new premultiplied bitmap from a row-major array of
    ''' at least width * height pixels. The caller owns the returned bitmap.
    ''' </summary>
    Private Shared Function WritePixels(width As Integer, height As Integer, pixels As Integer()) As Bitmap
        Dim bitmap As New Bitmap(width, height, Imaging.PixelFormat.Format32bppPArgb)
        Dim data As Imaging.BitmapData = bitmap.LockBits(New Rectangle(Point.Empty, bitmap.Size), Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format32bppPArgb)
        Try
            For row As Integer = 0 To height - 1
                Runtime.InteropServices.Marshal.Copy(pixels, row * width, IntPtr.Add(data.Scan0, row * data.Stride), width)
            Next
        Finally
            bitmap.UnlockBits(data)
        End Try
        Return bitmap
    End Function

    ''' <summary>
    ''' Colours one water pixel over sand. A ripple value, a hashed grain of -7..8 and sparse
    ''' dark specks form a brightness offset for the sand, and the result moves from the liquid
    ''' colour toward that shifted sand by transmission. The smooth ripple repeats every 64
    ''' columns and 96 rows, and the returned colour is opaque. Example: liquid red 40, sand red
    ''' 200, brightness 0 and transmission 0.34 give 40 + 160 * 0.34 = 94.
    ''' </summary>
    Friend Shared Function WaterOverSand(x As Integer, y As Integer, liquid As Color, sand As Color, transmission As Double) As Color
        Dim angle As Double = x * Math.PI / 32
        Dim row As Double = y * Math.PI / 48
        Dim current As Double = Math.Sin(6 * row + 1.5 * Math.Sin(2 * angle + row) + 0.6 * Math.Cos(3 * angle - row))
        Dim hash As Integer = (((x * 37) Xor (y * 73) Xor (x * y * 3)) And 15) - 7
        Dim brightness As Integer = CInt(Math.Round(11 * current + 8 * Math.Pow(Math.Max(0, current), 5) + hash))
        If (x * 31 + y * 89) Mod 263 <= 2 Then brightness -= 30
        Return Color.FromArgb(
            Channel(CInt(Math.Round(liquid.R + (sand.R + brightness - liquid.R) * transmission))),
            Channel(CInt(Math.Round(liquid.G + (sand.G + brightness - liquid.G) * transmission))),
            Channel(CInt(Math.Round(liquid.B + (sand.B + brightness - liquid.B) * transmission))))
    End Function

    ''' <summary>
    ''' Paints a 128 x 128 seabed tile for depth 0..4. The average of a central block of the sea
    ''' tile gives the water colour, and each hex pixel lays that colour, tinted by the local
    ''' sea pattern, over the sand tile. Sand shows through at weight 0.34 at depth 0, falling
    ''' to 0.015 at depth 4. Both bitmaps are indexed as 128 pixels wide, and pixels outside the
    ''' hex stay transparent.
    ''' </summary>
    Friend Shared Function SeaBed(depth As Integer, sea As Bitmap, sand As Bitmap) As Bitmap
        Dim geometry As New HexTileGeometry(0)
        Dim seaPixels As Integer() = ReadPixels(sea)
        Dim sandPixels As Integer() = ReadPixels(sand)
        Dim pixels As Integer() = New Integer(128 * 128 - 1) {}
        Dim opacity As Double = {0.34, 0.2, 0.1, 0.045, 0.015}(depth)
        Dim red As Integer = 0, green As Integer = 0, blue As Integer = 0
        ' Rows 40..87 by columns 32..95 make 48 * 64 = 3072 pixels, the divisor used just
        ' below.
        For shipY As Integer = 40 To 87
            For shipX As Integer = FirstShoreColumn To 95
                Dim color As Color = Color.FromArgb(seaPixels(shipY * 128 + shipX))
                red += color.R
                green += color.G
                blue += color.B
            Next
        Next
        Dim liquid As Color = Color.FromArgb(red \ 3072, green \ 3072, blue \ 3072)
        For y As Integer = 0 To 127
            Dim inset As Integer = geometry.HorizontalInset(y)
            For x As Integer = inset To 127 - inset
                ' The coordinate is mirrored back and forth into the sampled block: x mod 64
                ' maps to columns 32..96 and y mod 96 to rows 40..88. Example: x = 10 gives 32
                ' + 2 * 22 = 76.
                Dim shoreX As Integer = FirstShoreColumn + 2 * Math.Abs(x Mod TreeWidth - FirstShoreColumn)
                Dim shipIndex As Integer = (40 + Math.Abs(y Mod TreeHeight - 48)) * 128 + shoreX
                Dim tint As Color = Color.FromArgb(seaPixels(shipIndex))
                ' drift carries 28% of the sea tile's local green deviation from the average
                ' into all three channels, so the sea's own pattern shows faintly.
                Dim drift As Integer = CInt(Math.Round((CInt(tint.G) - liquid.G) * 0.28))
                Dim pixelIndex As Integer = y * 128 + x
                ' Each depth step darkens the water by 3 red, 4 green and 2 blue.
                Dim overlay As Color = Color.FromArgb(
                    Channel(liquid.R + 1 - 3 * depth + drift),
                    Channel(liquid.G + 9 - 4 * depth + drift),
                    Channel(liquid.B + 2 - 2 * depth + drift))
                Dim bottom As Color = Color.FromArgb(sandPixels(shipIndex))
                pixels(pixelIndex) = WaterOverSand(x, y, overlay, bottom, opacity).ToArgb()
            Next
        Next
        Return WritePixels(128, 128, pixels)
    End Function

    ''' <summary>
    ''' Fades material by a coverage mask, where bit i marks edge i and bit 64 (the TreeWidth
    ''' value) marks the centre. Each corner's opacity is the average of the centre flag and the
    ''' two edges meeting there. Each of the six centre-to-edge triangles interpolates opacity
    ''' from the centre and its two corners, smoothed by SmoothFraction. Example: mask 65
    ''' (centre and edge 0) gives 2/3 at corners 0 and 1 and 1/3 at the other four. Pixels
    ''' outside the hex stay transparent.
    ''' </summary>
    Friend Shared Function DepthFade(material As Bitmap, mask As Integer) As Bitmap
        Dim opaquePixels As Integer() = ReadPixels(material)
        Dim fadedPixels As Integer() = New Integer(opaquePixels.Length - 1) {}
        Dim center As Double = If((mask And TreeWidth) <> 0, 1.0, 0.0)
        Dim cornerOpacity(5) As Double
        For corner As Integer = 0 To 5
            ' Corner i is shared by edges i - 1 and i, hence bit (i + 5) mod 6.
            cornerOpacity(corner) = (center + ((mask >> corner) And 1) + ((mask >> ((corner + 5) Mod 6)) And 1)) / 3
        Next
        For corner As Integer = 0 To 5
            Dim cornerA As PointF = CliffCorners(corner)
            Dim cornerB As PointF = CliffCorners((corner + 1) Mod 6)
            Dim ax As Double = cornerA.X - 64, ay As Double = cornerA.Y - 64
            Dim bx As Double = cornerB.X - 64, by As Double = cornerB.Y - 64
            ' This is the cross product of the two corner vectors measured from the centre
            ' (64, 64). It is used to solve each pixel's barycentric weights within the
            ' triangle of the centre, A and B.
            Dim denominator As Double = ax * by - ay * bx
            For y As Integer = CInt(Math.Round(CDbl(Math.Min(64.0F, Math.Min(cornerA.Y, cornerB.Y))))) To Math.Min(127, CInt(Math.Round(CDbl(Math.Max(64.0F, Math.Max(cornerA.Y, cornerB.Y))))))
                For x As Integer = CInt(Math.Round(CDbl(Math.Min(64.0F, Math.Min(cornerA.X, cornerB.X))))) To Math.Min(127, CInt(Math.Round(CDbl(Math.Max(64.0F, Math.Max(cornerA.X, cornerB.X))))))
                    Dim fraction As Double = (x + 0.5 - 64) * by - (y + 0.5 - 64) * bx
                    Dim weightA As Double = fraction / denominator
                    Dim weightB As Double = (ax * (y + 0.5 - 64) - ay * (x + 0.5 - 64)) / denominator
                    ' The small tolerance keeps pixels on the line between neighbouring
                    ' triangles from being dropped by rounding.
                    If weightA < 0 OrElse weightB < 0 OrElse weightA + weightB > 1.00001 Then Continue For
                    Dim opacity As Double = SmoothFraction(center + weightA * (cornerOpacity(corner) - center) + weightB * (cornerOpacity((corner + 1) Mod 6) - center))
                    Dim index As Integer = y * 128 + x
                    Dim color As Color = Color.FromArgb(opaquePixels(index))
                    ' The faded pixel is written in the premultiplied form that WritePixels
                    ' expects.
                    fadedPixels(index) = Premultiplied(Color.FromArgb(CInt(Math.Round(255 * opacity)), color))
                Next
            Next
        Next
        Return WritePixels(128, 128, fadedPixels)
    End Function

    ''' <summary>
    ''' The constructor is private because the class has only shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Repaints a ground tile with a woodland floor while keeping its shape and shading. The
    ''' floor texture is stretched to the tile with nearest sampling, and each pixel's green
    ''' level relative to 135 brightens or darkens the floor by half the difference. Transparent
    ''' pixels are skipped and alpha is kept. Example: an opaque pixel with green 175 adds (175
    ''' - 135) \ 2 = 20 to each floor channel.
    ''' </summary>
    Friend Shared Function CreateWoodlandGround(ground As Bitmap, crushed As Boolean) As Bitmap
        Dim floor As Integer() = If(crushed, crushedFloor, forestFloor)
        Dim pixels As Integer() = ReadPixels(ground)
        For y As Integer = 0 To ground.Height - 1
            Dim floorRow As Integer = (y * 128 \ ground.Height) * 128
            For x As Integer = 0 To ground.Width - 1
                Dim index As Integer = y * ground.Width + x
                Dim original As Integer = pixels(index)
                Dim alpha As Integer = (original >> 24) And 255
                If alpha = 0 Then Continue For
                ' Dividing by alpha undoes premultiplication, so half-transparent outline
                ' pixels get the same light as opaque ones.
                Dim light As Integer = (((original >> 8) And 255) * 255 \ alpha - 135) \ 2
                Dim floorPixel As Integer = floor(floorRow + x * 128 \ ground.Width)
                Dim red As Integer = Channel(((floorPixel >> 16) And 255) + light) * alpha \ 255
                Dim green As Integer = Channel(((floorPixel >> 8) And 255) + light) * alpha \ 255
                Dim blue As Integer = Channel((floorPixel And 255) + light) * alpha \ 255
                pixels(index) = (original And &HFF000000) Or (red << 16) Or (green << 8) Or blue
            Next
        Next
        Return WritePixels(ground.Width, ground.Height, pixels)
    End Function

    ''' <summary>
    ''' Paints a 128 x 128 floor texture: a soil fill with small ellipse patches in three
    ''' colours. The crushed variant also gets two wheel tracks and four ruts, each drawn with a
    ''' light and a dark line. A fixed seed per variant makes the texture identical on every
    ''' run, and the pixels are read before the bitmap is disposed.
    ''' </summary>
    Private Shared Function PaintWoodlandFloor(crushed As Boolean) As Integer()
        Using map As New Bitmap(128, 128, Imaging.PixelFormat.Format32bppPArgb)
            Using canvas As Graphics = Graphics.FromImage(map)
                Using track As New Pen(Color.FromArgb(135, 94, 74, 44), 7), rut As New Pen(Color.FromArgb(78, 58, 41), 4)
                    Using well As New Pen(Color.FromArgb(189, 155, 98), 2), rim As New Pen(Color.FromArgb(102, 82, 49), 2)
                        Dim rng As New Random(If(crushed, 315, 172))
                        Dim soil As Color = If(crushed, Color.FromArgb(138, 106, 74), Color.FromArgb(70, 91, 63))
                        canvas.Clear(soil)
                        Dim patches As Color() = If(crushed,
                            {Color.FromArgb(153, 120, 82), Color.FromArgb(115, 87, 62), Color.FromArgb(181, 146, 96)},
                            {Color.FromArgb(88, 107, 66), Color.FromArgb(56, 77, 57), Color.FromArgb(134, 117, 67)})
                        For Each patch In patches
                            Using brush As New SolidBrush(patch)
                                For n As Integer = 1 To If(crushed, 115, 115)
                                    Dim x As Integer = rng.Next(-8, 128)
                                    Dim y As Integer = rng.Next(-3, 128)
                                    Dim width As Integer = If(crushed, rng.Next(3, 13), rng.Next(2, 8))
                                    canvas.FillEllipse(brush, x, y, width, rng.Next(1, 4))
                                Next
                            End Using
                        Next
                        If crushed Then
                            canvas.DrawLine(track, 22, 55, 64, 72)
                            canvas.DrawLine(track, 55, 80, 95, 94)
                            ' These rectangles only carry line endpoints; a negative height
                            ' makes the rut run upward from its start.
                            For Each rutBed In {New Rectangle(20, 48, 26, 10), New Rectangle(61, 41, 24, -9),
                                                New Rectangle(70, 82, 32, 9), New Rectangle(34, 87, 17, -8)}
                                canvas.DrawLine(rut, rutBed.X, rutBed.Y, rutBed.Right, rutBed.Bottom)
                                canvas.DrawLine(well, rutBed.X, rutBed.Y - 1, rutBed.Right - 5, rutBed.Bottom - 1)
                                canvas.DrawLine(rim, rutBed.X + 9, rutBed.Y + rutBed.Height \ 3, rutBed.X + 10, rutBed.Y - 6)
                            Next
                        End If
                    End Using
                End Using
            End Using
            Return ReadPixels(map)
        End Using
    End Function

    ''' <summary>
    ''' Returns a fog-tinted copy of a plant image. The colour matrix scales red, green and blue
    ''' by 1 - fog alpha and adds the fog colour times fog alpha, in 0..1 units, leaving alpha
    ''' untouched. SourceCopy, nearest-neighbour sampling and a half-pixel offset give a
    ''' one-to-one copy with no blending onto the empty target. Example: fog alpha 51 keeps 80%
    ''' of each colour and adds 20% of the fog colour.
    ''' </summary>
    Friend Shared Function RememberedPlant(source As Bitmap) As Bitmap
        Dim tint As Color = TerrainArt.FogTint
        Dim fogAmount As Single = tint.A / 255.0F, clearAmount As Single = 1.0F - fogAmount
        Dim bitmap As New Bitmap(source.Width, source.Height, Imaging.PixelFormat.Format32bppPArgb)
        Try
            Using face As Graphics = Graphics.FromImage(bitmap)
                Using attributes As New Imaging.ImageAttributes()
                    face.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                    face.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                    face.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                    attributes.SetColorMatrix(New Imaging.ColorMatrix() With {
                        .Matrix00 = clearAmount, .Matrix11 = clearAmount, .Matrix22 = clearAmount,
                        .Matrix40 = fogAmount * tint.R / 255.0F,
                        .Matrix41 = fogAmount * tint.G / 255.0F,
                        .Matrix42 = fogAmount * tint.B / 255.0F})
                    face.DrawImage(source, New Rectangle(Point.Empty, source.Size),
                                   0, 0, source.Width, source.Height, GraphicsUnit.Pixel, attributes)
                End Using
            End Using
            Return bitmap
        Catch
            ' The new bitmap is disposed only if drawing fails; on success the caller owns it.
            bitmap.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' First tries to build the set from saved PNGs. If a load error escapes CreateSet, the set
    ''' is built again with ground tiles generated in memory and not saved, while plant and
    ''' grass sheets are loaded as before. Other exception types propagate.
    ''' </summary>
    Public Shared Function LoadOrBuild(directory As String) As TerrainTileSet
        Try
            Return CreateSet(directory, ArtworkOperation.Load)
        Catch ex As Exception When IsArtworkLoadError(ex)
            Return CreateSet(directory, ArtworkOperation.RegenerateTerrain)
        End Try
    End Function

    ''' <summary>
    ''' The folder is created first because SaveBitmap writes its temporary files there. This
    ''' path generates every ground tile and passes rebuild True to the plant and grass loaders.
    ''' </summary>
    Public Shared Function BuildAndSave(directory As String) As TerrainTileSet
        IO.Directory.CreateDirectory(directory)
        Return CreateSet(directory, ArtworkOperation.BuildAndSave)
    End Function

    ''' <summary>
    ''' Load reads ground PNGs, RegenerateTerrain generates ground tiles without saving, and
    ''' BuildAndSave generates and writes them. Only BuildAndSave sets the rebuild flag for the
    ''' plant and grass sheets.
    ''' </summary>
    Private Enum ArtworkOperation
        Load
        RegenerateTerrain
        BuildAndSave
    End Enum

    ''' <summary>
    ''' Fills a new TerrainTileSet for the six zoom levels, 512 to 16 pixels, and three ground kinds
    ''' each, 18 ground tiles in all. Each land tile also yields a relief sprite and 13
    ''' elevation bands, -3 to 9. After that the water palette is prepared, overlays and strips
    ''' are added for all six edges, and plant and grass sheets are loaded last. Any exception
    ''' disposes the partly filled set before it is rethrown.
    ''' </summary>
    Private Shared Function CreateSet(directory As String, operation As ArtworkOperation) As TerrainTileSet
        Dim artwork As New TerrainTileSet
        Try
            For size As Integer = HexTileGeometry.ClosestZoomLevel To HexTileGeometry.FarthestZoomLevel
                Dim geometry As New HexTileGeometry(size)

                For Each kind In GroundKinds
                    Dim source As String = "Generated in memory"
                    Dim tile As Bitmap
                    If operation = ArtworkOperation.Load Then
                        Try
                            tile = LoadTile(directory, geometry, kind)
                            source = "Loaded from PNG"
                        Catch ex As Exception When (geometry.Size < TreeWidth OrElse kind = TerrainKind.Beach) AndAlso IsArtworkLoadError(ex)
                            tile = CreateTile(geometry, kind)
                        End Try
                    Else
                        tile = CreateTile(geometry, kind)
                    End If
                    ' RemoveSeaGrid edits the sea tile in place after it is stored and before
                    ' it is saved. The saved PNG therefore includes that edit, and loaded sea
                    ' tiles go through it again on every load.
                    artwork(size, kind) = tile
                    If kind = TerrainKind.Sea Then RemoveSeaGrid(tile, geometry)
                    If kind = TerrainKind.Plains Then
                        ' The relief sprite and the band sprites come from the land tile as
                        ' loaded or generated. The relief and original pixels are read once
                        ' and reused for all 13 bands.
                        Dim relief As Bitmap = CreateReliefGround(tile, geometry)
                        artwork.AddTransition(TerrainArt.ReliefGroundSprite(size), relief)
                        Dim meadowPixels As Integer() = ReadPixels(relief)
                        Dim originalPixels As Integer() = ReadPixels(tile)
                        For band As Integer = -3 To 9
                            artwork.AddTransition(TerrainArt.PrismGroundSprite(size, band),
                                                  CreatePrismGround(tile.Width, meadowPixels, originalPixels, band))
                        Next
                    End If

                    ' Only BuildAndSave writes the PNG, and the source label records which
                    ' path produced the tile.
                    If operation = ArtworkOperation.BuildAndSave Then
                        SaveBitmap(tile, TilePath(directory, geometry, kind))
                        source = "Generated and saved"
                    End If

                    ' The asset entry lists the file path even when the tile was generated and
                    ' never saved.
                    Dim filePath As String = TilePath(directory, geometry, kind)
                    artwork.Files.Add(New AssetEntry(
                        IO.Path.GetFileName(filePath), source, IO.Path.GetFullPath(filePath),
                        TerrainArt.TileSprite(size, kind), "Ground tiles"))
                Next
            Next

            ' PrepareWaterPalette runs once, after all 18 ground tiles are in the set and
            ' before the edge overlays are added.
            artwork.PrepareWaterPalette()
            ' Each of the six edges gets a contour, a normal and a tall cliff, a scree
            ' overlay, and three facet strips: turf, rock and tall rock.
            For edge As Integer = 0 To 5
                artwork.AddTransition(TerrainArt.ContourSprite(edge), CreateContour(edge))
                artwork.AddTransition(TerrainArt.CliffSprite(edge, False), CreateCliff(edge, False))
                artwork.AddTransition(TerrainArt.CliffSprite(edge, True), CreateCliff(edge, True))
                artwork.AddTransition(TerrainArt.ScreeSprite(edge), CreateScree(edge))
                artwork.AddPrismTexture(TerrainArt.PrismTexture(edge, False, False), CreatePrismTexture(edge, rock:=False))
                artwork.AddPrismTexture(TerrainArt.PrismTexture(edge, True, False), CreatePrismTexture(edge, rock:=True))
                artwork.AddPrismTexture(TerrainArt.PrismTexture(edge, True, True), CreatePrismTexture(edge, rock:=True, tall:=True))
            Next
            LoadOrBuildPlants(directory, artwork, operation = ArtworkOperation.BuildAndSave)
            GrassTileArt.LoadSheets(directory, artwork, operation = ArtworkOperation.BuildAndSave)

            Return artwork
        Catch
            artwork.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Draws a seam along one hex edge on an otherwise transparent 128 x 128 overlay: a dark
    ''' 3.2-pixel line with a light line one pixel above it. Its corners sit 2 to 3 pixels
    ''' inside the CliffCorners hex.
    ''' </summary>
    Private Shared Function CreateContour(edge As Integer) As Bitmap
        Dim corners As Point() = {
            New Point(64, 2), New Point(125, 33), New Point(125, 95),
            New Point(64, 125), New Point(2, 95), New Point(2, 33)}
        Dim cornerA As Point = corners(edge), cornerB As Point = corners((edge + 1) Mod 6)
        Dim bitmap As New Bitmap(128, 128, Imaging.PixelFormat.Format32bppPArgb)
        Using canvas As Graphics = Graphics.FromImage(bitmap)
            Using seam As New Pen(Color.FromArgb(145, 62, 66, 39), 3.2F), glint As New Pen(Color.FromArgb(201, 221, 211, 138), 1.6F)
                canvas.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                canvas.DrawLine(seam, cornerA, cornerB)
                canvas.DrawLine(glint, cornerA.X, cornerA.Y - 1, cornerB.X, cornerB.Y - 1)
            End Using
        End Using
        Return bitmap
    End Function

    ''' <summary>
    ''' Returns a copy of a ground tile with its top-to-bottom colour gradient removed and its
    ''' outline columns filled from inside. The median colours near a quarter and three quarters
    ''' of the height measure the gradient. Each row is shifted so that both sample rows end up
    ''' at their average, and only fully opaque pixels change.
    ''' </summary>
    Private Shared Function CreateReliefGround(source As Bitmap, geometry As HexTileGeometry) As Bitmap
        Dim upperY = geometry.Size \ 4
        Dim lowerY = geometry.Size - upperY - 1
        Dim upper As Color = TypicalGroundColor(source, upperY)
        Dim lower As Color = TypicalGroundColor(source, lowerY)
        ' If either sample row has no opaque pixels, the two colours are made equal, so the
        ' shift is zero on every row.
        If upper.A = 0 OrElse lower.A = 0 Then upper = lower

        Dim bitmap As Bitmap = source.Clone(New Rectangle(Point.Empty, source.Size), Imaging.PixelFormat.Format32bppPArgb)
        Dim data As Imaging.BitmapData = bitmap.LockBits(New Rectangle(Point.Empty, bitmap.Size), Imaging.ImageLockMode.ReadWrite, Imaging.PixelFormat.Format32bppPArgb)
        Try
            Dim row(bitmap.Width - 1) As Integer
            For y As Integer = 0 To bitmap.Height - 1
                Dim address As IntPtr = IntPtr.Add(data.Scan0, y * data.Stride)
                Runtime.InteropServices.Marshal.Copy(address, row, 0, row.Length)
                Dim inset = geometry.HorizontalInset(y)
                Dim right = bitmap.Width - 1 - inset
                ' fraction is 0 at the middle of the tile and ±0.5 at the two sample rows.
                ' Example: size 128 gives sample rows 32 and 95, and row 32 has fraction (32.5
                ' - 64) / 63 = -0.5, so half of lower - upper is added and the upper colour
                ' lands on the average.
                Dim fraction As Double = ((y + 0.5) - bitmap.Height / 2) / (lowerY - upperY)
                Dim reddish As Integer = CInt(Math.Round((CInt(upper.R) - lower.R) * fraction))
                Dim greenish As Integer = CInt(Math.Round((CInt(upper.G) - lower.G) * fraction))
                Dim bluish As Integer = CInt(Math.Round((CInt(upper.B) - lower.B) * fraction))
                ' rim is captured before the loop changes the row, so the copied pixel still
                ' holds its unshifted value and is shifted only once. The left fill reads
                ' row(inset + 2) before the loop reaches that pixel, for the same reason.
                Dim rim As Integer = row(Math.Max(0, right - 2))
                For x As Integer = inset To right
                    Dim pixel = row(x)
                    ' On rows wider than 8 pixels, the two outermost pixels on each side take
                    ' the colour of the third pixel in from that side.
                    If right - inset > 8 Then
                        If x < inset + 2 Then pixel = row(inset + 2)
                        If x > right - 2 Then pixel = rim
                    End If
                    If (pixel And &HFF000000) = &HFF000000 Then
                        Dim red As Integer = Math.Max(0, Math.Min(255, ((pixel >> 16) And &HFF) + reddish))
                        Dim green As Integer = Math.Max(0, Math.Min(255, ((pixel >> 8) And &HFF) + greenish))
                        Dim blue As Integer = Math.Max(0, Math.Min(255, (pixel And &HFF) + bluish))
                        row(x) = &HFF000000 Or (red << 16) Or (green << 8) Or blue
                    End If
                Next
                Runtime.InteropServices.Marshal.Copy(row, 0, address, row.Length)
            Next
        Finally
            bitmap.UnlockBits(data)
        End Try
        Return bitmap
    End Function

    ''' <summary>
    ''' Estimates a tile's usual colour around a row. It samples the rows centerY - d, centerY
    ''' and centerY + d, with d = max(1, height \ 64), at 17 columns across the middle half,
    ''' keeping opaque samples only. Red, green and blue medians are taken separately, so the
    ''' result need not match any single pixel. With no opaque samples it returns Transparent,
    ''' which CreateReliefGround checks.
    ''' </summary>
    Private Shared Function TypicalGroundColor(tile As Bitmap, centerY As Integer) As Color
        Dim reds As New List(Of Integer)
        Dim greens As New List(Of Integer)
        Dim blues As New List(Of Integer)
        Dim distance = Math.Max(1, tile.Height \ TreeWidth)
        For y As Integer = centerY - distance To centerY + distance Step distance
            For sample As Integer = 0 To 16
                ' Stay inside the inset land body instead of sampling the
                ' transparent margin shared by the fitted hex sheet.
                Dim x As Integer = tile.Width \ 4 + sample * (tile.Width \ 2 - 1) \ 16
                Dim color As Color = tile.GetPixel(x, y)
                If color.A <> 255 Then Continue For
                reds.Add(color.R)
                greens.Add(color.G)
                blues.Add(color.B)
            Next
        Next
        If reds.Count = 0 Then Return Color.Transparent

        reds.Sort()
        greens.Sort()
        blues.Sort()
        ' With an even count the upper middle element is used; 51 samples use index 25.
        Dim middle As Integer = reds.Count \ 2
        Return Color.FromArgb(reds(middle), greens(middle), blues(middle))
    End Function

    ''' <summary>
    ''' Draws the cliff face for one edge as 8 segments stepping from corner A to corner B. Each
    ''' segment is a filled quad reaching from the edge toward the tile centre by a random 0.7
    ''' to 1.25 times retreat, topped with rubble, chip and fracture lines. retreat is 10 units,
    ''' or 19 for tall cliffs, and both ends taper to 0.38 of it. Seed 47 + edge gives each edge
    ''' the same face on every build.
    ''' </summary>
    Private Shared Function CreateCliff(edge As Integer, tall As Boolean) As Bitmap
        Dim cornerA As PointF = CliffCorners(edge), cornerB As PointF = CliffCorners((edge + 1) Mod 6)
        Dim dx As Single = cornerB.X - cornerA.X, dy As Single = cornerB.Y - cornerA.Y
        Dim length As Single = CSng(Math.Sqrt(CDbl(dx * dx + dy * dy)))
        ' Outward-pointing normal.
        Dim nx As Single = -dy / length, ny As Single = dx / length
        Dim bitmap As New Bitmap(128, 128, Imaging.PixelFormat.Format32bppPArgb)
        Dim rng As New Random(47 + edge)
        Dim retreat As Single = If(tall, 19.0F, 10.0F)

        Using canvas As Graphics = Graphics.FromImage(bitmap)
            Using highlight As New Pen(Color.FromArgb(230, 190, 180, 134), 1.7F),
                  fracture As New Pen(Color.FromArgb(148, 54, 63, 52), 1.6F),
                  chip As New Pen(Color.FromArgb(173, 73, 77, 68), 1.4F)
                Using rubble As New SolidBrush(Color.FromArgb(114, 199, 193, 155))
                    canvas.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    Dim previousBottomA As PointF = cornerA
                    Dim previousBottomB As New PointF(cornerA.X + nx * retreat * 0.38F, cornerA.Y + ny * retreat * 0.38F)
                    For [step] As Integer = 1 To 8
                        Dim u As Single = [step] / 8.0F
                        Dim drop As Single = retreat * If([step] = 8, 0.38F, 0.7F + CSng(rng.NextDouble) * 0.55F)
                        Dim bottomA As New PointF(cornerA.X + u * dx, cornerA.Y + u * dy)
                        Dim bottomB As New PointF(bottomA.X + nx * drop, bottomA.Y + ny * drop)
                        ' Edges 2 and 3, the two lower sides, miss the extra 16 and so come
                        ' out darker; every face also gets 0..35 of random warmth.
                        Dim warmth As Integer = If(edge = 2 OrElse edge = 3, 0, 16) + rng.Next(36)
                        Using face As New SolidBrush(Color.FromArgb(255, 103 + warmth, 102 + warmth, 85 + warmth))
                            canvas.FillPolygon(face, {previousBottomA, previousBottomB, bottomB, bottomA})
                        End Using
                        ' This point lies 54% of the way from the previous inner corner to
                        ' this segment's outer corner. It anchors the rubble triangle on steps
                        ' 1, 2, 4, 5, 7 and 8, and the chip line on even steps.
                        Dim ledgeOuter As New PointF(bottomB.X * 0.54F + previousBottomA.X * 0.46F,
                                                     bottomB.Y * 0.54F + previousBottomA.Y * 0.46F)
                        If [step] Mod 3 <> 0 Then canvas.FillPolygon(rubble, {previousBottomB, bottomB, ledgeOuter})
                        If [step] Mod 2 = 0 Then canvas.DrawLine(chip, ledgeOuter, previousBottomA)
                        canvas.DrawLine(highlight, previousBottomB, bottomB)
                        canvas.DrawLine(fracture, previousBottomA, bottomA)
                        previousBottomA = bottomA
                        previousBottomB = bottomB
                    Next
                End Using
            End Using
        End Using
        Return bitmap
    End Function

    ''' <summary>
    ''' Scatters 15 rock chips along one edge, between 12% and 88% of its length and 2 to 13
    ''' units inward along the same normal CreateCliff uses. Each chip is a dark four-point
    ''' shadow with a light one-pixel bar on top. Seed 421 + edge keeps each edge's pattern
    ''' fixed.
    ''' </summary>
    Private Shared Function CreateScree(edge As Integer) As Bitmap
        Dim cornerA As PointF = CliffCorners(edge), cornerB As PointF = CliffCorners((edge + 1) Mod 6)
        Dim dx As Single = cornerB.X - cornerA.X, dy As Single = cornerB.Y - cornerA.Y
        Dim length As Single = CSng(Math.Sqrt(CDbl(dx * dx + dy * dy)))
        Dim rng As New Random(421 + edge)
        Dim bitmap As New Bitmap(128, 128, Imaging.PixelFormat.Format32bppPArgb)

        Using canvas As Graphics = Graphics.FromImage(bitmap)
            Using shadow As New SolidBrush(Color.FromArgb(174, 73, 84, 72)), chip As New SolidBrush(Color.FromArgb(212, 151, 151, 119))
                For n As Integer = 0 To 14
                    Dim across As Single = CSng(0.12 + rng.NextDouble * 0.76), out As Single = 2 + rng.Next(12)
                    Dim x As Single = cornerA.X + dx * across - dy / length * out
                    Dim y As Single = cornerA.Y + dy * across + dx / length * out
                    Dim size As Single = 1.4F + CSng(rng.NextDouble) * 3.5F
                    canvas.FillPolygon(shadow, {
                        New PointF(x - size, y), New PointF(x, y - size * 0.7F),
                        New PointF(x + size, y), New PointF(x, y + 1)})
                    canvas.FillRectangle(chip, x - size * 0.5F, y - size * 0.4F, size, 1.0F)
                Next
            End Using
        End Using
        Return bitmap
    End Function

    ''' <summary>
    ''' The ground tile file name is the lowercase kind name followed by the size, for example
    ''' land-48.png.
    ''' </summary>
    Private Shared Function TilePath(directory As String, geometry As HexTileGeometry, kind As TerrainKind) As String
        Return IO.Path.Combine(directory, $"{kind.ToString().ToLowerInvariant()}-{geometry.Size}.png")
    End Function

    ''' <summary>
    ''' Writes the PNG to a uniquely named temporary file beside the destination and then moves
    ''' it into place, so a half-written PNG never appears under the final name. If the
    ''' destination already exists, Move throws and File.Replace swaps the new file in, keeping
    ''' no backup. The finally block deletes any leftover temporary file, including after a
    ''' failed save.
    ''' </summary>
    Friend Shared Sub SaveBitmap(bitmap As Bitmap, destination As String)
        ' Unique within the directory, in case two regenerations race.
        Dim temporary As String = destination & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            Using stream As New IO.FileStream(temporary, IO.FileMode.CreateNew, IO.FileAccess.Write)
                bitmap.Save(stream, Imaging.ImageFormat.Png)
            End Using
            Try
                IO.File.Move(temporary, destination)
            Catch ex As IO.IOException When IO.File.Exists(destination)
                IO.File.Replace(temporary, destination, Nothing)
            End Try
        Finally
            If IO.File.Exists(temporary) Then IO.File.Delete(temporary)
        End Try
    End Sub

    ''' <summary>
    ''' The PNG must be exactly geometry.Size square, or LoadBitmap throws InvalidDataException.
    ''' </summary>
    Private Shared Function LoadTile(directory As String, geometry As HexTileGeometry, kind As TerrainKind) As Bitmap
        Return LoadBitmap(TilePath(directory, geometry, kind), New Size(geometry.Size, geometry.Size))
    End Function

    ''' <summary>
    ''' Any plant kind other than SmallTree and Bush uses tree.png.
    ''' </summary>
    Private Shared Function PlantSheetName(kind As PlantKind) As String
        Select Case kind
            Case PlantKind.SmallTree : Return "small-tree.png"
            Case PlantKind.Bush : Return "bush.png"
            Case Else : Return TreeFileName
        End Select
    End Function

    ''' <summary>
    ''' Handles plant kinds 0, 1 and 2, passing AnimationSheet.LoadOrBuild a factory that yields
    ''' the shipped frames for the sheet name. The source text it returns is shown in the asset
    ''' list together with the frame count.
    ''' </summary>
    Private Shared Sub LoadOrBuildPlants(directory As String, artwork As TerrainTileSet, rebuild As Boolean)
        For index As Integer = 0 To 2
            Dim kind As PlantKind = CType(index, PlantKind)
            Dim sheetName As String = PlantSheetName(kind)
            Dim path As String = IO.Path.Combine(directory, sheetName)
            Dim source As String = Nothing
            Dim frames As Bitmap() = AnimationSheet.LoadOrBuild(
                path, rebuild, Function() AnimationSheet.ShippedPlantFrames(sheetName), source)
            artwork.SetPlantAnimation(kind, frames)
            artwork.Files.Add(New AssetEntry(
                IO.Path.GetFileName(path),
                $"{source}  /  {frames.Length} frames plus fog variants",
                IO.Path.GetFullPath(path), TerrainArt.PlantSprite(kind, 0), "Plant sheets"))
        Next
    End Sub

    ''' <summary>
    ''' Decides which exceptions count as a bad or missing artwork file: IO errors, including
    ''' missing files and folders; the InvalidDataException that LoadBitmap throws for a wrong
    ''' format or size; denied access; ArgumentException, which Image.FromStream raises for data
    ''' it cannot read; and GDI+ ExternalException. Anything else, such as OutOfMemoryException,
    ''' passes through the filters that use this.
    ''' </summary>
    Friend Shared Function IsArtworkLoadError(ex As Exception) As Boolean
        Return TypeOf ex Is IO.IOException OrElse
               TypeOf ex Is IO.InvalidDataException OrElse
               TypeOf ex Is UnauthorizedAccessException OrElse
               TypeOf ex Is ArgumentException OrElse
               TypeOf ex Is Runtime.InteropServices.ExternalException
    End Function

    ''' <summary>
    ''' Opens the file while still allowing others to read, delete or replace it. The file is
    ''' decoded with validation and must be a PNG of exactly the requested size. The image is
    ''' copied into a new bitmap because an image from Image.FromStream depends on its stream,
    ''' which is closed when this method returns.
    ''' </summary>
    Private Shared Function LoadBitmap(filePath As String, size As Size) As Bitmap
        Using stream As New IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read Or IO.FileShare.Delete)
            Using picture As Image = Image.FromStream(stream, useEmbeddedColorManagement:=False, validateImageData:=True)
                If picture.RawFormat.Guid <> Imaging.ImageFormat.Png.Guid Then
                    Throw New IO.InvalidDataException($"{IO.Path.GetFileName(filePath)} must be a PNG.")
                End If
                If picture.Size <> size Then
                    Throw New IO.InvalidDataException($"{IO.Path.GetFileName(filePath)} has the wrong dimensions.")
                End If
                Return CopyBitmapRegion(picture, New Rectangle(Point.Empty, size))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Copies a rectangle of image into a new premultiplied bitmap of that size, placed at the
    ''' origin. SourceCopy with nearest-neighbour sampling and a half-pixel offset makes each
    ''' output pixel an exact copy of one source pixel, alpha included. The new bitmap is
    ''' disposed if drawing fails.
    ''' </summary>
    Friend Shared Function CopyBitmapRegion(image As Image, source As Rectangle) As Bitmap
        Dim bitmap As New Bitmap(source.Width, source.Height, Imaging.PixelFormat.Format32bppPArgb)
        Try
            Using canvas As Graphics = Graphics.FromImage(bitmap)
                canvas.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                canvas.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                canvas.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                canvas.DrawImage(image, New Rectangle(Point.Empty, source.Size), source, GraphicsUnit.Pixel)
            End Using
            Return bitmap
        Catch
            bitmap.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Generates a ground tile in three steps: a vertical gradient for the kind, texture marks
    ''' drawn in the 128-unit frame scaled to the tile size, and then the hex mask. Any kind
    ''' other than Land or Sand gets the sea colours. Because DrawTexture always uses seed 42,
    ''' every size shows the same marks at its own scale.
    ''' </summary>
    Private Shared Function CreateTile(geometry As HexTileGeometry, kind As TerrainKind) As Bitmap
        Dim topColor As Color, bottomColor As Color
        Select Case kind
            Case TerrainKind.Plains
                topColor = Color.FromArgb(130, 155, 85) : bottomColor = Color.FromArgb(87, 117, 63)
            Case TerrainKind.Beach
                topColor = Color.FromArgb(218, 201, 150) : bottomColor = Color.FromArgb(201, 177, 125)
            Case Else
                topColor = Color.FromArgb(31, 79, 109) : bottomColor = Color.FromArgb(22, 59, 88)
        End Select

        Dim bitmap As New Bitmap(geometry.Size, geometry.Size, Imaging.PixelFormat.Format32bppPArgb)
        Try
            Using canvas As Graphics = Graphics.FromImage(bitmap)
                canvas.SmoothingMode = Drawing2D.SmoothingMode.None
                Dim bounds As New Rectangle(0, 0, geometry.Size, geometry.Size)
                Using background As New Drawing2D.LinearGradientBrush(bounds, topColor, bottomColor, Drawing2D.LinearGradientMode.Vertical)
                    canvas.FillRectangle(background, bounds)
                End Using
                Dim scale As Single = CSng(geometry.Size / 128)
                canvas.ScaleTransform(scale, scale)
                DrawTexture(canvas, kind)
                ' The transform is reset so the mask works in the tile's real pixels.
                canvas.ResetTransform()
                ApplyHexMask(canvas, geometry)
            End Using
            Return bitmap
        Catch
            bitmap.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Warps a flat hex bitmap into a raised surface, one output column at a time. Four
    ''' boundaries split each column into an upper face, a middle band and a lower face. warp
    ''' moves the boundaries, each band maps its target rows linearly back to rows of one source
    ''' column, and light adds a tone interpolated along the same bands. Output rows are targetY
    ''' - top, so top and height must cover every target row; rows no band reaches stay
    ''' transparent.
    ''' </summary>
    Friend Shared Function ProjectSurface(source As Bitmap, size As Integer, top As Integer, height As Integer,
                                          warp As HexSurfaceWarp, light As SurfaceLighting) As Bitmap
        Dim sourcePixels As Integer() = New Integer(source.Width * source.Height - 1) {}
        Dim surfacePixels As Integer() = New Integer(size * height - 1) {}
        Dim data As Imaging.BitmapData = source.LockBits(New Rectangle(Point.Empty, source.Size), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppPArgb)
        Try
            For row As Integer = 0 To source.Height - 1
                Runtime.InteropServices.Marshal.Copy(
                    IntPtr.Add(data.Scan0, row * data.Stride), sourcePixels, row * source.Width, source.Width)
            Next
        Finally
            source.UnlockBits(data)
        End Try
        Dim sourceBoundaries As Double() = New Double(3) {}
        Dim targetBoundaries As Double() = New Double(3) {}
        Dim targetTones As Double() = New Double(3) {}
        Dim hasLight As Boolean = Not light.IsNeutral
        For screenX As Integer = 0 To size - 1
            Dim leftHalf As Boolean = screenX < size \ 2
            ' curve is 0 at the centre column and 1 at the outer columns, and flat is its
            ' complement.
            Dim curve As Double = Math.Abs(((screenX + 0.5) * 2 / size) - 1)
            Dim flat As Double = 1 - curve
            Dim topWarp As Integer = If(leftHalf, warp.UpperLeft, warp.UpperRight)
            Dim bottomWarp As Integer = If(leftHalf, warp.LowerLeft, warp.LowerRight)
            ' The source boundaries follow the pointy-top hex. At the centre column they are
            ' 0, 0.5, 0.5 and 1 times size, so the middle band is empty. At the outer columns
            ' they are 0.25, 0.25, 0.75 and 0.75, so the faces vanish and only the vertical
            ' side remains.
            sourceBoundaries(0) = size * 0.25 * curve
            sourceBoundaries(1) = sourceBoundaries(0) + size * 0.5 * flat
            sourceBoundaries(2) = size * 0.75 * curve + size * 0.5 * flat
            sourceBoundaries(3) = size - sourceBoundaries(0)
            ' Each target boundary moves up by the corner warps weighted by curve and by the
            ' top and bottom warps weighted by flat.
            targetBoundaries(0) = sourceBoundaries(0) - topWarp * curve - warp.Top * flat
            targetBoundaries(1) = sourceBoundaries(1) - topWarp * curve
            targetBoundaries(2) = sourceBoundaries(2) - bottomWarp * curve
            targetBoundaries(3) = sourceBoundaries(3) - bottomWarp * curve - warp.Bottom * flat
            ' The boundary tones vary linearly between the sloped face's corners.
            Dim upperTone As Double = (If(leftHalf, light.UpperLeft, light.UpperRight)) * curve
            Dim lowerTone As Double = (If(leftHalf, light.LowerLeft, light.LowerRight)) * curve
            targetTones(0) = upperTone + light.Top * flat
            targetTones(1) = upperTone + light.Center * flat
            targetTones(2) = lowerTone + light.Center * flat
            targetTones(3) = lowerTone + light.Bottom * flat
            Dim sourceX As Integer = CInt(Math.Floor((screenX + 0.5) * source.Width / size))
            ' This keeps source rows off the transparent caps. With a 128-wide source, column
            ' 0 is clamped to rows 32..95 and column 32 to rows 16..111.
            Dim padding As Integer = Math.Max(0, (source.Width \ 2 - Math.Min(sourceX, source.Width - 1 - sourceX)) \ 2)
            ' Each interbank slice maps back to one source column;
            ' this projects the vertical axis without bilinear blur.
            For bank As Integer = 0 To 2
                ' A row belongs to a band when its centre, row + 0.5, is at or after the
                ' band's start and before its end. Example: a start of 10.3 begins the band at
                ' row 10, and a start of 10.6 at row 11.
                Dim firstRow = CInt(Math.Ceiling(targetBoundaries(bank) - 0.5))
                Dim endRow = CInt(Math.Ceiling(targetBoundaries(bank + 1) - 0.5))
                If endRow <= firstRow Then Continue For

                Dim sourceTop As Double = sourceBoundaries(bank)
                ' slope is source rows per target row. y starts at the source position of the
                ' first row's centre and steps by slope, so no per-row division is needed; the
                ' tone steps the same way.
                Dim slope As Double = (sourceBoundaries(bank + 1) - sourceTop) / (targetBoundaries(bank + 1) - targetBoundaries(bank))
                Dim y As Double = sourceTop + (firstRow + 0.5 - targetBoundaries(bank)) * slope
                Dim toneTop As Double = targetTones(bank)
                Dim toneSlope As Double = (targetTones(bank + 1) - toneTop) / (targetBoundaries(bank + 1) - targetBoundaries(bank))
                Dim tone As Double = toneTop + (firstRow + 0.5 - targetBoundaries(bank)) * toneSlope
                For targetY As Integer = firstRow To endRow - 1
                    Dim sourceY As Integer = Math.Max(padding, Math.Min(source.Height - padding - 1, CInt(Math.Floor(y * source.Height / size))))
                    Dim color As Integer = sourcePixels(sourceY * source.Width + sourceX)
                    If hasLight Then color = ApplyLight(color, CInt(Math.Round(tone)))
                    surfacePixels((targetY - top) * size + screenX) = color
                    y += slope
                    tone += toneSlope
                Next
            Next
        Next

        ' This is the same row-by-row copy as WritePixels, but here the bitmap is disposed if
        ' the copy fails.
        Dim bitmap As New Bitmap(size, height, Imaging.PixelFormat.Format32bppPArgb)
        Try
            Dim target As Imaging.BitmapData = bitmap.LockBits(New Rectangle(Point.Empty, bitmap.Size), Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format32bppPArgb)
            Try
                For row As Integer = 0 To height - 1
                    Runtime.InteropServices.Marshal.Copy(surfacePixels, row * size, IntPtr.Add(target.Scan0, row * target.Stride), size)
                Next
            Finally
                bitmap.UnlockBits(target)
            End Try
            Return bitmap
        Catch
            bitmap.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Shifts a lit pixel by tone: red by tone and green by four fifths of it. Blue is never
    ''' lowered; it rises by a fifth of a darkening tone or a third of a brightening one. Pixels
    ''' that are not fully opaque are returned unchanged: a negative packed value means alpha is
    ''' at least 128, and the second test requires 255. Example: tone -10 gives red -10, green
    ''' -8 and blue +2.
    ''' </summary>
    Private Shared Function ApplyLight(color As Integer, tone As Integer) As Integer
        If color >= 0 OrElse (color And &HFF000000) <> &HFF000000 Then Return color
        Dim red As Integer = Math.Max(0, Math.Min(255, ((color >> 16) And &HFF) + tone))
        Dim green As Integer = Math.Max(0, Math.Min(255, ((color >> 8) And &HFF) + tone * 4 \ 5))
        Dim blueOffset As Integer = If(tone < 0, -tone \ 5, tone \ 3)
        Dim blue As Integer = Math.Max(0, Math.Min(255, (color And &HFF) + blueOffset))
        Return &HFF000000 Or (red << 16) Or (green << 8) Or blue
    End Function

    ''' <summary>
    ''' Adds surface marks in the 128-unit frame. Sea gets 21 faint light streaks, sand gets 120
    ''' one-pixel specks with every third a highlight, and land gets 80 short rising strokes
    ''' with every third a shadow. Marks near the border are later cut by ApplyHexMask.
    ''' </summary>
    Private Shared Sub DrawTexture(g As Graphics, kind As TerrainKind)
        Dim random As New Random(42)
        If kind = TerrainKind.Sea Then
            Using weakLight As New SolidBrush(Color.FromArgb(50, 126, 187, 209))
                For n As Integer = 1 To 21
                    g.FillRectangle(weakLight, random.Next(128), random.Next(128), random.Next(3, 10), 1)
                Next
            End Using
        ElseIf kind = TerrainKind.Beach Then
            Using highlight As New SolidBrush(Color.FromArgb(95, 255, 234, 187)), shadow As New SolidBrush(Color.FromArgb(80, 148, 122, 83))
                For n As Integer = 1 To 120
                    g.FillRectangle(If(n Mod 3 = 0, highlight, shadow), random.Next(128), random.Next(128), random.Next(1, 4), 1)
                Next
            End Using
        Else
            Using lightGrain As New Pen(Color.FromArgb(65, 211, 224, 150)), shadowGrain As New Pen(Color.FromArgb(65, 24, 58, 41))
                For n As Integer = 1 To 80
                    Dim x As Integer = random.Next(128), y As Integer = random.Next(128)
                    g.DrawLine(If(n Mod 3 = 0, shadowGrain, lightGrain), x, y, x + random.Next(1, 5), y - 2)
                Next
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Clears the corners outside the hex row by row, then darkens the outline slightly.
    ''' Clearing needs SourceCopy, because a transparent brush under the default SourceOver
    ''' changes nothing; blending is switched back before the fold marks.
    ''' </summary>
    Private Shared Sub ApplyHexMask(g As Graphics, geometry As HexTileGeometry)
        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
        For y As Integer = 0 To geometry.Size - 1
            Dim inset = geometry.HorizontalInset(y)
            If inset > 0 Then
                g.FillRectangle(Brushes.Transparent, 0, y, inset, 1)
                g.FillRectangle(Brushes.Transparent, geometry.Size - inset, y, inset, 1)
            End If
        Next
        g.CompositingMode = Drawing2D.CompositingMode.SourceOver
        ' Softens the stair-stepped transition rows into the land mass.
        Using fold As New SolidBrush(Color.FromArgb(55, 8, 24, 25))
            ' Two-pixel marks step down the upper cap, two columns inward per row. Row 0 is
            ' drawn only once because its mirror lands on the same pixels: with HalfSize 64
            ' and Size 128, x is 63 and Size - x - 2 is also 63.
            For y As Integer = 0 To geometry.CapHeight - 1
                Dim x As Integer = geometry.HalfSize - 1 - 2 * y
                g.FillRectangle(fold, x, y, 2, 1)
                If y > 0 Then g.FillRectangle(fold, geometry.Size - x - 2, y, 2, 1)
            Next
            ' A one-pixel dark line runs down the left side only, over the rows between the
            ' caps.
            g.FillRectangle(fold, 0, geometry.CapHeight, 1, geometry.Size - 2 * geometry.CapHeight)
        End Using
    End Sub

    ''' <summary>
    ''' Overwrites outline pixels of the sea tile in place with nearby interior colour. In each
    ''' cap row, the two outermost visible pixels on each side take the colour two pixels
    ''' further in, sampled from row 2 for the first two rows. Column 0 takes column 1 over
    ''' exactly the rows where ApplyHexMask drew its left line.
    ''' </summary>
    Private Shared Sub RemoveSeaGrid(tile As Bitmap, geometry As HexTileGeometry)
        For y As Integer = 0 To geometry.CapHeight - 1
            Dim inset = geometry.HorizontalInset(y)
            Dim sampleY = Math.Max(2, y)
            ' The sample is capped at HalfSize - 1 so the narrow top rows never read across
            ' the centre line.
            Dim leftSample = Math.Min(geometry.HalfSize - 1, inset + 2)
            Dim left As Color = tile.GetPixel(leftSample, sampleY)
            Dim right As Color = tile.GetPixel(geometry.Size - 1 - leftSample, sampleY)
            For x As Integer = inset To Math.Min(geometry.HalfSize - 1, inset + 1)
                tile.SetPixel(x, y, left)
                tile.SetPixel(geometry.Size - 1 - x, y, right)
            Next
        Next

        For y As Integer = geometry.CapHeight To geometry.Size - geometry.CapHeight - 1
            tile.SetPixel(0, y, tile.GetPixel(1, y))
        Next
    End Sub

    ''' <summary>
    ''' Picks 8 representative colours from the sea tile's rim: 64 samples along each of the six
    ''' edges, pulled slightly inward by RimColor. Selection is greedy farthest-point: it starts
    ''' from the first sample, then each time takes the sample farthest in squared RGB distance
    ''' from every colour chosen so far, with ties keeping the lowest index. The sea bitmap is
    ''' indexed as 128 pixels wide.
    ''' </summary>
    Friend Shared Function SampleSeaColors(sea As Bitmap) As Color()
        Dim seaPixels As Integer() = ReadPixels(sea)
        Dim rim As Color() = New Color(6 * TreeWidth - 1) {}
        For edge As Integer = 0 To 5
            Dim cornerA As PointF = CliffCorners(edge), cornerB As PointF = CliffCorners((edge + 1) Mod 6)
            For sample As Integer = 0 To TreeWidth - 1
                Dim fraction As Double = (sample + 0.5) / TreeWidth
                rim(edge * TreeWidth + sample) = RimColor(
                    seaPixels,
                    cornerA.X + fraction * (cornerB.X - cornerA.X),
                    cornerA.Y + fraction * (cornerB.Y - cornerA.Y))
            Next
        Next
        ' Minimax selection avoids averaging the palette flat.
        Dim colors As Color() = New Color(SeaColorCount - 1) {}
        Dim squaredDistances As Integer() = New Integer(rim.Length - 1) {}
        For index As Integer = 0 To squaredDistances.Length - 1
            squaredDistances(index) = Integer.MaxValue
        Next
        Dim nextColor As Integer = 0
        For selected As Integer = 0 To colors.Length - 1
            colors(selected) = rim(nextColor)
            nextColor = 0
            For index As Integer = 0 To rim.Length - 1
                ' squaredDistances holds each sample's distance to its nearest chosen colour,
                ' and nextColor tracks the largest of these for the next pick.
                squaredDistances(index) = Math.Min(squaredDistances(index), ColorDistance(colors(selected), rim(index)))
                If squaredDistances(index) > squaredDistances(nextColor) Then nextColor = index
            Next
        Next
        Return colors
    End Function

    ''' <summary>
    ''' Pulls a point 3% toward the centre (64, 64) and reads the nearest pixel, so points on
    ''' the outline land inside the hex. Example: corner (128, 32) reads pixel (126, 33).
    ''' </summary>
    Private Shared Function RimColor(pixels As Integer(), x As Double, y As Double) As Color
        Dim sampleX As Integer = CInt(Math.Round((x - 64) * 0.97 + 64))
        Dim sampleY As Integer = CInt(Math.Round((y - 64) * 0.97 + 64))
        Return Color.FromArgb(pixels(sampleY * 128 + sampleX))
    End Function

    ''' <summary>
    ''' Squared RGB distance, at most 3 * 255² = 195075, which fits in an Integer.
    ''' </summary>
    Private Shared Function ColorDistance(a As Color, b As Color) As Integer
        Dim red As Integer = CInt(a.R) - b.R
        Dim green As Integer = CInt(a.G) - b.G
        Dim blue As Integer = CInt(a.B) - b.B
        Return red * red + green * green + blue * blue
    End Function

    ''' <summary>
    ''' Builds an encoded water map rather than a picture: each hex pixel has alpha 255, a water
    ''' palette column in red, and a wave phase 0..63 in green. With no edges set, a diagonal
    ''' wave picks open-water columns 1..15, fading to column 1 near the outline. Otherwise the
    ''' nearest marked edge within 27 pixels chooses the shore block of the closest entry in
    ''' colors, and the rippled distance from that edge chooses the column inside it. Pixels
    ''' farther than 27 from every marked edge stay transparent.
    ''' </summary>
    Friend Shared Function CreateWaterPattern(edges As Integer, sea As Bitmap, colors As Color()) As Bitmap
        Dim geometry As New HexTileGeometry(0)
        Dim pixels As Integer() = New Integer(geometry.Size * geometry.Size - 1) {}
        ' sea is read only when at least one edge is set.
        Dim seaPixels As Integer() = If(edges = 0, Nothing, ReadPixels(sea))

        For y As Integer = 0 To geometry.Size - 1
            Dim inset As Integer = geometry.HorizontalInset(y)
            For x As Integer = inset To geometry.Size - 1 - inset
                Dim px As Double = x + 0.5
                Dim py As Double = y + 0.5
                Dim lateral As Double = 2 * Math.PI * px / geometry.HalfSize
                Dim rowAngle As Double = 2 * Math.PI * py / geometry.RowStep

                Dim colorIndex As Integer
                Dim depthAlongWave As Double
                If edges = 0 Then
                    ' This is the distance to the hex outline. The vertical sides are px and
                    ' Size - px away, and the slanted caps lie on 2y = |x - HalfSize|, whose
                    ' point distance is (2y - |x - HalfSize|) / √5.
                    Dim shoreDistance As Double = Math.Min(Math.Min(px, geometry.Size - px), (2 * Math.Min(py, geometry.Size - py) - Math.Abs(px - geometry.HalfSize)) / Math.Sqrt(5))
                    Dim openAmount As Double = (0.5 + 0.5 * Math.Sin(2 * lateral - rowAngle)) * SmoothFraction(shoreDistance / 4)
                    colorIndex = 1 + CInt(Math.Round(openAmount * 14))
                    depthAlongWave = -4 * rowAngle - 0.64 * Math.Sin(lateral + rowAngle)
                Else
                    ' Starting at 27² means only edges closer than 27 pixels count.
                    Dim distanceSquared As Double = 729
                    Dim nearestColor As Color = Color.Empty
                    For corner As Integer = 0 To 5
                        If (edges And (1 << corner)) = 0 Then Continue For
                        Dim cornerA As PointF = CliffCorners(corner), cornerB As PointF = CliffCorners((corner + 1) Mod 6)
                        Dim dx As Double = cornerB.X - cornerA.X, dy As Double = cornerB.Y - cornerA.Y
                        Dim fraction As Double = Math.Max(0, Math.Min(1, ((px - cornerA.X) * dx + (py - cornerA.Y) * dy) / (dx * dx + dy * dy)))
                        Dim nearestX As Double = cornerA.X + fraction * dx
                        Dim nearestY As Double = cornerA.Y + fraction * dy
                        Dim x2 As Double = px - nearestX
                        Dim y2 As Double = py - nearestY
                        Dim d2 As Double = x2 * x2 + y2 * y2
                        If d2 >= distanceSquared Then Continue For
                        distanceSquared = d2
                        ' The nearest edge point is shifted by Size - A - B onto the matching
                        ' point of the opposite edge. Example with Size 128: edge 0, A = (64,
                        ' 0) and B = (128, 32), with nearest point (96, 16) gives (32, 112),
                        ' the middle of edge 3, where RimColor reads the sea colour.
                        nearestColor = RimColor(seaPixels, nearestX - cornerA.X - cornerB.X + geometry.Size, nearestY - cornerA.Y - cornerB.Y + geometry.Size)
                    Next
                    If nearestColor.IsEmpty Then Continue For

                    colorIndex = 0
                    Dim bestDistance As Integer = Integer.MaxValue
                    For index As Integer = 0 To colors.Length - 1
                        Dim distance As Integer = ColorDistance(nearestColor, colors(index))
                        If distance < bestDistance Then
                            bestDistance = distance
                            colorIndex = index
                        End If
                    Next
                    Dim distanceFromShore As Double = Math.Sqrt(distanceSquared)
                    Dim waterwork As Double = 3.4 * Math.Cos(lateral - 2 * rowAngle) +
                                              1.9 * Math.Sin(3 * lateral + rowAngle) +
                                              0.9 * Math.Sin(7 * lateral - 3 * rowAngle)
                    ' The ripple wobbles the distance but is damped to nothing at the edge and
                    ' again toward 27 pixels.
                    distanceFromShore -= waterwork * SmoothFraction(distanceFromShore / 6) * SmoothFraction((27 - distanceFromShore) / 8)
                    ' Shore columns are laid out as FirstShoreColumn + colour block * 28 +
                    ' distance. Example: colour 2 at rounded distance 5 gives 32 + 56 + 5 =
                    ' 93.
                    colorIndex = FirstShoreColumn + colorIndex * ShoreDistanceCount + CInt(Math.Round(distanceFromShore))
                    depthAlongWave = 1.05 * Math.Sin(lateral + rowAngle) + 0.48 * Math.Cos(2 * rowAngle - lateral) +
                                     0.32 * Math.Sin(4 * lateral + rowAngle)
                End If
                ' The phase is mapped to 64 steps per full cycle and wrapped with And 63,
                ' which also wraps negatives: -1 becomes 63.
                Dim depthOffset As Integer = CInt(Math.Round(depthAlongWave * 64 / (2 * Math.PI))) And 63
                pixels(y * geometry.Size + x) = &HFF000000 Or (colorIndex << 16) Or (depthOffset << 8)
            Next
        Next

        Return WritePixels(geometry.Size, geometry.Size, pixels)
    End Function

    ''' <summary>
    ''' Builds an encoded surf overlay for edge code \ 4 in profile code mod 4, where the
    ''' profile shifts the wave phase; code 9 means edge 2, profile 1. Between the edge's
    ''' corners, a band from just outside the edge to about 21 units in, bent by a swell, is
    ''' marked. Each marked pixel gets a foam column 16..31 in red, chosen by strength, and in
    ''' green a phase 0..63 that drifts with depth.
    ''' </summary>
    Friend Shared Function CreateCoastWash(code As Integer) As Bitmap
        Dim edge As Integer = code \ 4, profile As Integer = code Mod 4
        Dim cornerA As PointF = CliffCorners(edge), cornerB As PointF = CliffCorners((edge + 1) Mod 6)
        Dim dx As Single = cornerB.X - cornerA.X, dy As Single = cornerB.Y - cornerA.Y
        Dim length As Double = Math.Sqrt(CDbl(dx * dx + dy * dy))
        Dim pixels As Integer() = New Integer(128 * 128 - 1) {}
        Dim geometry As New HexTileGeometry(0)
        Dim phase As Double = profile * 1.8 + edge * 0.75

        For y As Integer = 0 To 127
            Dim inset As Integer = geometry.HorizontalInset(y)
            For x As Integer = inset To 127 - geometry.HorizontalInset(y)
                Dim px As Double = x + 0.5 - cornerA.X, py As Double = y + 0.5 - cornerA.Y
                Dim along As Double = (px * dx + py * dy) / (length * length)
                ' along runs from 0 at corner A to 1 at corner B, and pixels beyond either end
                ' are left empty.
                If along <= 0 OrElse along >= 1 Then Continue For
                Dim swell As Double = Math.Sin(along * Math.PI) * (5.5 * Math.Sin(along * 8 + phase) + 3.1 * Math.Sin(along * 19 - phase))
                Dim depth As Double = (dx * py - dy * px) / length + swell
                ' depth is the signed distance from the edge, positive toward the tile centre.
                ' Strength is zero at depth -2 or less and at 21 or more, and full from depth
                ' 4 to 8.
                Dim strength As Double = SmoothFraction((21 - depth) / 13) * SmoothFraction((depth + 2) / 6)
                ' Strength also fades in over the first and last 1/14 of the edge length.
                strength = strength * SmoothFraction(Math.Min(along, 1 - along) * 14)
                strength = strength * (0.56 + 0.26 * Math.Sin(along * 23 + phase) + 0.18 * Math.Sin(along * 63 - depth * 0.31))
                ' Pixels weaker than 0.04 are left transparent.
                If strength < 0.04 Then Continue For
                ' 16 + round(15 * strength) always lands in the foam columns 16..31 of the
                ' water palette.
                Dim brightness As Integer = 16 + CInt(Math.Round(15 * strength))
                Dim drift As Integer = CInt(Math.Round((depth * 0.47 + 0.85 * Math.Sin(along * 15 + phase) + phase) * 64 / (2 * Math.PI))) And 63
                pixels(y * 128 + x) = &HFF000000 Or (brightness << 16) Or (drift << 8)
            Next
        Next
        Return WritePixels(128, 128, pixels)
    End Function

    ''' <summary>
    ''' Builds the 256 x 64 palette that the codes of CreateWaterPattern and CreateCoastWash
    ''' index: each row is one of 64 wave phases and each column one code. Columns 1..15 hold
    ''' translucent open-water glints and 16..31 foam of rising strength; column 0 stays
    ''' transparent. From 32 on there are 28 distance steps for each sea colour, mixing deep,
    ''' shallow, foam and wet-sand colours. The pixels are premultiplied.
    ''' </summary>
    Friend Shared Function CreateWaterPalette(colors As Color()) As Bitmap
        Dim pixels As Integer() = New Integer(64 * 256 - 1) {}
        For column As Integer = 0 To 63
            Dim phase As Double = 2 * Math.PI * column / 64
            Dim crest As Double = Math.Cos(phase)
            For offset As Integer = 1 To 15
                Dim distance As Double = (offset - 1) / 14
                Dim peak As Double = Math.Max(0.0, (crest - 0.66) / 0.34)
                ' At the crest row (phase 0), column 15 gets alpha 8 + 1 * (8 + 48 + 7) = 71;
                ' at the trough row it gets 9.
                Dim alpha As Integer = CInt(Math.Round(8 + distance * (8 + 48 * peak + 7 * crest)))
                pixels(column * 256 + offset) = Premultiplied(Color.FromArgb(alpha, 114, 188, 200))
            Next
            For foam As Integer = FirstFoamColumn To 31
                Dim amount As Double = (foam - FirstFoamColumn + 1) / 16
                ' Foam peaks sharply at the crest and adds a weaker bump at the trough; column
                ' 31 gets alpha round(104 * wave).
                Dim wave As Double = Math.Pow(Math.Max(0, Math.Cos(phase)), 5) + 0.24 * Math.Pow(Math.Max(0, -Math.Cos(phase)), 8)
                pixels(column * 256 + foam) = Premultiplied(Color.FromArgb(CInt(Math.Round(104 * amount * wave)), 197, 220, 207))
            Next
            ' bank stays within 11.8 ± 3.45 and moves with the phase. The shallow colour is
            ' reached fully at distance bank, and the foam ridge sits just inside it.
            Dim bank As Double = 11.8 + 2.8 * Math.Sin(phase) + 0.65 * Math.Sin(2 * phase + 0.4)
            For colorIndex As Integer = 0 To colors.Length - 1
                For distance As Integer = 0 To ShoreDistanceCount - 1
                    ' Water covers fully up to distance bank - 4 and is gone by bank + 6,
                    ' while wet sand, at most 0.31, appears only where the water thins. Alpha
                    ' is their sum, and WashChannel weights the colours the same way, so the
                    ' pixel stays premultiplied.
                    Dim water As Double = SmoothFraction((bank + 6 - distance) / 10)
                    Dim wetSand As Double = 0.31 * SmoothFraction((24 - distance) / 13) * (1 - water)
                    Dim shallow As Double = SmoothFraction(distance / bank)
                    ' The foam ridge peaks at distance bank - 1.7, reaches 2.2 steps to either
                    ' side, and is brighter at the crest.
                    Dim foam As Double = Math.Max(0, 1 - Math.Abs(distance - bank + 1.7) / 2.2) * (0.25 + 0.14 * crest)
                    Dim red As Integer = WashChannel(colors(colorIndex).R, 114, 96, 230, 102, shallow, foam, water, wetSand)
                    Dim green As Integer = WashChannel(colors(colorIndex).G, 188, 159, 238, 129, shallow, foam, water, wetSand)
                    Dim blue As Integer = WashChannel(colors(colorIndex).B, 200, 164, 222, 126, shallow, foam, water, wetSand)
                    ' This is the same column layout that CreateWaterPattern encodes: 32 +
                    ' colour * 28 + distance.
                    Dim paletteColumn As Integer = FirstShoreColumn + colorIndex * ShoreDistanceCount + distance
                    pixels(column * 256 + paletteColumn) = CInt(Math.Round(255 * (water + wetSand))) << 24 Or (red << 16) Or (green << 8) Or blue
                Next
            Next
        Next
        Return WritePixels(256, TreeWidth, pixels)
    End Function

    ''' <summary>
    ''' Clamped smoothstep: 0 at or below 0, 1 at or above 1, and 3t² - 2t³ in between. Example:
    ''' 0.25 gives 0.15625.
    ''' </summary>
    Private Shared Function SmoothFraction(value As Double) As Double
        Dim clamped As Double = Math.Max(0, Math.Min(1, value))
        Return clamped * clamped * (3 - 2 * clamped)
    End Function

    ''' <summary>
    ''' Mixes one channel. The deep colour moves 8/255 of the way toward glint, then toward
    ''' shallow by shallowness and toward crest by foam. The result is weighted by water, and
    ''' wetSand weighted by wet is added.
    ''' </summary>
    Private Shared Function WashChannel(deep As Double, glint As Integer, shallow As Integer, crest As Integer, wetSand As Integer,
                                        shallowness As Double, foam As Double, water As Double, wet As Double) As Integer
        deep += (glint - deep) * 8 / 255
        Dim swash As Double = deep + CDbl(shallow - deep) * shallowness
        Return CInt(Math.Round((swash + CDbl(crest - swash) * foam) * water + CDbl(wetSand) * wet))
    End Function
End Class
