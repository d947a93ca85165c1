' Builds and edits a hex terrain map held in parallel whole-grid tables: ground covering, derived
' presented terrain, a route overlay, per-hex elevation, edge slopes, road links and per-hex
' forest plants. Generation runs in a fixed order. Continent silhouettes are painted through the
' same SetScenarioTerrain path that editors use. Elevations are then raised from distance to the
' sea, smoothed, and turned into beaches and slopes before a final step check. After
' FinalizeScenarioTerrain, every elevation change is checked against its neighbours. Queries layer
' routes and wooded settlements over the natural terrain, and a player snapshot pairs per-hex
' visibility with the player's remembered tiles.
Imports System.Drawing
Imports LORDETRA.Terrain

''' <summary>
''' Grid-local information for every map hex.
''' </summary>
''' <remarks>
''' The information is deliberately arranged in whole-grid tables so generated and surveyed
''' images share the same data by construction. It is local map data that can become a player's
''' cached knowledge; players never receive a reference to it.
''' </remarks>
Public NotInheritable Class HexMapData
    ''' <summary>Horizontal tiles in the generated square map.</summary>
    ''' <remarks>
    ''' The authored data is per grid layout and can be any size; both 100 (a full-world
    ''' scenario grid) and the compact 50x50 editor grid (a single editable island) are
    ''' supported. These constants describe only the standard 100x100 grid.
    ''' </remarks>
    Public Const ColumnCount As Integer = 100

    ''' <summary>Tall tiles in the generated square map.</summary>
    ''' <remarks>
    ''' The authored data is per grid layout and can be any size, which lets an editor draw a
    ''' compact 50x50 world. Treat these constants as the standard 100x100 grid size.
    ''' </remarks>
    Public Const RowCount As Integer = 100
    ''' <summary>The generated map width in hexes (<see cref="ColumnCount"/> for a square map).</summary>
    Public ReadOnly Property Width As Integer
    ''' <summary>The generated map height in hexes (<see cref="RowCount"/> for a square map).</summary>
    Public ReadOnly Property Height As Integer
    ''' <summary>
    ''' Side of the square block that receives one continent: a 100x100 map holds four blocks and a
    ''' 50x50 map holds one.
    ''' </summary>
    Private Const ContinentRegion As Integer = 50
    ''' <summary>
    ''' Caps how many plants of kind Tree one hex may draw; once the cap is reached, later draws
    ''' start from Branches.
    ''' </summary>
    Private Const MaximumLargeTreesPerHex As Integer = 2

    ' Retained while generating and rendering so every visual gathers the same forest for each tile.
    Private ReadOnly mapSeed As Integer
    ''' <summary>
    ''' The covering that was set on each hex (None means water), before any beach is derived from
    ''' it.
    ''' </summary>
    Private ReadOnly groundCover As TerrainKind(,)
    ''' <summary>
    ''' Presented natural terrain: groundCover with low forest or grass next to water turned into
    ''' Beach by RefreshCoast. Routes never write here.
    ''' </summary>
    Private ReadOnly tiles As TerrainKind(,)
    ' Separate overlay so roads and rivers do not erase the ground covering or elevated base terrain.
    Private ReadOnly routes As TerrainKind(,)
    ' Road segments between two tiles bind convoys and reinforcement waves.
    Private roadLinks As Byte(,)
    ' Wooded settlements keep their forest after a route is paved while remaining woods.
    Private ReadOnly woodedSettlements As New HashSet(Of Point)
    ' Ground elevation is per hex.
    Private ReadOnly groundElevations As Integer(,)
    ' The common height-step edges are explicit, while cliffs inherit their height-step edge.
    Private ReadOnly slopes As TerrainSlopes
    ' Scenario tools can edit terrain; generated maps seal it once the map is fully formed.
    Private terrainFinalized As Boolean
    ''' <summary>
    ''' Plant list per hex, Nothing unless the presented tile is Forest; rebuilt only when
    ''' RefreshCoast sees the tile kind change.
    ''' </summary>
    Private ReadOnly forestPlants As PlantPlacement(,)()
    ' Starting camera location in world pixels.
    Private cameraStart As Point
    ''' <summary>
    ''' Pixel centre of the starting hex, computed by SetStartingHex for the geometry built with
    ''' argument 0.
    ''' </summary>
    Public ReadOnly Property StartingCenter As Point
        Get
            Return cameraStart
        End Get
    End Property

    ''' <summary>
    ''' Generates a full 100x100 map with continents.
    ''' </summary>
    Public Sub New(seed As Integer, startingHex As Point)
        Me.New(seed, startingHex, True)
    End Sub

    ''' <summary>
    ''' Passing False for generateContinents leaves an all-water 100x100 map for an editor to fill.
    ''' </summary>
    Public Sub New(seed As Integer, startingHex As Point, generateContinents As Boolean)
        Me.New(seed, startingHex, generateContinents, False)
    End Sub

    Public Sub New(seed As Integer, startingHex As Point, generateContinents As Boolean,
                   singleIsland As Boolean)
        ' A single island uses a 50x50 grid, so the loops below visit one region instead of four.
        Me.New(seed, startingHex, If(singleIsland, 50, 100), If(singleIsland, 50, 100))
        If Not generateContinents Then
            Return
        End If

        ' Random continent seeds are then matched with seed-specific silhouettes.
        Dim random As New Random(seed)
        ' Regions start at 0 and 50; each gets one continent centred near its middle, shifted by
        ' -2 to 2 hexes on each axis (Random.Next excludes the upper bound 3).
        For y = 0 To Height - 1 Step ContinentRegion
            For x = 0 To Width - 1 Step ContinentRegion
                ' Independent jitter keeps the first continent layout away from a grid halftone.
                Dim centerColumn As Double = x + 25 + random.Next(-2, 3)
                ' The random draws happen in a fixed order per region, so the same seed always
                ' yields the same layout.
                Dim centerRow As Integer = y + 25 + random.Next(-2, 3)
                GenerateContinent(random, x, y, centerColumn, centerRow)
            Next
        Next
        ' Landforms read the finished coastline, so they must run after every continent is
        ' painted.
        GenerateLandforms()
    End Sub

    ' Code editors and preview tooling create blank arrays here before terrain-specific rules run.
    Friend Sub New(seed As Integer, startingHex As Point, mapWidth As Integer, mapHeight As Integer)
        ' Sizes come from the arguments, not the constants, so every table below matches the
        ' requested grid.
        Me._Width = mapWidth
        Me._Height = mapHeight
        groundCover = New TerrainKind(mapWidth - 1, mapHeight - 1) {}
        tiles = New TerrainKind(mapWidth - 1, mapHeight - 1) {}
        routes = New TerrainKind(mapWidth - 1, mapHeight - 1) {}
        groundElevations = New Integer(mapWidth - 1, mapHeight - 1) {}
        forestPlants = New PlantPlacement(mapWidth - 1, mapHeight - 1)() {}
        slopes = New TerrainSlopes(mapWidth, mapHeight)
        mapSeed = seed
        ' Needs the width and height already set, because RowOffset and the geometry only depend
        ' on the point passed in.
        SetStartingHex(startingHex)
    End Sub

    ''' <summary>
    ''' The pixel centre is column times tile size, plus the row's horizontal offset and half a
    ''' tile; for y it is row times row step plus half a tile.
    ''' </summary>
    Friend Sub SetStartingHex(startingHex As Point)
        Dim tileGeometry As New HexTileGeometry(0)
        cameraStart =
            New Point(startingHex.X * tileGeometry.Size + RowOffset(startingHex.Y, tileGeometry) +
                      tileGeometry.HalfSize, startingHex.Y * tileGeometry.RowStep + tileGeometry.HalfSize)
    End Sub

    ''' <summary>
    ''' Builds a fresh visibility grid on every call, but terrain, plants and the camera start come
    ''' from the player's recon state and the map's own tables.
    ''' </summary>
    Friend Function GetPlayerMapSnapshot(recon As PlayerReconState) As PlayerMapView
        Dim visibilityGrid As PlayerHexVisibility(,) = New PlayerHexVisibility(Width - 1, Height - 1) {}
        For y = 0 To Height - 1
            For x = 0 To Width - 1
                visibilityGrid(x, y) = GetHexVisibility(recon, x, y)
            Next
        Next
        Return New PlayerMapView(recon.RememberedTiles, recon.RememberedPlants, StartingCenter,
                                 visibilityGrid, groundElevations, slopes, mapSeed,
                                 roadLinks)
    End Function

    ''' <summary>
    ''' Current sight takes priority over memory. A visible hex reports whether units can be seen on
    ''' it, an unseen but explored hex is Remembered, and anything else is Unknown.
    ''' </summary>
    Friend Shared Function GetHexVisibility(recon As PlayerReconState, column As Integer,
                                            row As Integer) As PlayerHexVisibility
        If recon.IsTerrainVisible(column, row) Then
            Return If(recon.CanSeeUnits(column, row),
                      PlayerHexVisibility.UnitsVisible,
                      PlayerHexVisibility.TerrainVisible)
        End If
        Return If(recon.IsExplored(column, row), PlayerHexVisibility.Explored, PlayerHexVisibility.Unexplored)
    End Function

    Friend Sub SetScenarioTerrain(column As Integer, row As Integer, terrain As TerrainKind)
        ' Kinds ordered at or after River are routes. They go into the overlay and leave
        ' groundCover and the natural tile as they were.
        If terrain >= TerrainKind.River Then
            ' A route on water is refused before any table changes, so a failed call leaves the
            ' map untouched.
            If tiles(column, row) = TerrainKind.Unknown Then
                Throw New ArgumentException("A road or river requires land.")
            End If
            ' The route may force a water-level elevation of 0. It is checked against neighbours
            ' before being stored, so a rejected change keeps the old height.
            Dim routeElevation As Integer = ElevationForTerrain(terrain, groundElevations(column, row))
            ValidateElevation(column, row, routeElevation)
            routes(column, row) = terrain
            groundElevations(column, row) = routeElevation
            RefreshCoast(column, row)
            Return
        End If

        ' The old covering decides below whether neighbouring coasts must be recomputed.
        Dim coveringChanged As TerrainKind = groundCover(column, row)
        Dim baseElevation As Integer = ElevationForTerrain(terrain, groundElevations(column, row))
        ValidateElevation(column, row, baseElevation)
        ' Setting a ground kind removes any route on the hex.
        routes(column, row) = TerrainKind.Unknown
        groundElevations(column, row) = baseElevation
        groundCover(column, row) = terrain
        RefreshCoast(column, row)
        ' Neighbours only gain or lose a beach when this hex turns from water to land or from land
        ' to water, so other edits skip the six-neighbour refresh.
        If coveringChanged = TerrainKind.Unknown OrElse terrain = TerrainKind.Unknown Then
            For direction = 0 To 5
                Dim neighbor As Point = TerrainArt.NeighborAcrossEdge(column, row, direction)
                If Contains(neighbor) Then
                    RefreshCoast(neighbor.X, neighbor.Y)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Forest or grass at elevation 0 that touches water becomes Beach, unless a river channel runs
    ''' through the hex. Any other covering is presented as it was set. Neighbours outside the map
    ''' do not count as water.
    ''' </summary>
    Private Sub RefreshCoast(column As Integer, row As Integer)
        Dim base As TerrainKind = groundCover(column, row)
        If base = TerrainKind.Forest OrElse base = TerrainKind.Plains Then
            If groundElevations(column, row) = 0 AndAlso
               Not TerrainArt.RiverChannel(routes(column, row)) Then
                For direction = 0 To 5
                    Dim neighbor As Point = TerrainArt.NeighborAcrossEdge(column, row, direction)
                    If Contains(neighbor) AndAlso
                       groundCover(neighbor.X, neighbor.Y) = TerrainKind.Unknown Then
                        base = TerrainKind.Beach
                        Exit For
                    End If
                Next
            End If
        End If
        ' The plant list is kept while the presented kind is unchanged, so refreshing a forest hex
        ' twice does not reroll its trees.
        If base <> tiles(column, row) Then
            tiles(column, row) = base
            ' A fixed hex always regenerates the same ordered plant list.
            forestPlants(column, row) = If(base = TerrainKind.Forest, GenerateForestPlants(column, row), Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Bounds test used before every neighbour lookup, because neighbour helpers can return points
    ''' off the grid.
    ''' </summary>
    Public Function Contains(cell As Point) As Boolean
        Return cell.X >= 0 AndAlso cell.X < Width AndAlso
               cell.Y >= 0 AndAlso cell.Y < Height
    End Function

    ''' <summary>The rastered terrain a hex presents to an observer (a route overrides the
    ''' ground beneath it).</summary>
    Public Function TerrainAt(column As Integer, row As Integer) As TerrainKind
        ' The route overlay wins when present. Otherwise the hex shows the derived natural tile,
        ' beaches included.
        Return If(routes(column, row) >= TerrainKind.River, routes(column, row),
                  tiles(column, row))
    End Function

    ''' <summary>
    ''' Before the first JoinRoad there is no table, and 63 sets all six direction bits, so every
    ''' edge reads as linked. After the first link, unjoined edges read as unlinked.
    ''' </summary>
    Friend Function RoadMask(x As Integer, y As Integer) As Integer
        Return If(roadLinks Is Nothing, 63, roadLinks(x, y))
    End Function

    ''' <summary>
    ''' Bit d on the cell marks edge d, and the other hex gets the opposite bit (d + 3) mod 6. For
    ''' example, joining across direction 1 sets bit 2 on the cell and bit 16 on the neighbour.
    ''' </summary>
    Friend Sub JoinRoad(cell As Point, other As Point)
        If roadLinks Is Nothing Then roadLinks = New Byte(Width - 1, Height - 1) {}
        For direction = 0 To 5
            If TerrainArt.NeighborAcrossEdge(cell.X, cell.Y, direction) <> other Then Continue For
            roadLinks(cell.X, cell.Y) = CByte(roadLinks(cell.X, cell.Y) Or (1 << direction))
            roadLinks(other.X, other.Y) =
                CByte(roadLinks(other.X, other.Y) Or (1 << ((direction + 3) Mod 6)))
            Return
        Next
        ' Reached only when no direction from the cell leads to the other point.
        Throw New ArgumentException("Road links must join adjacent hexes.")
    End Sub

    ''' <summary>
    ''' Non-adjacent points return False instead of throwing. The bit test is equivalent to the
    ''' shift used by JoinRoad.
    ''' </summary>
    Friend Function HasRoadLink(cell As Point, other As Point) As Boolean
        For direction = 0 To 5
            If TerrainArt.NeighborAcrossEdge(cell.X, cell.Y, direction) = other Then
                Return (RoadMask(cell.X, cell.Y) And CInt(2 ^ direction)) <> 0
            End If
        Next
        Return False
    End Function

    Friend Sub PaveSettlement(cell As Point)
        ' Paving writes only the route overlay, so the natural Forest tile stays underneath and is
        ' remembered here for CoverAt and PlantsAt.
        If NaturalTerrainAt(cell.X, cell.Y) = TerrainKind.Forest Then woodedSettlements.Add(cell)
        SetScenarioTerrain(cell.X, cell.Y, TerrainKind.Road)
    End Sub

    ''' <summary>The presented covering for a live map or one observer's knowledge.</summary>
    Friend Function CoverAt(x As Integer, y As Integer,
                            Optional knowledge As PlayerReconState = Nothing) As TerrainKind
        ' With knowledge the player's remembered tile is used, so a remembered road on a wooded
        ' settlement also reads as Forest.
        Dim observed As TerrainKind = TerrainAt(x, y, knowledge)
        Return If(observed = TerrainKind.Road AndAlso
                  woodedSettlements.Contains(New Point(x, y)),
                  TerrainKind.Forest, observed)
    End Function

    ''' <summary>
    ''' Ignores routes, which is how PaveSettlement sees the forest beneath an existing road.
    ''' </summary>
    Friend Function NaturalTerrainAt(column As Integer, row As Integer) As TerrainKind
        Return tiles(column, row)
    End Function

    Friend Function TerrainAt(column As Integer, row As Integer, knowledge As PlayerReconState) _
        As TerrainKind
        ' A null knowledge means the live map.
        Return If(knowledge IsNot Nothing,
                  knowledge.RememberedTiles(column, row),
                  TerrainAt(column, row))
    End Function

    ''' <summary>Ground elevation without terrain level; edges add that larger offset.</summary>
    Public Function GroundElevationAt(column As Integer, row As Integer) As Integer
        ' Routes and covering can force this to 0 through ElevationForTerrain, but it is never
        ' negative.
        Return groundElevations(column, row)
    End Function

    Friend Sub SetScenarioElevation(column As Integer, row As Integer, elevation As Integer)
        ' The presented terrain, route included, decides whether the requested height is forced to
        ' 0 or clamped at 0. For example, -1 on grass becomes 0.
        elevation = ElevationForTerrain(TerrainAt(column, row), elevation)
        ' Throws before storing, so a rejected height leaves the hex unchanged.
        ValidateElevation(column, row, elevation)
        groundElevations(column, row) = elevation
        ' Elevation decides beaches, so the hex's presented tile is recomputed. Neighbours are
        ' not, even if their step to this hex changed.
        RefreshCoast(column, row)
    End Sub

    Private Sub ValidateElevation(column As Integer, row As Integer, elevation As Integer)
        ' Before finalizing, any height is accepted, which lets generation and editors pass
        ' through intermediate states that break the step rule.
        If Not terrainFinalized Then Return

        ' Every in-map neighbour is compared with its current height. For example, 5 next to a
        ' neighbour at 2 throws, because the difference is 3.
        For Each neighbor In HexRulesClass.Neighbors(New Point(column, row))
            If Contains(neighbor) AndAlso Not ValidStep(elevation, GroundElevationAt(neighbor.X, neighbor.Y)) Then
                Throw New InvalidOperationException(
                    $"Elevation {elevation} at ({column},{row}) is more than two steps from {neighbor}.")
            End If
        Next
    End Sub

    Private Shared Function ElevationForTerrain(terrain As TerrainKind, elevation As Integer) As Integer
        ' Water-level terrain always sits at 0; any other terrain keeps the height with negatives
        ' raised to 0.
        Return If(TerrainArt.AtWaterLevel(terrain), 0, Math.Max(0, elevation))
    End Function

    Private Shared Function ValidStep(a As Integer, b As Integer) As Boolean
        ' Widening to Long keeps the subtraction from overflowing for extreme Integer inputs.
        Return Math.Abs(CLng(a) - b) <= 2
    End Function

    ''' <summary>
    ''' A hex fails if its height does not match what ElevationForTerrain would give its terrain, or
    ''' if it is more than two steps from a neighbour.
    ''' </summary>
    Public Function HasValidElevations() As Boolean
        For y = 0 To Height - 1
            For x = 0 To Width - 1
                Dim elevation As Integer = GroundElevationAt(x, y)
                If elevation <> ElevationForTerrain(TerrainAt(x, y), elevation) Then
                    Return False
                End If
                ' Directions 0 to 2 cover each adjacent pair once, since directions 3 to 5 are the
                ' same edges seen from the neighbour.
                For step_ = 0 To 2
                    Dim neighbor As Point = TerrainArt.NeighborAcrossEdge(x, y, step_)
                    If Contains(neighbor) AndAlso
                       Not ValidStep(elevation, GroundElevationAt(neighbor.X, neighbor.Y)) Then
                        Return False
                    End If
                Next
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Once this succeeds, ValidateElevation enforces the two-step rule on every later terrain or
    ''' elevation edit. There is no way back to unchecked editing.
    ''' </summary>
    Friend Sub FinalizeScenarioTerrain()
        If Not HasValidElevations() Then
            Throw New InvalidOperationException(
                "Adjacent ground elevations must differ by at most two steps.")
        End If
        terrainFinalized = True
    End Sub

    ''' <summary>The defining elevation edge between two adjacent hexes.</summary>
    Public Function EdgeBetween(first As Point, second As Point) As TerrainEdgeKind
        ' An edge with either end off the map has no kind rather than throwing.
        If Not Contains(first) OrElse Not Contains(second) Then
            Return TerrainEdgeKind.Unknown
        End If
        Dim direction As Integer = TerrainSlopes.DirectionBetween(first, second)
        ' Both heights are passed so the slope table can combine its stored flag with the actual
        ' step.
        Return slopes.KindAt(first, direction, GroundElevationAt(first.X, first.Y),
                             GroundElevationAt(second.X, second.Y))
    End Function

    Friend Sub SetScenarioSlope(first As Point, second As Point, present As Boolean)
        If Not Contains(first) OrElse Not Contains(second) Then
            Throw New ArgumentOutOfRangeException(NameOf(second),
                                                  "Both ends of a slope must be inside the map.")
        End If
        ' Stores the explicit flag only. Heights are not checked here.
        slopes.SetSlope(first, TerrainSlopes.DirectionBetween(first, second), present)
    End Sub

    ''' <summary>
    ''' Resets every edge: only a height difference of exactly 1 gets a slope. Equal heights and
    ''' two-step differences are left without one, and earlier manual slopes are overwritten.
    ''' </summary>
    Friend Sub SetDefaultSlopes()
        For y = 0 To Height - 1
            For x = 0 To Width - 1
                Dim cell As New Point(x, y)
                For direction = 0 To 2
                    Dim neighbor As Point = TerrainArt.NeighborAcrossEdge(x, y, direction)
                    If Not Contains(neighbor) Then Continue For
                    Dim delta As Long = CLng(GroundElevationAt(x, y)) - GroundElevationAt(neighbor.X, neighbor.Y)
                    slopes.SetSlope(cell, direction, Math.Abs(delta) = 1)
                Next
            Next
        Next
    End Sub

    Friend Function PlantsAt(column As Integer, row As Integer) As PlantPlacement()
        ' A wooded settlement is the one route hex whose forest still renders; every other
        ' route hides the plants beneath it.
        Return If(routes(column, row) < TerrainKind.River OrElse
                  woodedSettlements.Contains(New Point(column, row)),
                  forestPlants(column, row), Nothing)
    End Function

    ''' <summary>Demolishes the forest on <paramref name="cell"/> so a tank may enter it;
    ''' returns whether anything was felled (false when the cell holds no forest).</summary>
    Friend Function CrushForest(cell As Point) As Boolean
        ' On a paved wooded settlement TerrainAt reports Road, so this returns False there.
        If TerrainAt(cell.X, cell.Y) <> TerrainKind.Forest Then Return False
        ' Going through SetScenarioTerrain removes any route, makes RefreshCoast drop the plant
        ' list, and runs the finalized elevation check.
        SetScenarioTerrain(cell.X, cell.Y, TerrainKind.CrushedForest)
        Return True
    End Function

    Public Function PlantCountAt(column As Integer, row As Integer) As Integer
        Dim plants As PlantPlacement() = PlantsAt(column, row)
        ' Hexes with hidden or no plants count as zero.
        Return If(plants IsNot Nothing, plants.Length, 0)
    End Function

    Public Function PlantAt(column As Integer, row As Integer, index As Integer) As PlantPlacement
        ' Reads the stored list directly, not PlantsAt, so the index must come from a hex whose
        ' plants are shown.
        Return forestPlants(column, row)(index)
    End Function

    ''' <summary>The world-pixel size of this map for a specific raster scale and shape.</summary>
    Public Function SizeAt(geometry As HexTileGeometry) As Size
        ' Delegates to the player view so live maps and snapshots agree on pixel size.
        Return PlayerMapView.SizeFor(geometry, Width, Height)
    End Function

    Friend Shared Function RowOffset(row As Integer, geometry As HexTileGeometry) As Integer
        Return PlayerMapView.RowOffset(row, geometry)
    End Function

    ''' <summary>
    ''' Paints one land silhouette into a region; the random stream is shared with the caller, so
    ''' draw order affects every later continent.
    ''' </summary>
    Private Sub GenerateContinent(random As Random, regionX As Integer, regionY As Integer,
                                  centerColumn As Double, centerRow As Integer)
        ' Per-continent scale gives Earth-like points without making the whole map one repeated
        ' blob pattern: one continent can be wide, the next rounder.
        Dim halfWidth As Double = 15 + random.NextDouble() * 3
        ' Half-widths of 15–18 and half-heights of 16–18 hexes fit inside the 46-hex painted span
        ' around a centre near the region's middle.
        Dim halfHeight As Double = 16 + random.NextDouble() * 2
        Dim primaryArmPhase As Double = random.NextDouble() * Math.PI * 2
        Dim synthesisNoisePhase As Double = random.NextDouble() * Math.PI * 2
        ' Rows and columns two hexes in from each region edge are never painted, so neighbouring
        ' continents are always separated by water.
        For row = regionY + 2 To regionY + ContinentRegion - 3
            Dim normalizedRow As Double = (row - centerRow) / halfHeight
            ' Odd rows sit half a hex to the right, so their column position is shifted by 0.5
            ' before measuring.
            Dim evenRowOffset As Double = (row Mod 2) * 0.5
            For column = regionX + 2 To regionX + ContinentRegion - 3
                Dim normalizedColumn As Double = (column + evenRowOffset - centerColumn) / halfWidth
                Dim angle As Double = Math.Atan2(normalizedRow, normalizedColumn)
                ' More than one sinusoid in the silhouette prevents everything from looking like
                ' the same symmetrical blur as the checked continent grid disappears.
                Dim coastDeviation As Double =
                    0.12 * Math.Sin(3 * angle + primaryArmPhase) +
                    0.08 * Math.Sin(5 * angle - primaryArmPhase) +
                    0.04 * Math.Sin(9 * angle + primaryArmPhase)
                ' The coast radius varies by up to ±0.24 from the waves plus ±0.03 of per-hex
                ' noise. For example, a hex exactly one half-width east of centre is land only
                ' where the threshold is at least 1.
                Dim threshold As Double = 1 + coastDeviation + (random.NextDouble() - 0.5) * 0.06
                If normalizedColumn * normalizedColumn +
                   normalizedRow * normalizedRow > threshold * threshold Then Continue For
                ' Interference between differently spaced waves locally nests the mildly
                ' irregular forest patches in grass instead of appearing as a regular cage.
                Dim forestField As Double = Math.Sin(column * 0.28 + synthesisNoisePhase) +
                    Math.Sin(row * 0.34 - synthesisNoisePhase) +
                    Math.Sin((column + row) * 0.19 + synthesisNoisePhase) +
                    (random.NextDouble() - 0.5) * 0.5
                ' The three sines sum to between -3 and 3, plus at most ±0.25 noise; values above
                ' 0.55 make forest, the rest grass. Elevation is still 0 here and validation is
                ' off, since terrain is not finalized.
                SetScenarioTerrain(column, row,
                                   If(forestField > 0.55, TerrainKind.Forest,
                                      TerrainKind.Plains))
            Next
        Next

    End Sub

    ''' <summary>
    ''' Uses its own random stream derived from the seed, so landform draws do not depend on how
    ''' many draws continent painting used.
    ''' </summary>
    Private Sub GenerateLandforms()
        Dim random As New Random(mapSeed Xor 13617)
        ' Hex distance from water is the basis for the inland hills and ranges.
        Dim seaDistances As Integer(,) = DistancesFromSea()
        ' Marks hexes on either side of a ridge line: 1 on the inland-axis-negative side and -1 on
        ' the other. Used after slopes are set.
        Dim scarps As Integer(,) = New Integer(Width - 1, Height - 1) {}

        ' Each generated island supplies its own shifted rampart orientation.
        For regionY = 0 To Height - 1 Step ContinentRegion
            For regionX = 0 To Width - 1 Step ContinentRegion
                Dim orientation As Double = random.NextDouble() * Math.PI
                Dim phase As Double = random.NextDouble() * 2 * Math.PI
                Dim cosine As Double = Math.Cos(orientation)
                Dim sine As Double = Math.Sin(orientation)
                ' Alternates by region: on a 100x100 map, the top-left and bottom-right regions
                ' get a scarp and the other two do not.
                Dim scarpSide As Integer = ((regionX + regionY) \ ContinentRegion) Mod 2
                For row = regionY To regionY + ContinentRegion - 1
                    For column = regionX To regionX + ContinentRegion - 1
                        If tiles(column, row) = TerrainKind.Unknown Then Continue For
                        ' Each land hex is measured in rotated coordinates from the region's
                        ' center, so ridges follow the region's own orientation.
                        Dim seaNormalAlong As Double = column + (row And 1) * 0.5 - regionX - 25
                        ' Row distance is scaled by √3/2 so it matches hex row spacing in the
                        ' rotated frame.
                        Dim seaNormalAcross As Double = (row - regionY - 25) * 0.8660254
                        Dim along As Double = seaNormalAlong * cosine + seaNormalAcross * sine
                        Dim across As Double = -seaNormalAlong * sine + seaNormalAcross * cosine
                        ' The crest line is bent by a sine of amplitude 1.8 along the ridge.
                        Dim inlandAxis As Double = across - 1.8 * Math.Sin(along * 0.13 + phase)
                        Dim landHeight As Double = InlandHeight(along, across, phase, inlandAxis, scarpSide = 0)
                        ' A band up to seven units either side of along = 4 and within 1.5 of the
                        ' bent crest becomes the scarp.
                        If scarpSide = 0 AndAlso Math.Abs(along - 4) <= 7 AndAlso Math.Abs(inlandAxis) <= 1.5 Then
                            scarps(column, row) = If(inlandAxis <= 0, 1, -1)
                        End If
                        ' A hex one step from water can rise at most to 0, and one three steps
                        ' inland to 2. Land with no water anywhere on the map has distance -1, and
                        ' the clamp in ElevationForTerrain turns the result into 0.
                        Dim maximumElevation As Integer = seaDistances(column, row) - 1
                        ' CInt rounds to the nearest integer, so a height of 2.6 at sea distance 5
                        ' becomes 3.
                        groundElevations(column, row) =
                            ElevationForTerrain(groundCover(column, row),
                                                CInt(Math.Min(maximumElevation, landHeight)))
                    Next
                Next
            Next
        Next

        ' Smoothing must finish before beaches, slopes and scarps, because all three read final
        ' heights.
        NormalizeLandforms()
        For row = 0 To Height - 1
            For column = 0 To Width - 1
                RefreshCoast(column, row)
            Next
        Next
        ' Default slopes must come before the scarp pass, which overrides them.
        SetDefaultSlopes()
        For row = 0 To Height - 1
            For column = 0 To Width - 1
                ' For each scarp hex on the 1 side that stands above a -1 neighbour, the default
                ' slope on that edge is cleared.
                If scarps(column, row) <> 1 Then Continue For
                Dim lowSide As New Point(column, row)
                For Each lower In HexRulesClass.Neighbors(lowSide)
                    If Contains(lower) AndAlso scarps(lower.X, lower.Y) = -1 AndAlso
                       GroundElevationAt(column, row) > GroundElevationAt(lower.X, lower.Y) Then
                        SetScenarioSlope(lowSide, lower, False)
                    End If
                Next
            Next
        Next
        ' A step wider than two after all passes is treated as a generation failure.
        If Not HasValidElevations() Then
            Throw New InvalidOperationException("Generated landforms contain an invalid elevation step.")
        End If
    End Sub

    ''' <summary>
    ''' fromCrest is the signed distance from the bent crest line; the result is never above 5.
    ''' </summary>
    Private Shared Function InlandHeight(along As Double, across As Double, phase As Double,
                                         fromCrest As Double, hasScarp As Boolean) As Double
        ' Rolling contours between about -0.79 and 1.29 give low ground its texture.
        Dim contours As Double = 0.25 + 0.6 * Math.Sin(0.18 * along + phase) +
            0.44 * Math.Sin(0.21 * across - phase)
        ' Regions without a scarp get a broader, lower crest instead of a single graduated
        ' ridge line.
        Dim fieldHeight As Double = 4.35 - 0.55 * Math.Abs(fromCrest) - 0.105 * Math.Abs(along)
        If Not hasScarp Then
            Dim outsideBroadCrest As Double = Math.Max(0, Math.Abs(fromCrest) - 2.5)
            Dim outsidePlain As Double = Math.Max(0, Math.Abs(along + 1.5) - 4)
            ' Flat 3.2 within 2.5 of the crest and for along between −5.5 and 2.5, falling away
            ' outside that box.
            fieldHeight = 3.2 - 0.55 * outsideBroadCrest - 0.31 * outsidePlain
        End If
        ' Lowest (−2.05) at fromCrest 10.8 and along 2. Through the Min below, it caps the
        ' contours near that line.
        Dim mountainRange As Double = -2.05 + 0.47 * Math.Abs(fromCrest - 10.8) +
            0.056 * Math.Abs(along - 2)
        Dim combinedHeight As Double = Math.Max(fieldHeight, Math.Min(contours, mountainRange))
        ' On the scarp's low side the height gains up to one extra step. For example, along = 5
        ' and fromCrest = −2 give broom 2.8 and scarp 1.02, so the boost is 1.
        If hasScarp AndAlso fromCrest <= 0 Then
            Dim broom As Double = (8 - Math.Abs(along - 5)) * 0.35
            Dim scarp As Double = (fromCrest + 5) * 0.34
            combinedHeight += Math.Max(0, Math.Min(1, Math.Min(broom, scarp)))
        End If
        Return Math.Min(5, combinedHeight)
    End Function

    Private Sub NormalizeLandforms()
        ' Lower every hex that stands more than one step above a neighbor, spreading the
        ' change outward until no such step remains.
        Dim normalizedQueue As New Queue(Of Point)()
        For row = 0 To Height - 1
            For column = 0 To Width - 1
                ' Every land hex is a starting point, because any of them may be too far below a
                ' neighbour.
                If tiles(column, row) <> TerrainKind.Unknown Then normalizedQueue.Enqueue(New Point(column, row))
            Next
        Next
        Do While normalizedQueue.Count > 0
            Dim current As Point = normalizedQueue.Dequeue()
            ' Neighbours may stand at most one above the current hex. For example, a hex at 1
            ' lowers a neighbour at 4 to 2, and that neighbour is queued so its own neighbours are
            ' capped at 3.
            Dim deepest As Integer = GroundElevationAt(current.X, current.Y) + 1
            For Each neighbor In HexRulesClass.Neighbors(current)
                If Contains(neighbor) AndAlso GroundElevationAt(neighbor.X, neighbor.Y) > deepest Then
                    ' Heights only decrease, so the loop ends. Water stays at 0 and never exceeds
                    ' the cap next to land.
                    groundElevations(neighbor.X, neighbor.Y) = deepest
                    normalizedQueue.Enqueue(neighbor)
                End If
            Next
        Loop
        ' A land hex whose neighbors all share one height different from its own takes that
        ' height, so no single-hex pit or knoll remains.
        For row = 1 To Height - 2
            For column = 1 To Width - 2
                If tiles(column, row) = TerrainKind.Unknown Then Continue For
                ' The east neighbour's height is the one candidate; the hex takes it only if all
                ' six neighbours share it. This can undo part of the one-step smoothing, and the
                ' final check allows two steps.
                Dim neighborheight As Integer = groundElevations(column + 1, row)
                If neighborheight = groundElevations(column, row) Then Continue For
                Dim surrounded As Boolean = True

                For Each neighbor In HexRulesClass.Neighbors(New Point(column, row))
                    If groundElevations(neighbor.X, neighbor.Y) <> neighborheight Then
                        surrounded = False
                        Exit For
                    End If
                Next
                If surrounded Then
                    groundElevations(column, row) = neighborheight
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Multi-source breadth-first search: every water hex starts at 0, and each land hex gets one
    ''' more than the first neighbour that reaches it. That is the hex step count to the nearest
    ''' water.
    ''' </summary>
    Private Function DistancesFromSea() As Integer(,)
        Dim distances As Integer(,) = New Integer(Width - 1, Height - 1) {}
        Dim fromSeaQueue As New Queue(Of Point)()
        For y = 0 To Height - 1
            For x = 0 To Width - 1
                If tiles(x, y) = TerrainKind.Unknown Then
                    fromSeaQueue.Enqueue(New Point(x, y))
                Else
                    ' -1 marks land not yet reached. Land with no path to water keeps it.
                    distances(x, y) = -1
                End If
            Next
        Next
        Do While fromSeaQueue.Count > 0
            Dim current As Point = fromSeaQueue.Dequeue()
            For Each neighbor In HexRulesClass.Neighbors(current)
                If Contains(neighbor) AndAlso distances(neighbor.X, neighbor.Y) < 0 Then
                    distances(neighbor.X, neighbor.Y) = distances(current.X, current.Y) + 1
                    fromSeaQueue.Enqueue(neighbor)
                End If
            Next
        Loop
        Return distances
    End Function

    Private Function GenerateForestPlants(column As Integer, row As Integer) As PlantPlacement()
        ' The seed depends only on the map seed and the hex position, so the same hex always grows
        ' the same forest.
        Dim hexIndex As Integer = row * Width + column
        Dim hexSeed As Integer =
            CInt(((CLng(mapSeed) * 397L + hexIndex * 104729L) And 2147483647L))
        Dim hexRandom As New Random(hexSeed)
        ' Four draws of one to three plants give each forest hex four to twelve distinct
        ' placements.
        Dim trees As Integer = 0
        For index = 1 To 4
            trees += hexRandom.Next(1, 4)
        Next
        Dim hexTileGeometry As New HexTileGeometry(0)
        Dim plants As PlantPlacement() = New PlantPlacement(trees - 1) {}
        Dim used As New HashSet(Of Point)()

        ' Keep plants physically inside the hexagon silhouette, sampling from the texture-sized
        ' source pool without locking it to the rendered tile's final pixel size.
        Dim finalPlant As Integer = 0
        Dim largeTrees As Integer = 0

        Do While finalPlant < plants.Length
            ' Rejection sampling: points outside the row's hexagon inset or already taken are
            ' drawn again. This relies on the tile having more distinct inner points than the
            ' twelve-plant maximum.
            Dim x As Integer = hexRandom.Next(hexTileGeometry.Size)
            Dim y As Integer = hexRandom.Next(hexTileGeometry.Size)
            Dim inset As Integer = hexTileGeometry.HorizontalInset(y)
            If x < inset OrElse x >= hexTileGeometry.Size - inset Then
                Continue Do
            End If

            Dim position As New Point(x, y)
            If Not used.Add(position) Then
                Continue Do
            End If

            Dim minimumKind As PlantKind = If(largeTrees < MaximumLargeTreesPerHex, PlantKind.Tree,
                PlantKind.SmallTree)
            ' The draw runs from the minimum kind up to but excluding 3. Once two Trees are
            ' placed, the lower bound moves to Branches so no further Tree can appear.
            Dim kind As PlantKind = CType(hexRandom.Next(CInt(minimumKind), 3), PlantKind)
            If kind = PlantKind.Tree Then
                largeTrees += 1
            End If

            ' Each plant also gets a third value in 0–255 from the same per-hex stream, so it
            ' repeats exactly across regenerations.
            plants(finalPlant) = New PlantPlacement(position, kind, hexRandom.Next(256))
            finalPlant += 1
        Loop
        Return plants
    End Function
End Class
