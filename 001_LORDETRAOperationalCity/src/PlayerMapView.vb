' Builds a fog-of-war filtered copy of the map once, at construction. Hidden cells become Unknown
' terrain with no elevation, plants or road bits. Road links survive only toward known in-bounds
' neighbours, elevations at water level are forced to 0, and slopes are kept only between two
' known cells. The query methods then read only these copies, and the sea-depth chart is built
' lazily from the filtered terrain on first request. The file also holds plain preview records for
' orders, attacks and line of sight, plus the hex drawing-size helpers.
Imports System.Collections.Generic
Imports System.Drawing
Imports LORDETRA.Terrain
''' <summary>Read-only projection passed to the client.</summary>
Public NotInheritable Class PlayerMapView
    ''' <summary>
    ''' ColumnCount and RowCount are used only by the one-argument SizeFor; an instance's Width and
    ''' Height come from its tiles array.
    ''' </summary>
    Public Const ColumnCount As Integer = 100, RowCount As Integer = 100, PlantPhaseCount As Integer = 256
    Public ReadOnly Property Width As Integer
    Public ReadOnly Property Height As Integer
    ''' <summary>
    ''' Nothing until the first SeaDepthAt call; it is built from TerrainAt, so hidden cells enter
    ''' the chart as Unknown terrain.
    ''' </summary>
    Private seaDepths(,) As SByte
    Public Function SeaDepthAt(x As Integer, y As Integer) As Integer
        ' The first call builds the chart for the whole Width by Height map, and later calls only
        ' index the cache; coordinates outside the map throw from the array access.
        If seaDepths Is Nothing Then seaDepths = SeaDepthChart.Build(Width, Height, AddressOf TerrainAt)
        Return seaDepths(x, y)
    End Function
    ''' <summary>
    ''' Allocated only when road data is supplied, with one bit per hex edge 0 to 5.
    ''' </summary>
    Private ReadOnly knownRoadLinks(,) As Byte
    Private ReadOnly tiles(,) As TerrainKind
    Private ReadOnly forestPlants(,)() As PlantPlacement
    ''' <summary>
    ''' Nothing marks a hidden cell; every known cell holds a value, 0 when it is at water level or
    ''' no elevations were given.
    ''' </summary>
    Private ReadOnly knownElevations(,) As Integer?
    ''' <summary>
    ''' Contains only slopes whose two end cells are both known to the player.
    ''' </summary>
    Private ReadOnly knownSlopes As TerrainSlopes
    Private ReadOnly visibility(,) As PlayerHexVisibility
    Public ReadOnly Property StartingCenter As Point

    ''' <summary>
    ''' A Nothing visibility grid is treated in the full constructor as every cell being
    ''' UnitsVisible.
    ''' </summary>
    Public Sub New(tiles(,) As TerrainKind, forestPlants(,)() As PlantPlacement, startingCenter As Point, visibility(,) As PlayerHexVisibility)
        Me.New(tiles, forestPlants, startingCenter, visibility, Nothing)
    End Sub
    Public Sub New(tiles(,) As TerrainKind, forestPlants(,)() As PlantPlacement, startingCenter As Point,
                   Optional visibility(,) As PlayerHexVisibility = Nothing, Optional groundElevations(,) As Integer = Nothing)
        ' Each shorter overload forwards to the next longer one, filling Nothing or 0, until the
        ' road-aware constructor does the work.
        Me.New(tiles, forestPlants, startingCenter, visibility, groundElevations, Nothing)
    End Sub
    Public Sub New(tiles(,) As TerrainKind, forestPlants(,)() As PlantPlacement, startingCenter As Point,
                   visibility(,) As PlayerHexVisibility, groundElevations(,) As Integer, slopes As TerrainSlopes)
        Me.New(tiles, forestPlants, startingCenter, visibility, groundElevations, slopes, 0)
    End Sub
    Public Sub New(tiles(,) As TerrainKind, forestPlants(,)() As PlantPlacement, startingCenter As Point,
                   visibility(,) As PlayerHexVisibility, groundElevations(,) As Integer, slopes As TerrainSlopes, landscapeSeed As Integer)
        Me.New(tiles, forestPlants, startingCenter, visibility, groundElevations, slopes, landscapeSeed, Nothing)
    End Sub
    Public ReadOnly Property LandscapeSeed As Integer
    ''' <summary>Bitmask of connected road directions known to the player.</summary>
    Public Function RoadMask(x As Integer, y As Integer) As Integer
        ' Without road data every direction is reported connected (63 sets bits 0 to 5); with road
        ' data a hidden cell returns 0.
        Return If(knownRoadLinks Is Nothing, 63, knownRoadLinks(x, y))
    End Function

    Public Sub New(tiles(,) As TerrainKind, forestPlants(,)() As PlantPlacement, startingCenter As Point,
                   visibility(,) As PlayerHexVisibility, groundElevations(,) As Integer, slopes As TerrainSlopes, landscapeSeed As Integer, roadLinks(,) As Byte)
        Me.LandscapeSeed = landscapeSeed
        ' The terrain array defines the map size, and every other input grid must match it.
        Me.Width = tiles.GetLength(0) : Me.Height = tiles.GetLength(1)
        If roadLinks IsNot Nothing Then knownRoadLinks = New Byte(Width - 1, Height - 1) {}
        Me.tiles = New TerrainKind(Width - 1, Height - 1) {}
        Me.forestPlants = New PlantPlacement(Width - 1, Height - 1)() {}
        Me.knownElevations = New Integer?(Width - 1, Height - 1) {}
        Me.visibility = New PlayerHexVisibility(Width - 1, Height - 1) {}
        Me.knownSlopes = New TerrainSlopes(Width, Height)
        ' These checks run after the copies are allocated; forestPlants is required, since reading
        ' its dimensions fails when it is Nothing.
        If forestPlants.GetLength(0) <> Width OrElse forestPlants.GetLength(1) <> Height Then Throw New ArgumentException("Plant placements must match the map dimensions.", NameOf(forestPlants))
        If visibility IsNot Nothing AndAlso (visibility.GetLength(0) <> Width OrElse visibility.GetLength(1) <> Height) Then Throw New ArgumentException("Visibility must match the map dimensions.", NameOf(visibility))
        If groundElevations IsNot Nothing AndAlso (groundElevations.GetLength(0) <> Width OrElse groundElevations.GetLength(1) <> Height) Then Throw New ArgumentException("Elevations must match the map dimensions.", NameOf(groundElevations))
        Me.StartingCenter = startingCenter
        For y As Integer = 0 To Height - 1
            For x As Integer = 0 To Width - 1
                ' A missing visibility grid makes every cell fully visible, so the view then
                ' mirrors the input unfiltered.
                Dim cellVisibility = If(visibility Is Nothing, PlayerHexVisibility.UnitsVisible, visibility(x, y))
                Me.visibility(x, y) = cellVisibility
                ' Hidden cells keep the array defaults: Nothing elevation, no plant array and no
                ' road bits.
                If cellVisibility = PlayerHexVisibility.Unexplored Then
                    Me.tiles(x, y) = TerrainKind.Unknown
                Else
                    Me.tiles(x, y) = tiles(x, y)
                    If roadLinks IsNot Nothing Then
                        For edge As Integer = 0 To 5
                            ' Each set bit is tested on its own; for example, a mask of 5 links
                            ' edges 0 and 2.
                            If (roadLinks(x, y) And (1 << edge)) <> 0 Then
                                Dim neighbor = TerrainArt.NeighborAcrossEdge(x, y, edge)
                                ' A link is dropped when its neighbour lies off the map or is
                                ' hidden, so roads cannot reveal unknown cells.
                                If neighbor.X >= 0 AndAlso neighbor.Y >= 0 AndAlso neighbor.X < Width AndAlso neighbor.Y < Height AndAlso
                                        (visibility Is Nothing OrElse visibility(neighbor.X, neighbor.Y) <> PlayerHexVisibility.Unexplored) Then
                                    knownRoadLinks(x, y) = CByte(knownRoadLinks(x, y) Or (1 << edge))
                                End If
                            End If
                        Next
                    End If
                    ' Water-level terrain and missing elevation input both give 0, so a known cell
                    ' never keeps Nothing here.
                    Me.knownElevations(x, y) = If(groundElevations Is Nothing OrElse TerrainArt.AtWaterLevel(tiles(x, y)), 0, groundElevations(x, y))
                    Dim placements = forestPlants(x, y)
                    ' Cloning keeps later edits to the caller's placement arrays out of the view;
                    ' placements are structures, so the elements are copied too.
                    If placements IsNot Nothing Then Me.forestPlants(x, y) = CType(placements.Clone(), PlantPlacement())
                End If
            Next
        Next
        ' Without slope data the filtered set stays empty, and EdgeAt then decides edges from
        ' elevations through that empty set.
        If slopes Is Nothing Then Return
        For y As Integer = 0 To Height - 1
            For x As Integer = 0 To Width - 1
                Dim elevation = knownElevations(x, y)
                If Not elevation.HasValue Then Continue For
                Dim position As New Point(x, y)
                ' Only directions 0 to 2 are queried and set from each cell.
                For direction As Integer = 0 To 2
                    Dim neighbor = TerrainArt.NeighborAcrossEdge(x, y, direction)
                    If Not IsInside(neighbor) Then Continue For
                    Dim neighborElevation = knownElevations(neighbor.X, neighbor.Y)
                    ' A slope is copied only when both ends have a known elevation and the source
                    ' reports Slope for that edge.
                    If neighborElevation.HasValue AndAlso slopes.KindAt(position, direction, elevation.Value, neighborElevation.Value) = TerrainEdgeKind.Slope Then knownSlopes.SetSlope(position, direction, True)
                Next
            Next
        Next
    End Sub

    Private Function IsInside(cell As Point) As Boolean
        Return cell.X >= 0 AndAlso cell.X < Width AndAlso cell.Y >= 0 AndAlso cell.Y < Height
    End Function
    ''' <summary>
    ''' Returns Unknown when either point is off the map; otherwise the direction from first to
    ''' second selects the edge.
    ''' </summary>
    Public Function EdgeBetween(first As Point, second As Point) As TerrainEdgeKind
        If Not IsInside(first) OrElse Not IsInside(second) Then Return TerrainEdgeKind.Unknown
        Return EdgeAt(first.X, first.Y, TerrainSlopes.DirectionBetween(first, second))
    End Function
    Public Function EdgeAt(column As Integer, row As Integer, edge As Integer) As TerrainEdgeKind
        Dim cell As New Point(column, row), neighbor = TerrainArt.NeighborAcrossEdge(column, row, edge)
        ' Returns Unknown when either end is off the map or hidden; otherwise the edge is judged
        ' from the filtered slopes and both known elevations.
        If Not IsInside(cell) OrElse Not IsInside(neighbor) Then Return TerrainEdgeKind.Unknown
        Dim cellElevation = knownElevations(column, row), neighborElevation = knownElevations(neighbor.X, neighbor.Y)
        If Not cellElevation.HasValue OrElse Not neighborElevation.HasValue Then Return TerrainEdgeKind.Unknown
        Return knownSlopes.KindAt(cell, edge, cellElevation.Value, neighborElevation.Value)
    End Function
    Public Function TerrainAt(column As Integer, row As Integer) As TerrainKind
        ' There is no bounds check, so coordinates outside the map throw; this also holds for the
        ' accessors below.
        Return tiles(column, row)
    End Function
    Public Function GroundElevationAt(column As Integer, row As Integer) As Integer?
        Return knownElevations(column, row)
    End Function
    Public Function GetHexVisibility(column As Integer, row As Integer) As PlayerHexVisibility
        Return visibility(column, row)
    End Function
    Public Function PlantCountAt(column As Integer, row As Integer) As Integer
        Dim placements = forestPlants(column, row)
        Return If(placements Is Nothing, 0, placements.Length)
    End Function
    Public Function PlantAt(column As Integer, row As Integer, index As Integer) As PlantPlacement
        ' Throws for a cell without plants, including hidden cells, so callers should check
        ' PlantCountAt first.
        Return forestPlants(column, row)(index)
    End Function
    ''' <summary>Full drawing size for the given tile geometry.</summary>
    Public Function SizeAt(geometry As HexTileGeometry) As Size
        Return SizeFor(geometry, Width, Height)
    End Function
    Public Shared Function SizeFor(geometry As HexTileGeometry) As Size
        Return SizeFor(geometry, ColumnCount, RowCount)
    End Function
    Public Shared Function SizeFor(geometry As HexTileGeometry, width As Integer, height As Integer) As Size
        ' The extra HalfSize in the width covers the shifted odd rows. For example, width 100,
        ' Size 20 and HalfSize 10 give 2010; height 100 and RowStep 15 give 99 * 15 + 20 = 1505.
        Return New Size(width * geometry.Size + geometry.HalfSize, (height - 1) * geometry.RowStep + geometry.Size)
    End Function
    ''' <summary>Horizontal offset for the given row.</summary>
    Public Shared Function RowOffset(row As Integer, geometry As HexTileGeometry) As Integer
        ' Odd rows shift right by HalfSize and even rows not at all; VB Mod keeps the sign, so a
        ' negative odd row gives minus HalfSize.
        Return (row Mod 2) * geometry.HalfSize
    End Function
