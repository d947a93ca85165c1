' Describes one six-sided terrain tile as six bit masks, where bit n marks ground edge n, and
' turns them into triangles for hit testing and height lookup. A table built once holds a triangle
' list for every combination of edge, edge kind, corner flags and drop level, and Facets reads the
' masks to pick one list per edge. ContainsPixel tests those triangles in screen space, where a
' vertex's Drop moves it down, while DropAt tests grass triangles in flat tile space and
' interpolates their Drop. PrismFacet stores both signed areas up front so each test only divides.
Imports System
Imports System.Collections.Generic

''' <summary>The six edge conditions that define a theme-free rectangular prism.</summary>
Public Structure PrismShape
    ''' <summary>The pixel size of one tile in screen space.</summary>
    Public Const TileSize As Integer = 128
    ''' <summary>The pixel drop from one cliff ledge to the next.</summary>
    Public Const StepHeight As Integer = 8

    ''' <summary>
    ''' ContainsPixel stops at the first hit, so this order never changes its True or False result.
    ''' </summary>
    Public Shared ReadOnly DrawingOrder As IReadOnlyList(Of Integer) =
        Array.AsReadOnly(New Integer() {5, 0, 4, 1, 3, 2})

    ''' <summary>
    ''' Indexed by edge 0-5, kind 0-3, corner flags 0-3 and drop level 0-2, so 288 lists are built
    ''' once for the whole type.
    ''' </summary>
    Private Shared ReadOnly templates(,,,)() As PrismFacet = BuildTemplates()

    ''' <summary>
    ''' Facets reads only bits 0 to 5 of these masks, one bit per edge.
    ''' </summary>
    Public ReadOnly Slopes As Integer
    Public ReadOnly Cliffs As Integer
    Public ReadOnly RoundedCorners As Integer
    Public ReadOnly TallCliffs As Integer
    Public ReadOnly DoubleDrops As Integer
    Public ReadOnly LevelEdges As Integer

    Public Sub New(ByVal slopes As Integer, ByVal cliffs As Integer, Optional ByVal roundedCorners As Integer = 0,
        Optional ByVal tallCliffs As Integer = 0, Optional ByVal doubleDrops As Integer = 0,
        Optional ByVal levelEdges As Integer = 0)
        Me.Slopes = slopes
        Me.Cliffs = cliffs
        Me.RoundedCorners = roundedCorners
        Me.TallCliffs = tallCliffs
        Me.DoubleDrops = doubleDrops
        Me.LevelEdges = levelEdges
    End Sub

    ''' <summary>
    ''' Only Slopes and Cliffs are consulted, so a tile marked only with tall cliffs or rounded
    ''' corners still counts as flat.
    ''' </summary>
    Public ReadOnly Property IsFlat() As Boolean
        Get
            Return (Slopes Or Cliffs) = 0
        End Get
    End Property

    ''' <summary>Copies the prebuilt sectors for one logical ground edge.</summary>
    Public Function Facets(ByVal edge As Integer) As PrismFacet()
        Dim bit As Integer = 1 << edge
        ' A slope (1) beats a tall cliff (3), which beats a cliff (2), so an edge set in both
        ' Slopes and Cliffs is built as a slope; an unmarked edge is 0.
        Dim kind As Integer = If((Slopes And bit) <> 0, 1, If((TallCliffs And bit) <> 0, 3, If((Cliffs And bit) <> 0, 2, 0)))
        ' Bit 1 comes from this edge's own RoundedCorners bit and bit 2 from the next edge's,
        ' wrapping; e.g. RoundedCorners = 1 gives edge 0 ends 1 and edge 5 ends 2.
        Dim ends As Integer = (If((RoundedCorners And bit) <> 0, 1, 0) Or
                               If((RoundedCorners And (1 << ((edge + 1) Mod 6))) <> 0, 2, 0))
        ' A LevelEdges bit wins over DoubleDrops; level 0, 1 or 2 becomes a display drop of 0, 8
        ' or 16 pixels.
        Dim redirect As Integer = If((LevelEdges And bit) <> 0, 0, If((DoubleDrops And bit) <> 0, 2, 1))

        ' Returns the table's array itself, shared by every shape that maps to the same four
        ' indices; edge must be 0 to 5 to stay inside the table.
        Return templates(edge, kind, ends, redirect)
    End Function

    Public Function ContainsPixel(ByVal x As Double, ByVal y As Double) As Boolean
        Dim wb As Double, wc As Double
        For Each edge In DrawingOrder
            For Each facet In Facets(edge)
                ' True selects screen-space areas and ScreenY, so triangles with a Drop are hit
                ' where they sit lower on screen.
                If facet.Weights(x, y, True, wb, wc) Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>Finds the real visible grass surface, because drops from thin cliffs are not displayed.</summary>
    Public Function DropAt(ByVal x As Double, ByVal y As Double) As Double
        ' With no slope bits the answer is 0 at once, even where corner flags built grass strips
        ' that carry a drop.
        If Slopes = 0 Then Return 0
        Dim wb As Double, wc As Double
        For edge As Integer = 0 To 5
            For Each facet In Facets(edge)
                ' Only Grass is tested, in flat tile space, edges 0 to 5 in turn; the first
                ' containing triangle gives the answer and a point over no grass gives 0.
                If facet.Material = PrismMaterial.Grass AndAlso facet.Weights(x, y, False, wb, wc) Then
                    Return facet.Drop(wb, wc)
                End If
            Next
        Next
        Return 0
    End Function

    Private Shared Function BuildTemplates() As PrismFacet(,,,)()
        Dim result(5, 3, 3, 2)() As PrismFacet
        ' Corners in tile pixels run (64,0), (128,32), (128,96), (64,128), (0,96), (0,32),
        ' clockwise on screen; edge n joins corner n to corner n+1, wrapping.
        Dim cornerX() As Integer = {64, TileSize, TileSize, 64, 0, 0}
        Dim cornerY() As Integer = {0, 32, 96, TileSize, 96, 32}

        For edge As Integer = 0 To 5
            Dim cornerA As New PrismVertex(cornerX(edge), cornerY(edge), 0, 0, 0)
            Dim cornerB As New PrismVertex(cornerX((edge + 1) Mod 6), cornerY((edge + 1) Mod 6), 0, 0, 0)
            For kind As Integer = 0 To 3
                For ends As Integer = 0 To 3
                    For redirect As Integer = 0 To 2
                        ' redirect * 8 turns the drop level into the display drop in pixels.
                        result(edge, kind, ends, redirect) = BuildSector(cornerA, cornerB, kind, ends, redirect * 8)
                    Next
                Next
            Next
        Next
        Return result
    End Function

    Private Shared Function BuildSector(ByVal a As PrismVertex, ByVal z As PrismVertex,
        ByVal kind As Integer, ByVal ends As Integer, ByVal displayStep As Integer) As PrismFacet()
        ' (64,64) is the tile center, the shared apex of every Top triangle.
        Dim center As New PrismVertex(64, 64, 0, 0, 0)
        ' A plain edge with no corner flags is one Top triangle; the order center, a, z gives
        ' positive signed area, which Weights requires.
        If kind = 0 AndAlso ends = 0 Then Return New PrismFacet() {New PrismFacet(center, a, z, PrismMaterial.Top)}

        Dim parts As New List(Of PrismFacet)()
        Dim innerPoints(3) As PrismVertex
        Dim outerPoints(3) As PrismVertex
        Dim displayPoints(3) As PrismVertex
        ' Four points split the edge at 0, 23%, 77% and 100%, giving three segments.
        Dim fractions() As Double = {0, 0.23, 0.77, 1}
        For i As Integer = 0 To 3
            Dim t As Double = fractions(i)
            Dim px As Double = a.X + t * (z.X - a.X)
            Dim py As Double = a.Y + t * (z.Y - a.Y)
            Dim x As Double = px, y As Double = py
            ' The first point is affected by ends bit 1 and the last by ends bit 2.
            Dim squareEnd As Boolean = (i = 0 AndAlso (ends And 1) <> 0) OrElse (i = 3 AndAlso (ends And 2) <> 0)
            If squareEnd Then
                ' Pulls the end 31% toward the center; e.g. corner (64,0) becomes (64, 19.84).
                x += (64 - px) * 0.31
                y += (64 - py) * 0.31
            ElseIf i = 1 OrElse i = 2 Then
                ' Middle points move along the vector from edge midpoint to center, scaled 0.43
                ' for slopes, 0.15 tall cliffs, 0.075 cliffs, 0 plain; on edge 0 the midpoint is
                ' (96,16), so a slope shifts them by (-13.76, 20.64), taking the 23% point (78.72,
                ' 7.36) to (64.96, 28.0).
                Dim stepCurve As Double = If(kind = 3, 0.15, If(kind = 1, 0.43, If(kind = 2, 0.075, 0)))
                x += (64 - (a.X + z.X) / 2.0) * stepCurve
                y += (64 - (a.Y + z.Y) / 2.0) * stepCurve
            End If
            ' Outer points form the pulled-in line; inner points stay on the edge with V 0.28;
            ' display points also stay on the edge but take the display drop and V 1 unless the
            ' edge is plain and the end is not moved.
            outerPoints(i) = New PrismVertex(x, y, 0, t, 0)
            innerPoints(i) = New PrismVertex(px, py, 0, t, 0.28)
            displayPoints(i) = New PrismVertex(px, py, If(kind <> 0 OrElse squareEnd, displayStep, 0), t, If(kind <> 0 OrElse squareEnd, 1, 0))
        Next

        For i As Integer = 0 To 2
            ' Cliff kinds build two Rock strips. The edge-to-display strip has zero flat area,
            ' since both rows share X and Y, so only projected tests can hit it, and at drop level
            ' 0 it has no area at all.
            If kind >= 2 Then
                AddStrip(parts, innerPoints(i), innerPoints(i + 1), displayPoints(i), displayPoints(i + 1),
                    PrismMaterial.Rock)
                AddStrip(parts, outerPoints(i), outerPoints(i + 1), innerPoints(i), innerPoints(i + 1), PrismMaterial.Rock)
            Else
                ' Plain and slope edges get one Grass strip from the pulled-in line, Drop 0, out
                ' to the display points, whose Drop DropAt interpolates across it.
                AddStrip(parts, outerPoints(i), outerPoints(i + 1), displayPoints(i), displayPoints(i + 1),
                    PrismMaterial.Grass)
            End If
        Next
        ' Three Top triangles fan from the center to the pulled-in line.
        For i As Integer = 0 To 2
            parts.Add(New PrismFacet(center, outerPoints(i), outerPoints(i + 1), PrismMaterial.Top))
        Next
        Return parts.ToArray()
    End Function

    ''' <summary>
    ''' Splits the quad into two triangles sharing the innerA-outerB diagonal; both keep the
    ''' caller's winding, which must give positive area for Weights to hit them.
    ''' </summary>
    Private Shared Sub AddStrip(ByVal parts As List(Of PrismFacet), ByVal innerA As PrismVertex, ByVal innerB As PrismVertex,
        ByVal outerA As PrismVertex, ByVal outerB As PrismVertex, ByVal material As PrismMaterial)
        parts.Add(New PrismFacet(innerA, outerA, outerB, material))
        parts.Add(New PrismFacet(innerA, outerB, innerB, material))
    End Sub
