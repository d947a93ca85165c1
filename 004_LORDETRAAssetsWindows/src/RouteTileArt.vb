' Builds 128×128 hexagonal terrain tiles pixel by pixel from distances to edge "spokes". Paint
' unpacks a tile code into a kind, a river mask and a road mask. It layers bank, sand and water by
' distance to the river spokes, then lays dirt by distance to the road spokes. It writes the
' result in one block copy and then stamps grass tufts from a seeded random generator.
' PaintEstuary either calls back into Paint with a mouth edge, or paints fading water fans inward
' from masked edges over the base sand sprite. SpokeDistance drives rivers, roads, tuft placement
' and the mouth bend, and dx/dy, indexed by edge 0 to 5, are the only shared state.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports LORDETRA.Terrain

''' <summary>
''' The geometric half of terrain art: the modern source's flat inks, hard hex silhouette, river
''' bank tufts and a flat terminal river fan, with one rule added — only what connects to the
''' neighborhood extends past it, so a tile open at an edge meets the next tile with nothing between.
''' </summary>
Friend Module RouteTileArt
    ''' <summary>Screen direction of each hex edge (edge widths lead by 48, publish order), to
    ''' steer a stream at the mouth tile into the shared river mouth.</summary>
    Private ReadOnly dx() As Integer = {32, 64, 32, -32, -64, -32}
    ''' <summary>
    ''' With y growing downward, edge 0 points up-right, 1 right and 2 down-right, and 3 to 5 mirror
    ''' them. The slanted vectors are about 57.7 long and the horizontal ones 64.
    ''' </summary>
    Private ReadOnly dy() As Integer = {-48, 0, 48, 48, 0, -48}

    ''' <summary>The dirt shared by roads and trails, reduced to its silhouette: along each connected
    ''' edge a carved band with its tread, and at a three-branch meeting a hub under one skirt.
    ''' <paramref name="mouth"/> bends the river of the tile toward that edge.</summary>
    Friend Function Paint(code As Integer, sprite As Func(Of Integer, Bitmap), Optional mouth As Integer = -1) As Bitmap
        ' The low six bits are the road edges, the next six the river edges, and the rest the kind
        ' offset by 6. For example, code 320 gives roads 0, rivers 5 (edges 0 and 2) and the enum
        ' value 6.
        Dim kind As TerrainKind = CType((6 + (code >> 12)), TerrainKind)
        Dim rivers As Integer = (code >> 6) And 63
        Dim roads As Integer = code And 63
        ' Three or more road edges count as a junction, which makes DirtSurface fade the tread in
        ' away from the hub.
        Dim junction As Boolean = Enumerable.Range(0, 6).Count(Function(edge) (roads And (1 << edge)) <> 0) >= 3
        ' On Dirt tiles the two low river bits become a variant from 0 to 3. It bends the road
        ' spokes, offsets the dirt texture and reseeds the tufts. Other kinds use 0.
        Dim flow As Integer = If(kind = TerrainKind.Road, rivers And 3, 0)
        Dim g As New HexTileGeometry(0)
        ' The sand under the water comes from the base tileset's brim sprite.
        Dim mouthBand() As Integer = If(TerrainArt.RiverChannel(kind),
            TerrainTileBuilder.ReadPixels(sprite(TerrainArt.TileSprite(0, TerrainKind.Beach))), Nothing)
        ' The array starts zero-filled, so every pixel left unpainted, including those outside
        ' each row's hex span, stays fully transparent.
        Dim band((128 * 128) - 1) As Integer
        ' SpokeDistance writes this through ByRef on each road pixel, and it is read right after:
        ' the distance along the nearest road spoke.
        Dim along As Double

        For yy As Integer = 0 To 127
            ' The inset trims each row to the hex silhouette, so only columns cx0 through 127 −
            ' cx0 are ever painted.
            Dim cx0 As Integer = g.HorizontalInset(yy)
            For xx As Integer = cx0 To 127 - cx0
                Dim cx As Double = xx - 63.5
                Dim cy As Double = yy - 63.5
                ' Both operands are non-negative, so Mod yields 0 to 16 and grain is a fixed
                ' per-pixel jitter from −8 to +8.
                Dim grain As Integer = (xx * 59 + yy * 83 + (xx Xor yy) * 13) Mod 17 - 8
                Dim ink As Color = Color.Transparent

                ' 1000 keeps non-river tiles beyond every bank threshold tested below.
                Dim bank As Double = 1000
                If TerrainArt.RiverChannel(kind) Then
                    ' A stream at the registration's mouth tile bends toward the mouth instead of
                    ' crossing the hex straight.
                    bank = RiverDistance(xx, yy, rivers, mouth)

                    ' The waterway, as the base painter does: grass bank beyond, sand bed, then
                    ' water over sand — never an outline or a raised edge.
                    If bank < 34 Then
                        ' Later tests overwrite earlier ink. A bank distance of 32 stays grass, 30
                        ' becomes sand, and 28 becomes water.
                        ink = Color.FromArgb(97 + grain, 99 + grain, 65 + grain)
                        If bank < 31 Then
                            ink = Color.FromArgb(155 + grain, 152 + grain, 101 + grain)
                        End If
                        If bank < 29 Then
                            ' mouthBand is read only here, inside the same RiverChannel test that
                            ' loaded it.
                            ink = RiverWater(xx, yy, bank, Color.FromArgb(mouthBand(yy * 128 + xx)))
                        End If
                    End If
                End If

                ' A coast carries the same ruts as the road.
                If TerrainArt.CarriesRoad(kind) OrElse kind = TerrainKind.DestroyedBridge Then
                    ' River tiles pass −1 so their roads run straight, while other kinds bend by
                    ' the variant.
                    Dim across As Double = SpokeDistance(cx, cy, roads, along, If(TerrainArt.RiverChannel(kind), -1, flow))
                    Dim intoBank As Boolean = TerrainArt.RiverChannel(kind) AndAlso bank < 34
                    ' At the coastal verge the road gives way to the surf.
                    Dim beyondSurf As Boolean = kind = TerrainKind.DestroyedBridge AndAlso bank < 25 AndAlso
                                                Math.Abs(cx) + Math.Abs(cy) < 44 + grain * 0.28
                    ' A road narrows from 16 to 11 where it enters a river bank, and pixels judged
                    ' beyond the surf keep the ink already chosen.
                    If across < If(intoBank, 11, 16) AndAlso Not beyondSurf Then
                        If intoBank Then
                            ' The road continues through the floodplain as cobbled dirt, carved
                            ' to a scrape at its waterside edge.
                            Dim rut As Boolean = CInt(Math.Floor(along)) Mod 7 = 0
                            ' The outer band past 8.2, and every unit where the floored distance
                            ' along is a multiple of 7, take the dark rut colour.
                            ink = If(across > 8.2 OrElse rut,
                                     Color.FromArgb(66, 51, 40),
                                     Color.FromArgb(164 + grain, 122 + grain, 75 + grain))
                            ' A light scrape strip between 8.5 and 10 is laid over the dark outer
                            ' band.
                            If across > 8.5 AndAlso across < 10 Then
                                ink = Color.FromArgb(202, 165, 96)
                            End If
                        Else
                            ' The surface blends like the base dirt, boundary to boundary.
                            Dim surface As Color = DirtSurface(xx + flow * 19, yy + flow * 13, across, along, junction)
                            ' A transparent surface leaves the bank ink chosen above in place.
                            If surface.A > 0 Then ink = surface
                        End If
                    End If
                End If

                If ink.A = 255 Then
                    band(yy * 128 + xx) = ink.ToArgb()
                ElseIf ink.A > 0 Then
                    ' The bitmap is premultiplied, so each channel is scaled by alpha. For
                    ' example, A 128 and R 200 store R as 200·128\255 = 100.
                    band(yy * 128 + xx) = Color.FromArgb(CInt(ink.A), CInt(ink.R) * ink.A \ 255,
                                                         CInt(ink.G) * ink.A \ 255, CInt(ink.B) * ink.A \ 255).ToArgb()
                End If
            Next
        Next

        Dim image As New Bitmap(128, 128, PixelFormat.Format32bppPArgb)
        Dim data = image.LockBits(New Rectangle(0, 0, 128, 128), ImageLockMode.WriteOnly, image.PixelFormat)
        Try
            ' A 128-pixel row of 4-byte pixels exactly fills the 512-byte stride, so the flat
            ' row-major array maps straight onto the bitmap.
            Marshal.Copy(band, 0, data.Scan0, band.Length)
        Finally
            image.UnlockBits(data)
        End Try
        ' Tufts are drawn after the copy, so GDI+ composites them over the painted ground.
        PaintBankTufts(image, kind, rivers, roads, mouth, flow, sprite)
        Return image
    End Function

    ''' <summary>The open river: the flat sand bed, the lighter shallows skinning its banks, the
    ''' water deepening toward the middle of the channel.</summary>
    Private Function RiverWater(x As Integer, y As Integer, distance As Double, sand As Color) As Color
        ' depth runs from 0 on the spoke to 1 at distance 29. The last argument therefore goes
        ' from 0.17 to 0.60, and it is about 0.28 at distance 14.5.
        Dim depth As Double = Math.Min(1, Math.Max(0, distance / 29))
        ' tone stays within −3 to 3, a ripple that varies mostly from row to row.
        Dim tone As Integer = CInt(3 * Math.Sin(y * 0.92 + 1.4 * Math.Sin(x * 0.11)))
        Dim water As Color = Color.FromArgb(33 + tone, 106 + tone, 139 + tone)
        Return TerrainTileBuilder.WaterOverSand(x, y, water, sand, 0.17 + 0.43 * depth ^ 2)
    End Function

    ''' <summary>The river's distance as the base painter computes it, with a gentle waver; a mouth
    ''' tile pulls the river toward its mouth edge.</summary>
    Private Function RiverDistance(x As Integer, y As Integer, rivers As Integer, mouth As Integer) As Double
        Dim across As Double
        Dim cx As Double = x - 63.5
        Dim cy As Double = y - 63.5
        ' The sine adds a waver of at most ±2 to the straight spoke distance.
        Dim distance As Double = SpokeDistance(cx, cy, rivers, across) + 2 * Math.Sin(x * 0.09 + y * 0.07)
        If mouth >= 0 Then
            ' t projects the pixel onto the mouth edge vector: 0 at the center and 1 at the
            ' vector's end, with the far side clamped to 0. For mouth 1 (64, 0), an x offset of 32
            ' gives t 0.5 and lowers the distance by 2.25. At the edge it lowers it by 9, which
            ' widens every band there.
            Dim t As Double = (cx * dx(mouth) + cy * dy(mouth)) / (dx(mouth) ^ 2 + dy(mouth) ^ 2)
            distance -= 9 * Math.Max(0, Math.Min(1, t)) ^ 2
        End If
        Return distance
    End Function

    ''' <summary>Every water and coast bank tile blends in with the base tileset's gravel/grass tufts.</summary>
    Private Sub PaintBankTufts(image As Bitmap, kind As TerrainKind, rivers As Integer, roads As Integer,
                               mouth As Integer, variation As Integer, sprite As Func(Of Integer, Bitmap))
        ' The seed depends only on the masks, mouth and variant, so the same tile always gets the
        ' same tufts.
        Dim rng As New Random(1883 + 41 * rivers + 191 * roads + 73 * (mouth + 1) + 19 * variation)
        Dim g As New HexTileGeometry(0)
        Dim placed As New List(Of Point)()
        Using canvas = Graphics.FromImage(image)
            canvas.InterpolationMode = InterpolationMode.NearestNeighbor
            canvas.PixelOffsetMode = PixelOffsetMode.Half
            For attempt As Integer = 1 To 240
                Dim x As Integer = rng.Next(7, 121)
                Dim y As Integer = rng.Next(9, 125)
                ' The straight footprint at this altitude and the one above it (the wedge allowance).
                Dim span As Integer = Math.Max(g.HorizontalInset(y - 8), g.HorizontalInset(y)) + 7
                If x < span OrElse x >= 128 - span Then
                    Continue For
                End If
                Dim bank As Double =
                    If(TerrainArt.RiverChannel(kind), RiverDistance(x, y, rivers, mouth), 999)
                Dim across As Double =
                    If(TerrainArt.CarriesRoad(kind) OrElse kind = TerrainKind.DestroyedBridge,
                       SpokeDistance(x - 63.5, y - 63.5, roads, Nothing, If(TerrainArt.RiverChannel(kind), -1, variation)), 999)
                ' A candidate is rejected if it sits on the road (under 11), in sand or water
                ' (under 30), far from both bank and road edge, or within 9 by 6 of another tuft.
                ' On non-river tiles bank is 999, so tufts only line road edges between 11 and 14.
                If across < 11 OrElse bank < 30 OrElse (bank > 34 AndAlso across > 14) OrElse
                   placed.Any(Function(p) Math.Abs(p.X - x) < 9 AndAlso Math.Abs(p.Y - y) < 6) Then
                    Continue For
                End If
                ' Sizes run from 8 to 14 wide and 5 to 9 tall, with the base 2 pixels below y.
                Dim size As Integer = rng.Next(8, 15)
                Dim height As Integer = size * 2 \ 3
                canvas.DrawImage(sprite(TerrainArt.FirstGrassTuft + rng.Next(4)),
                                 New Rectangle(x - size \ 2, y - height + 2, size, height))
                placed.Add(New Point(x, y))
                ' This places at most 11 tufts from at most 240 tries, and fewer when most tries
                ' are rejected.
                If placed.Count = 11 Then
                    Exit For
                End If
            Next
        End Using
    End Sub

    ''' <summary>A dirt footprint's living surface: the cobbled dirt covering everything within the
    ''' boundary, the tread it bears, and bedrock showing through the worn flank of the band — never
    ''' an outline.</summary>
    Private Function DirtSurface(x As Integer, y As Integer, across As Double, along As Double,
                                 junction As Boolean) As Color
        Dim grain As Double = GrainAt(x, y)
        Dim patches As Double = GrainAt(x \ 3, y \ 3)
        Dim preferred As Double = Math.Sin(x * Math.PI / 16 + 0.8 * Math.Sin(y * Math.PI / 12)) * 0.65 +
                                  Math.Cos(y * Math.PI / 12) * 0.4
        ' The edge sits near 11.4 with wobble, and coverage ramps over 2.8 units. At across 10
        ' with zero noise, coverage is (11.4 − 10)/2.8 = 0.5.
        Dim boundary As Double = 11.4 + preferred + patches * 0.8
        Dim coverage As Double = Math.Max(0, Math.Min(1, (boundary - across + 1.7 * grain) / 2.8))
        If coverage <= 0 Then
            Return Color.Transparent
        End If
        ' At a junction the tread fades in along each arm.
        Dim across0 As Double = Math.Abs(across - (5.35 + 0.65 * preferred))
        Dim tread As Double = Math.Max(0, 1 - across0 / 2.4)
        If junction Then
            ' At a junction the tread is zero at the hub and full 14 pixels along each arm.
            tread *= Math.Min(1, along / 14)
        End If
        ' Toward the band's edge the ground lightens.
        Dim fresh As Double = Math.Max(0, Math.Min(1, (across - 7.2) / 3.6))
        ' fresh ramps from 0 at 7.2 to 1 at 10.8, and together with the tread it can lower value
        ' by up to 53.
        Dim value As Integer = CInt(grain * 8 + patches * 8 + preferred * 6 - 35 * tread - 18 * fresh)
        ' The rut running down the road's line.
        If across0 < 1.6 AndAlso CInt(along + 3 * preferred) Mod 9 < 2 Then
            value -= 9
        End If
        ' Bedrock showing through the road's worn flank, high-terrain style.
        If grain > 0.83 AndAlso (across > 7 OrElse patches > 0.3) Then
            value += 24
        End If
        ' Alpha comes from coverage, and blue follows the value at 0.86 strength.
        Return Color.FromArgb(CInt(255 * coverage), 151 + value, 118 + value, 83 + CInt(value * 0.86))
    End Function

    ''' <summary>The dirt's grain: a hash of the cell, in [-1, 1].</summary>
    Private Function GrainAt(x As Integer, y As Integer) As Double
        ' Masking with &H7FFFFFFF keeps the intermediates non-negative, so the final byte of 0 to
        ' 255 maps onto −1 to 1.
        Dim seed As Long = ((x + 11) * 374761L + (y + 31) * 668269L) And &H7FFFFFFFL
        Dim hash As Long = ((seed Xor (seed >> 11)) * 1274126177L) And &H7FFFFFFFL
        Return ((hash Xor (hash >> 13)) And 255) / 127.5 - 1
    End Function

    ''' <summary>Below the first strip id, a river tile steered at its mouth edge; from there on, a
    ''' fan of water spreading inward from each edge in the strip's mask over the base sand.</summary>
    Friend Function PaintEstuary(id As Integer, sprite As Func(Of Integer, Bitmap)) As Bitmap
        ' The 384 ids below the strip start are 6 mouth edges × 64 river masks.
        If id < TerrainArt.FirstMouthPlume Then
            Dim options As Integer = id - TerrainArt.FirstEstuary
            Dim connectivity As Integer = options \ 64
            ' For example, options 129 gives connectivity 2 and low bits 1. That makes river mask
            ' 5, code 320 and mouth edge 2, and the mouth edge is always added to the river mask.
            Return Paint(((options And 63) Or (1 << connectivity)) << 6, sprite, connectivity)
        End If

        Dim land() As Integer = TerrainTileBuilder.ReadPixels(sprite(TerrainArt.TileSprite(0, TerrainKind.Beach)))
        Dim strip As Integer = id - TerrainArt.FirstMouthPlume
        Dim image As New Bitmap(128, 128, PixelFormat.Format32bppArgb)
        Dim g As New HexTileGeometry(0)
        For edge = 0 To 5
            If (strip And (1 << edge)) <> 0 Then
                ' best is the edge vector's length, and (px, py) is the unit vector pointing from
                ' the edge back toward the center.
                Dim best As Double = Math.Sqrt(dx(edge) ^ 2 + dy(edge) ^ 2)
                Dim px As Double = (-dx(edge)) / best
                Dim py As Double = (-dy(edge)) / best
                For yy As Integer = 0 To 127
                    Dim cx0 As Integer = g.HorizontalInset(yy)
                    For xx As Integer = cx0 To 127 - cx0
                        ' Coordinates are taken relative to the edge point, so along measures how
                        ' far inward the pixel lies.
                        Dim x As Double = xx - 63.5 - dx(edge)
                        Dim y As Double = yy - 63.5 - dy(edge)
                        Dim along As Double = Math.Max(0, x * px + y * py)
                        If along > 85 Then
                            Continue For
                        End If
                        Dim across As Double = Math.Abs(x * py - y * px + 2 * Math.Sin(xx * 0.09 + yy * 0.07))
                        Dim halfWidth As Double = 38 + along * 0.23
                        ' The fade term makes coverage drop to about 0.35 at along 42.5 and to
                        ' zero at 85. At along 0 and across 0, the ramp is 41/3, clamped to 1.
                        Dim coverage As Double = Math.Min(1, Math.Max(0, (halfWidth + 3 - across) /
                                                              (3 + along * 0.22))) * (1 - along / 85) ^ 1.5
                        If coverage <= 0 Then
                            Continue For
                        End If
                        ' The inner 9 pixels of the fan all use water distance 0.
                        Dim water As Color = RiverWater(xx, yy, Math.Max(0, across - 9),
                                                        Color.FromArgb(land(yy * 128 + xx)))
                        Dim faded As Color = Color.FromArgb(CInt(coverage * 255), water)
                        ' SetPixel replaces rather than blends, so where two fans overlap the
                        ' later edge wins.
                        image.SetPixel(xx, yy, faded)
                    Next
                Next
            End If
        Next
        Return image
    End Function

    ''' <summary>The screen distance from the pixel to the nearest spoke of the mask's edge
    ''' directions, beside the distance along that spoke.</summary>
    Private Function SpokeDistance(x As Double, y As Double, mask As Integer, ByRef along As Double,
                                   Optional roadBend As Integer = -1) As Double
        ' Starting from the squared distance to the center means an empty mask returns plain
        ' center distance with along 0.
        Dim best As Double = x * x + y * y
        along = 0
        For edge = 0 To 5
            If (mask And (1 << edge)) <> 0 Then
                Dim ax As Integer = dx(edge)
                Dim ay As Integer = dy(edge)
                Dim axay As Integer = ax * ax + ay * ay
                ' m is clamped to 1.6, so each spoke runs 60% past its edge vector and bands reach
                ' the tile border at full width.
                Dim m As Double = Math.Max(0, Math.Min(1.6, (x * ax + y * ay) / axay))
                Dim deltaX As Double = x - m * ax
                Dim deltaY As Double = y - m * ay
                If roadBend >= 0 AndAlso m < 1 Then
                    ' The two low bits of roadBend push the inner part of the spoke sideways.
                    Dim relaxation As Double = 1 - m * m * (3 - 2 * m)
                    deltaX -= If((roadBend And 1) = 0, -1.7, 2.2) * relaxation
                    deltaY -= If((roadBend And 2) = 0, 2.1, -2.5) * relaxation
                End If
                Dim candidate As Double = deltaX * deltaX + deltaY * deltaY
                If candidate < best Then
                    best = candidate
                    ' along is in pixels: m times the spoke's length.
                    along = m * Math.Sqrt(axay)
                End If
            End If
        Next
        Return Math.Sqrt(best)
    End Function
End Module