End Class
''' <summary>
''' One plant drawn inside a cell, with its position, kind and phase stored unchanged.
''' </summary>
Public Structure PlantPlacement
    Public ReadOnly Position As Point
    Public ReadOnly Kind As PlantKind
    Public ReadOnly Phase As Integer
    Public Sub New(position As Point, kind As PlantKind, phase As Integer)
        Me.Position = position : Me.Kind = kind : Me.Phase = phase
    End Sub
End Structure
''' <summary>
''' Result of checking an order without carrying it out; Path is never Nothing because a missing
''' path becomes an empty array.
''' </summary>
Public NotInheritable Class PlayerOrderPreview
    Public ReadOnly Property Succeeded As Boolean
    Public ReadOnly Property Message As String
    Public ReadOnly Property APCost As Integer
    Public ReadOnly Property RemainingAP As Integer
    Public ReadOnly Property IsEstimated As Boolean
    Public ReadOnly Property Path As IReadOnlyList(Of Point)
    Public ReadOnly Property ShowMapArrow As Boolean
    Public ReadOnly Property Combat As PlayerAttackPreview
    Public Sub New(succeeded As Boolean, message As String, apCost As Integer, remainingAP As Integer,
                   Optional combat As PlayerAttackPreview = Nothing, Optional estimated As Boolean = False,
                   Optional path As IReadOnlyList(Of Point) = Nothing, Optional showMapArrow As Boolean = True)
        Me.Succeeded = succeeded : Me.ShowMapArrow = showMapArrow : Me.Message = message : Me.APCost = apCost
        Me.RemainingAP = remainingAP
        Me.IsEstimated = estimated
        Me.Combat = combat
        Me.Path = If(path, Array.Empty(Of Point)())
    End Sub
End Class
''' <summary>
''' Combat numbers shown before an attack, stored exactly as given.
''' </summary>
Public NotInheritable Class PlayerAttackPreview
    Public ReadOnly Property TargetName As String
    Public ReadOnly Property TargetIndividualCount As Integer
    Public ReadOnly Property TargetPosition As Point
    Public ReadOnly Property Range As Integer
    Public ReadOnly Property ForestCount As Integer
    Public ReadOnly Property UphillFire As Boolean
    Public ReadOnly Property HitProbability As Double
    Public ReadOnly Property TargetCanRespond As Boolean
    Public ReadOnly Property CumulativeEffectiveAttack As Double
    Public Sub New(targetName As String, targetIndividualCount As Integer, targetPosition As Point, range As Integer, forestCount As Integer, hitProbability As Double, targetCanRespond As Boolean, cumulativeEffectiveAttack As Double, Optional uphillFire As Boolean = False)
        Me.TargetName = targetName : Me.TargetIndividualCount = targetIndividualCount : Me.TargetPosition = targetPosition : Me.Range = range : Me.ForestCount = forestCount : Me.UphillFire = uphillFire
        Me.HitProbability = hitProbability : Me.TargetCanRespond = targetCanRespond : Me.CumulativeEffectiveAttack = cumulativeEffectiveAttack
    End Sub
