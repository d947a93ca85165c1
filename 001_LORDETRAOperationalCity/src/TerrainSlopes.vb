' Records, for each hex edge between two cells one level apart, whether it reads as a slope or a
' cliff, keeping one bit per edge in a byte grid. Each edge is stored once. OwnedBit folds edges
' 3..5 onto the neighbor's edges 0..2, so SetSlope and KindAt use the same bit whichever side
' names the edge. KindAt reads the bits only after its height tests, so a flag matters only for a
' one-level step.
Imports System.Drawing
Imports LORDETRA.Terrain

''' <summary>The kind of a hex edge.</summary>
Public Enum TerrainEdgeKind
    Unknown
    Flat
    Slope
    Cliff
End Enum

''' <summary>Which hex edges are slopes: a flag per grid edge, stored once on the
''' owning cell and defaulting to cliff.</summary>
Public NotInheritable Class TerrainSlopes

    ' One bit per owned edge (0..2) for every hex; edges 3..5 are owned by the
    ' neighbor across them.
    Private ReadOnly flags(,) As Byte

    ''' <summary>
    ''' Defaults to a 100 by 100 grid. A cell or owning neighbor outside the grid throws
    ''' IndexOutOfRangeException when read or set.
    ''' </summary>
    Public Sub New()
        Me.New(100, 100)
    End Sub

    Public Sub New(width As Integer, height As Integer)
        ReDim flags(width - 1, height - 1)
    End Sub

    ''' <summary>Resolves an edge to its owning cell: edges 3..5 belong to the
    ''' neighbor across them, as its edges 0..2. Returns the bit.</summary>
    Private Shared Function OwnedBit(ByRef owner As Point, edge As Integer) As Byte
        ' Checked before the fold, so an edge outside 0..5 fails instead of shifting to a
        ' wrong bit.
        If edge < 0 OrElse edge > 5 Then Throw New ArgumentOutOfRangeException(NameOf(edge))
        If edge >= 3 Then
            ' Owner is ByRef, so the caller's point moves to the neighbor, which then indexes
            ' flags. Example: edge 4 of a cell becomes edge 1 of that neighbor, giving bit 2.
            owner = TerrainArt.NeighborAcrossEdge(owner.X, owner.Y, edge)
            edge -= 3
        End If
        Return CByte(1 << edge)
    End Function

    ''' <summary>The edge of <paramref name="first"/> that faces the adjacent
    ''' <paramref name="second"/>.</summary>
    Public Shared Function DirectionBetween(first As Point, second As Point) As Integer
        For direction = 0 To 5
            ' Returns the first of directions 0..5 whose neighbor equals second. A second that
            ' is not adjacent falls through to the throw.
            If TerrainArt.NeighborAcrossEdge(first.X, first.Y, direction) = second Then Return direction
        Next direction
        Throw New ArgumentException("A terrain edge must join neighboring hexes.", NameOf(second))
    End Function

    ''' <summary>How an edge reads: flat between cells of the same level, a cliff
    ''' at two or more levels apart, otherwise a slope where its flag is set and a
    ''' cliff where it is not.</summary>
    Public Function KindAt(cell As Point, edge As Integer, height As Integer,
                           neighborHeight As Integer) As TerrainEdgeKind
        ' Equal heights return Flat before OwnedBit runs, so an out-of-range edge goes
        ' unchecked on this path.
        If height = neighborHeight Then Return TerrainEdgeKind.Flat
        ' Widened to Long so the subtraction cannot overflow at the Integer extremes. Example:
        ' heights 3 and 1 differ by 2, which is a cliff whatever the flag.
        If Math.Abs(CLng(height) - CLng(neighborHeight)) >= 2 Then
            Return TerrainEdgeKind.Cliff
        End If
        Dim bit = OwnedBit(cell, edge)
        If (flags(cell.X, cell.Y) And bit) <> 0 Then
            Return TerrainEdgeKind.Slope
        End If
        Return TerrainEdgeKind.Cliff
    End Function

    ''' <summary>Marks an edge as a slope (present) or a cliff (absent).</summary>
    Public Sub SetSlope(cell As Point, edge As Integer, present As Boolean)
        Dim bit = OwnedBit(cell, edge)
        If present Then
            flags(cell.X, cell.Y) = CByte(flags(cell.X, cell.Y) Or bit)
        Else
            ' Clearing only the owned bit leaves the cell's other two edges as they were.
            flags(cell.X, cell.Y) = CByte(flags(cell.X, cell.Y) And Not bit)
        End If
    End Sub

End Class