End Structure

''' <summary>A theme-free point with tile-normalized texture coordinates.</summary>
Public Structure PrismVertex
    Public ReadOnly X As Double
    Public ReadOnly Y As Double
    Public ReadOnly Drop As Double
    Public ReadOnly U As Double
    Public ReadOnly V As Double

    Public Sub New(ByVal x As Double, ByVal y As Double, Optional ByVal drop As Double = 0,
        Optional ByVal u As Double = 0, Optional ByVal v As Double = 0)
        Me.X = x
        Me.Y = y
        Me.Drop = drop
        Me.U = u
        Me.V = v
    End Sub

    ''' <summary>
    ''' Y moved down by Drop, used when testing in screen space.
    ''' </summary>
    Public ReadOnly Property ScreenY() As Double
        Get
            Return Y + Drop
        End Get
    End Property
End Structure

''' <summary>A material-bearing triangle of a rectangular prism.</summary>
Public Structure PrismFacet
    Public ReadOnly A As PrismVertex
    Public ReadOnly B As PrismVertex
    Public ReadOnly C As PrismVertex
    Public ReadOnly Material As PrismMaterial
    ''' <summary>
    ''' Twice the signed triangle area, for flat Y and for ScreenY; positive means clockwise on
    ''' screen.
    ''' </summary>
    Private ReadOnly logicalArea As Double
    Private ReadOnly screenArea As Double

    Public Sub New(ByVal a As PrismVertex, ByVal b As PrismVertex, ByVal c As PrismVertex,
        ByVal material As PrismMaterial)
        Me.A = a
        Me.B = b
        Me.C = c
        Me.Material = material
        logicalArea = (b.X - a.X) * (c.Y - a.Y) - (c.X - a.X) * (b.Y - a.Y)
        screenArea = (b.X - a.X) * (c.ScreenY - a.ScreenY) - (c.X - a.X) * (b.ScreenY - a.ScreenY)
    End Sub

    Public Function Weights(ByVal x As Double, ByVal y As Double, ByVal projected As Boolean,
        ByRef wb As Double, ByRef wc As Double) As Boolean
        Dim area As Double = If(projected, screenArea, logicalArea)
        ' Degenerate triangles and those wound the other way never report a hit, and wb and wc are
        ' then left as passed in.
        If area < 0.000001 Then Return False
        Dim ay As Double = If(projected, A.ScreenY, A.Y)
        Dim byy As Double = If(projected, B.ScreenY, B.Y)
        Dim cy As Double = If(projected, C.ScreenY, C.Y)
        ' Barycentric weights of B and C by Cramer's rule, with A's weight 1 - wb - wc; e.g.
        ' triangle (0,0),(10,0),(0,10) and point (2,3) give wb 0.2 and wc 0.3.
        wb = ((x - A.X) * (cy - ay) - (C.X - A.X) * (y - ay)) / area
        wc = ((B.X - A.X) * (y - ay) - (x - A.X) * (byy - ay)) / area
        ' The 1e-7 tolerance keeps points on a shared edge inside both neighbouring triangles.
        Return wb >= -0.0000001 AndAlso wc >= -0.0000001 AndAlso wb + wc <= 1.0000001
    End Function

    Public Function Drop(ByVal wb As Double, ByVal wc As Double) As Double
        ' Same weights applied to the vertices' Drop; e.g. drops 0, 8, 8 with wb 0.2 and wc 0.3
        ' give 4.
        Return A.Drop + wb * (B.Drop - A.Drop) + wc * (C.Drop - A.Drop)
    End Function
End Structure