End Class
''' <summary>
''' Result of a line-of-sight check between two cells, with the recon budget and any blocking cell.
''' </summary>
Public NotInheritable Class PlayerSightPreview
    Public ReadOnly Property Origin As Point
    Public ReadOnly Property Target As Point
    Public ReadOnly Property Distance As Integer
    Public ReadOnly Property ReconPoints As Integer
    Public ReadOnly Property MaximumRange As Integer
    Public ReadOnly Property RemainingPoints As Integer
    Public ReadOnly Property RequiredUnitPoints As Integer?
    Public ReadOnly Property Status As PlayerSightStatus
    Public ReadOnly Property Visibility As PlayerHexVisibility
    Public ReadOnly Property Obstruction As Point?

    Public Sub New(origin As Point, target As Point, distance As Integer, reconPoints As Integer, requiredUnitPoints As Integer?, status As PlayerSightStatus, visibility As PlayerHexVisibility, Optional obstruction As Point? = Nothing, Optional ByVal obstructionFraction As Double? = Nothing, Optional maximumRange As Integer? = Nothing)
        Me.Origin = origin
        Me.Target = target
        Me.Distance = distance
        Me.ReconPoints = reconPoints
        ' Without an explicit maximum range, the recon points serve as the range.
        Me.MaximumRange = If(maximumRange, reconPoints)
        ' Goes negative when the target lies beyond the recon points; for example, 5 points at
        ' distance 7 leave -2.
        Me.RemainingPoints = reconPoints - distance
        Me.RequiredUnitPoints = requiredUnitPoints
        Me.Status = status
        Me.Visibility = visibility
        Me.Obstruction = obstruction
        ' Set here although the property is declared below the constructor.
        Me.ObstructionFraction = obstructionFraction
    End Sub

    Public ReadOnly Property ObstructionFraction As Double?
End Class
