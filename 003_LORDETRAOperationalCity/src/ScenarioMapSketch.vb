' Draws a generated scenario from a ProceduralPreview as a flat, printed-style chart. The
' constructor walks every cell once to fetch a sea depth table and to collect cliff edges and
' route sprites, so Draw only repeats per-row terrain reads. Draw fits the offset hex grid into a
' rectangle and paints each row as runs of matching cells. It then layers cliffs, routes,
' objective flags and the two camps in that order, so later marks sit on top.
Imports System.Drawing
Imports LORDETRA.Core
Imports LORDETRA.Terrain

''' <summary>Draws a generated scenario as a flat chart.</summary>
Friend NotInheritable Class ScenarioMapSketch
    ''' <summary>
    ''' Indexed (x, y) over the whole map. Draw uses it to split runs and negates it for sea
    ''' cells to set their shade.
    ''' </summary>
    Private ReadOnly chartDepths As SByte(,)
    Private ReadOnly scenario As ProceduralPreview
    ''' <summary>
    ''' Each item is a cell and the nonzero sprite id that HexMapView.RouteArtwork returned for
    ''' it.
    ''' </summary>
    Private ReadOnly sketchRoutes As New List(Of ValueTuple(Of Point, Integer))
    ''' <summary>
    ''' Each item is a cell and an edge number 0 to 5, read by Draw through the corner tables.
    ''' </summary>
    Private ReadOnly sketchCliffs As New List(Of ValueTuple(Of Point, Integer))
    Friend ReadOnly Property HasCliffs As Boolean
        Get
            Return sketchCliffs.Count > 0
        End Get
    End Property
    Private Shared ReadOnly paper As Color = Color.FromArgb(242, 230, 202)
    Private Shared ReadOnly ink As Color = Color.FromArgb(37, 55, 57)
    Private Shared ReadOnly seaInk As Color = Color.FromArgb(91, 151, 167)
    Private Shared ReadOnly forestInk As Color = Color.FromArgb(74, 119, 85)
    Private Shared ReadOnly plainInk As Color = Color.FromArgb(168, 185, 131)
    Private Shared ReadOnly beachInk As Color = Color.FromArgb(224, 202, 149)

    Friend Sub New(scenario As ProceduralPreview)
        Me.scenario = scenario
        Dim size = scenario.MapSize
        chartDepths = SeaDepthChart.Build(size.Width, size.Height, AddressOf scenario.TerrainAt)
        For y = 0 To size.Height - 1
            For x = 0 To size.Width - 1
                Dim kind = scenario.TerrainAt(x, y), elevation = scenario.ElevationAt(x, y)
                ' A cliff is recorded for each edge whose neighbour inside the map sits at
                ' least 2 levels lower. An elevation 4 cell beside a 2 gets one, but beside a
                ' 3 it does not. Edges leading off the map are skipped.
                If elevation >= 2 Then
                    For edge = 0 To 5
                        Dim rim = TerrainArt.NeighborAcrossEdge(x, y, edge)
                        If rim.X >= 0 AndAlso rim.X < size.Width AndAlso rim.Y >= 0 AndAlso
                           rim.Y < size.Height AndAlso elevation - scenario.ElevationAt(rim.X, rim.Y) >= 2 Then
                            sketchCliffs.Add(New ValueTuple(Of Point, Integer)(New Point(x, y), edge))
                        End If
                    Next
                End If
                ' Relies on TerrainKind order: only kinds from LightWoods upward, plus Sea,
                ' can carry route art.
                If (kind >= TerrainKind.River OrElse kind = TerrainKind.Sea) Then
                    Dim routeArtwork = HexMapView.RouteArtwork(x, y, kind, size.Width, size.Height,
                                                               AddressOf scenario.TerrainAt,
                                                               scenario.RoadMask(x, y))
                    If routeArtwork <> 0 Then sketchRoutes.Add(New ValueTuple(Of Point, Integer)(New Point(x, y), routeArtwork))
                End If
            Next
        Next
    End Sub

    Friend Shared Function TerrainInk(kind As TerrainKind) As Color
        Select Case kind
            Case TerrainKind.Sea : Return seaInk
            Case TerrainKind.Forest : Return forestInk
            ' Draw calls TerrainInk only for kinds below LightWoods in enum order and paints
            ' the rest with plainInk.
            Case TerrainKind.River, TerrainKind.River : Return Color.FromArgb(55, 122, 157)
            Case TerrainKind.Road : Return Color.FromArgb(188, 151, 99)
            Case TerrainKind.Bridge : Return Color.FromArgb(108, 74, 48)
            Case TerrainKind.Beach : Return beachInk
            Case Else : Return plainInk
        End Select
    End Function

    ''' <summary>Draws the scenario chart into the given area.</summary>
    Friend Sub Draw(batch As DrawingBatch, area As Rectangle, scale As Single)
        Dim mapWidth = scenario.MapSize.Width, mapHeight = scenario.MapSize.Height
        ' dx is the cell width and dy the row pitch, at 0.84 of dx. The grid is mapWidth + 0.5
        ' cells wide because odd rows shift half a cell, and 4 pixels are held back for the 2
        ' pixel border. A 400 by 300 area with a 20 by 15 map gives dx = min(19.32, 23.49) =
        ' 19.32 and dy ≈ 16.23.
        Dim dx = Math.Min((area.Width - 4) / (mapWidth + 0.5), (area.Height - 4) / (mapHeight * 0.84))
        Dim dy = dx * 0.84
        ' Centres the grid; in the example above, left is area.X + 2 and top is about area.Y +
        ' 28.
        Dim left = area.X + (area.Width - (mapWidth + 0.5) * dx) / 2.0
        Dim top = area.Y + (area.Height - mapHeight * dy) / 2.0
        Dim mapArea = New Rectangle(CInt(left), CInt(top), CInt((mapWidth + 0.5) * dx), CInt(mapHeight * dy))
        batch.FillRectangle(Rectangle.Inflate(mapArea, 2, 2), ink)
        ' This sea fill shows through the half-cell gaps at row ends left by the row offset.
        batch.FillRectangle(mapArea, seaInk)
        For y = 0 To mapHeight - 1
            Dim x = 0, xOffset = left + (y And 1) * dx / 2.0
            While x < mapWidth
                ' x ends as the exclusive end of the run. Neighbouring cells with the same
                ' kind, elevation and chart depth merge into one rectangle, so a row of 20
                ' identical cells is a single fill.
                Dim start = x, kind = scenario.TerrainAt(x, y), elevation = scenario.ElevationAt(x, y)
                x += 1
                While x < mapWidth AndAlso scenario.TerrainAt(x, y) = kind AndAlso
                      scenario.ElevationAt(x, y) = elevation AndAlso chartDepths(x, y) = chartDepths(start, y)
                    x += 1
                End While
                Dim area2 = Rectangle.FromLTRB(CInt(xOffset + start * dx), CInt(top + y * dy),
                                              CInt(xOffset + x * dx), CInt(top + (y + 1) * dy))
                If kind = TerrainKind.Sea Then
                    ' Each depth unit darkens the sea by 7, 5 and 3 per channel; a chart value
                    ' of -3 gives (86, 147, 160).
                    Dim kmDepth = -CInt(chartDepths(start, y))
                    batch.FillRectangle(area2, Color.FromArgb(107 - 7 * kmDepth,
                                                              162 - 5 * kmDepth, 169 - 3 * kmDepth))
                Else
                    ' Kinds from LightWoods upward are painted as plain ground; any marking
                    ' for them comes from the route sprites drawn later.
                    Dim pigment = If(kind >= TerrainKind.River, plainInk, TerrainInk(kind))
                    ' High ground is warmed and clamped to 0 through 255; plainInk at
                    ' elevation 3 becomes (200, 200, 121).
                    If elevation >= 2 Then
                        pigment = Color.FromArgb(Math.Min(255, pigment.R + 20 + 4 * elevation),
                                                 Math.Min(255, pigment.G + 6 + 3 * elevation),
                                                 Math.Max(0, pigment.B - 4 - 2 * elevation))
                    End If
                    batch.FillRectangle(area2, pigment)
                End If
                If kind = TerrainKind.Forest OrElse kind = TerrainKind.Sea Then
                    ' Marks only runs wider than two cells. There is one mark every 5 cells,
                    ' starting (y Mod 3) + 1 into the run so rows stagger. The stroke is a
                    ' sixth of dy and at least 1 pixel.
                    If area2.Width > 2 * dx Then
                        Dim stroke = Math.Max(1, CInt(dy / 6))
                        For tuft = start + (y Mod 3) + 1 To x - 1 Step 5
                            Dim ox = CInt(xOffset + (tuft + 0.5) * dx), oy = area2.Y + area2.Height \ 2
                            ' Forest marks are a one-stroke square above a three-stroke bar.
                            ' Sea marks are dashes on every third row only.
                            If kind = TerrainKind.Forest Then
                                Dim canopy = Color.FromArgb(50, 91, 66)
                                batch.FillRectangle(New Rectangle(ox, oy - stroke, stroke, stroke), canopy)
                                batch.FillRectangle(New Rectangle(ox - stroke, oy, 3 * stroke, stroke), canopy)
                            ElseIf y Mod 3 = 0 Then
                                batch.FillRectangle(New Rectangle(ox - stroke, oy, 4 * stroke, stroke),
                                                    Color.FromArgb(133, 180, 186))
                            End If
                        Next
                    End If
                End If
            End While
        Next
        ' Hex corner offsets from the centre, in cell widths and row pitches, going clockwise
        ' on screen from the top. Edge k runs from corner k to corner (k + 1) Mod 6.
        Dim cornersX = {0.0, 0.5, 0.5, 0.0, -0.5, -0.5}
        Dim cornersY = {-2.0 / 3, -1.0 / 3, 1.0 / 3, 2.0 / 3, 1.0 / 3, -1.0 / 3}
        For Each crest In sketchCliffs
            Dim center = ChartCenter(crest.Item1, left, top, dx, dy), edge = crest.Item2
            Dim first = New Point(center.X + CInt(Math.Round(dx * cornersX(edge))),
                                  center.Y + CInt(Math.Round(dy * cornersY(edge))))
            Dim second = New Point(center.X + CInt(Math.Round(dx * cornersX((edge + 1) Mod 6))),
                                   center.Y + CInt(Math.Round(dy * cornersY((edge + 1) Mod 6))))
            MapOverlayStroke.DrawLine(batch, mapArea, first, second, Math.Max(1, CInt(Math.Round(dx * 0.08))),
                                      Color.FromArgb(102, 77, 56))
        Next
        For Each routeArtwork In sketchRoutes
            Dim center = ChartCenter(routeArtwork.Item1, left, top, dx, dy)
            ' The sprite height dy / 0.75 is taller than the row pitch, so route art reaches
            ' into neighbouring rows; dx 20 and dy 16.8 give a 20 by 22 sprite.
            Dim width = Math.Max(2, CInt(Math.Round(dx))), height = Math.Max(2, CInt(Math.Round(dy / 0.75)))
            batch.DrawSprite(routeArtwork.Item2, New Rectangle(center.X - width \ 2, center.Y - height \ 2,
                                                               width, height))
        Next
        Dim flagSize = Math.Max(4, CInt(Math.Round(Math.Min(dx * 0.9, 11 * scale))))
        For Each flag In scenario.Flags
            Dim center = ChartCenter(flag.Position, left, top, dx, dy)
            DrawSite(batch, center, flagSize, flag.IsBase)
        Next
        For side = 0 To 1
            ' Each camp is a pole rising from its centre, with a cloth to the right outlined
            ' by 1 pixel of ink. side + 1 gives the west camp colour 1 and the east camp
            ' colour 2.
            Dim center = ChartCenter(If(side = 0, scenario.WestCamp, scenario.EastCamp), left, top, dx, dy)
            Dim size = Math.Max(6, CInt(Math.Round(11 * scale)))
            batch.FillRectangle(New Rectangle(center.X, center.Y - size, Math.Max(1, CInt(Math.Round(2 * scale))),
                                              size), ink)
            Dim cloth = New Rectangle(center.X + 1, center.Y - size, size, Math.Max(3, size \ 2))
            batch.FillRectangle(Rectangle.Inflate(cloth, 1, 1), ink)
            batch.FillRectangle(cloth, ProceduralScenarioSettings.SideColor(side + 1))
        Next
    End Sub

    Private Shared Function ChartCenter(p As Point, left As Double, top As Double,
                                        dx As Double, dy As Double) As Point
        ' Odd rows shift right by half a cell, and the extra 0.5 moves to the cell middle;
        ' cell (3, 1) with dx 20 and left 0 lands at x = 80.
        Return New Point(CInt(left + (p.X + (p.Y And 1) * 0.5 + 0.5) * dx), CInt(top + (p.Y + 0.5) * dy))
    End Function

    Friend Shared Sub DrawSite(batch As DrawingBatch, center As Point, size As Integer, isBase As Boolean)
        ' Bases show a paper square inset by a quarter of the size; other sites get a band
        ' across the top third.
        Dim box = New Rectangle(center.X - size \ 2, center.Y - size \ 2, size, size)
        batch.FillRectangle(box, ink)
        If isBase Then
            Dim margin = Math.Max(1, size \ 4)
            batch.FillRectangle(Rectangle.Inflate(box, -margin, -margin), paper)
        Else
            batch.FillRectangle(New Rectangle(box.Left, box.Top, box.Width, Math.Max(1, size \ 3)),
                                Color.FromArgb(158, 91, 61))
        End If
    End Sub
End Class
