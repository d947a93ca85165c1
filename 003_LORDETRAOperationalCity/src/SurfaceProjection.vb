' Turns each cell's ground elevation into a vertical lift and a precomputed prism shape recording
' which edges drop away, so renderers can place points, corners and figures on raised terrain. The
' constructor builds a prism for each cell once, from elevations and edge kinds. Lift queries then
' subtract the prism's drop at a local point from the cell's center lift, and LiftAtWorldPoint
' first works out which hex a world point falls in.
Imports System.Drawing
Imports LORDETRA.Core
Imports LORDETRA.Terrain

''' <summary>
''' Hosts the terrain projection shared by the map renderers.
''' </summary>
Friend NotInheritable Class SurfaceProjection
    Public Const MaximumPrismLift As Integer = 72

    ''' <summary>
    ''' This zoom-0 geometry serves the world-space queries Center, LiftAt and LiftAtWorldPoint.
    ''' </summary>
    Private Shared ReadOnly baseTile As New HexTileGeometry(0)

    Private ReadOnly prismTiles As PrismShape(,)

    Public Sub New(map As PlayerMapView)

        ' Map must be assigned before the loop because BuildPrism reads it.
        Me.Map = map
        ' The array is indexed as column then row, and cells without elevation hold Nothing.
        prismTiles = New PrismShape(map.Width - 1, map.Height - 1) {}
        For row = 0 To map.Height - 1 : For column = 0 To map.Width - 1 : prismTiles(column, row) = BuildPrism(column, row) : Next : Next

    End Sub

    Public ReadOnly Map As PlayerMapView

    Private Shared Function PrismLift(height As Integer) As Integer
        ' Each level adds 8 lift pixels, clamped to ±72, with the product computed in Long: 4
        ' gives 32, 10 gives 72 and −20 gives −72.
        Return CInt(Math.Max(-MaximumPrismLift, Math.Min(MaximumPrismLift, height * 8L)))
    End Function

    Private Function BuildPrism(column As Integer, row As Integer) As PrismShape

        Dim level = Map.GroundElevationAt(column, row)
        If Not level.HasValue Then Return Nothing

        Dim sidesBelow, openings, diagonalOpenings, halfSteps, steepEdges, flatEdges As Integer

        ' Only neighbors inside the map that are strictly lower than this cell set bits, so
        ' every mask describes downhill sides only.
        For side = 0 To 5
            Dim neighbor = TerrainArt.NeighborAcrossEdge(column, row, side)
            If Not IsInside(neighbor) Then Continue For
            Dim neighborLevel = Map.GroundElevationAt(neighbor.X, neighbor.Y)
            If Not neighborLevel.HasValue OrElse neighborLevel.Value >= level.Value Then Continue For

            Dim sideMask = 1 << side
            ' Because lifts are clamped, levels 12 and 10 both lift 72 and count as flat, yet
            ' their raw difference of 2 still marks a half step. A drop of 16 or more, meaning
            ' two unclamped levels, is steep.
            Dim drop = PrismLift(level.Value) - PrismLift(neighborLevel.Value)
            If drop = 0 Then flatEdges = flatEdges Or sideMask
            If drop >= 16 Then steepEdges = steepEdges Or sideMask
            If CLng(level.Value) - neighborLevel.Value >= 2L Then halfSteps = halfSteps Or sideMask
            Select Case Map.EdgeAt(column, row, side)
                Case TerrainEdgeKind.Cliff
                    sidesBelow = sidesBelow Or (1 << side)
                Case TerrainEdgeKind.Slope
                    openings = openings Or (1 << side)
            End Select
        Next

        ' Each corner lies between side firstSide and the side before it. It gets a diagonal
        ' opening only when one of the pair is a non-flat ridge, neither is a stream, and the
        ' edge between the two neighbors is a ridge or a road.
        For firstSide = 0 To 5

            Dim secondSide = (firstSide + 5) Mod 6
            Dim sidePair = 1 << secondSide Or 1 << firstSide
            If (sidesBelow And Not flatEdges And sidePair) = 0 OrElse (openings And sidePair) <> 0 Then Continue For
            Dim first = TerrainArt.NeighborAcrossEdge(column, row, secondSide)
            Dim second = TerrainArt.NeighborAcrossEdge(column, row, firstSide)
            Dim betweenKind = Map.EdgeBetween(first, second)
            If betweenKind = TerrainEdgeKind.Cliff OrElse betweenKind = TerrainEdgeKind.Slope Then diagonalOpenings = diagonalOpenings Or (1 << firstSide)
        Next

        Return New PrismShape(sidesBelow, openings, diagonalOpenings, halfSteps, steepEdges, flatEdges)

    End Function

    Public Function PrismAt(column As Integer, row As Integer) As PrismShape

        Return prismTiles(column, row)

    End Function

    Private Shared Function ScaleLift(pixels As Integer, geometry As HexTileGeometry) As Integer

        Return CInt(pixels * geometry.Size / 128.0)

    End Function

    Public Function CenterLift(column As Integer, row As Integer, geometry As HexTileGeometry) As Integer

        ' A missing elevation counts as level 0, and the lift scales linearly with the tile
        ' Size.
        Return ScaleLift(PrismLift(Map.GroundElevationAt(column, row).GetValueOrDefault()), geometry)

    End Function

    Private Function IsInside(cell As Point) As Boolean
        Return cell.X >= 0 AndAlso cell.X < Map.Width AndAlso cell.Y >= 0 AndAlso cell.Y < Map.Height
    End Function

    Public Function Center(cell As Point) As Point

        Dim location = HexMapView.HexCenter(cell)
        ' Lift raises the point, so it is subtracted from Y.
        location.Y -= CenterLift(cell.X, cell.Y, baseTile)
        Return location

    End Function

    Public Function Corner(column As Integer, row As Integer, index As Integer, geometry As HexTileGeometry) As Point

        ' centerX and centerY are the top-left of the cell's box, raised by the lift. Corners
        ' run clockwise from the top point, and any index outside 0 to 4 yields the upper-left
        ' corner.
        Dim centerX = column * geometry.Size + PlayerMapView.RowOffset(row, geometry)
        Dim centerY = row * geometry.RowStep - CenterLift(column, row, geometry)
        Select Case index
            Case 0 : Return New Point(centerX + geometry.HalfSize, centerY)
            Case 1 : Return New Point(centerX + geometry.Size, centerY + geometry.CapHeight)
            Case 2 : Return New Point(centerX + geometry.Size, centerY + geometry.RowStep)
            Case 3 : Return New Point(centerX + geometry.HalfSize, centerY + geometry.Size)
            Case 4 : Return New Point(centerX, centerY + geometry.RowStep)
            Case Else : Return New Point(centerX, centerY + geometry.CapHeight)
        End Select
    End Function

    Public Function LiftAt(column As Integer, row As Integer, localX As Double, localY As Double) As Double

        Dim prism = PrismAt(column, row)

        ' The height at a point is the cell's center lift minus the prism's drop at that local
        ' point.
        Return CenterLift(column, row, baseTile) - prism.DropAt(localX, localY)

    End Function

    ''' <summary>Lift beneath a world-space point, e.g. a rendered figure.</summary>
    Public Function LiftAtWorldPoint(x As Double, y As Double) As Double
        ' A point can lie in the box of its own row or of the row above, so both are tried,
        ' its own row first. A point is inside a hex when its distance from the box's middle
        ' is at most twice its distance to the box's top or bottom, so 10 below the top, up to
        ' 20 either side qualifies.
        For row = CInt(Math.Floor(y / baseTile.RowStep)) To CInt(Math.Floor(y / baseTile.RowStep)) - 1 Step -1
            If row < 0 OrElse row >= Map.Height Then Continue For
            Dim localX = x - PlayerMapView.RowOffset(row, baseTile)
            Dim column = CInt(Math.Floor(localX / baseTile.Size))
            If column < 0 OrElse column >= Map.Width Then Continue For
            Dim insetX = localX - column * baseTile.Size
            Dim insetY = y - row * baseTile.RowStep
            Dim margin = Math.Min(insetY, baseTile.Size - insetY)
            If margin < 0.0 OrElse Math.Abs(insetX - baseTile.HalfSize) > 2.0 * margin Then Continue For

            Return LiftAt(column, row, insetX, insetY)
        Next

        ' Points that lie over no cell get no lift.
        Return 0.0
    End Function

End Class
