' Grades sea depth by breadth-first search: one pass marks every sea tile deepest and queues those
' beside in-map known land, then the queue spreads shallower values one ring at a time. terrainAt
' is read only for in-bounds positions.
Imports System.Drawing

'''<summary>Depth of each sea tile in rings outward from the coast: sea tiles
'''touching land are 0, each ring further out one deeper, down to -4.</summary>
Public Module SeaDepthChart

    Public Function Build(width As Integer, height As Integer,
        terrainAt As Func(Of Integer, Integer, TerrainKind)) As SByte(,)
        ' Non-sea tiles keep the default 0 and are never changed.
        Dim chart(width - 1, height - 1) As SByte

        'Sea tiles start at the deepest level; those beside known land are
        'the coastline and seed the rings
        Dim queue As New Queue(Of Point)()
        For row As Integer = 0 To height - 1
            For column As Integer = 0 To width - 1
                If terrainAt(column, row) <> TerrainKind.Sea Then Continue For

                chart(column, row) = -4
                For edge As Integer = 0 To 5
                    Dim neighbor As Point = TerrainArt.NeighborAcrossEdge(column,
                        row, edge)
                    If neighbor.X < 0 OrElse neighbor.Y < 0 OrElse
                        neighbor.X >= width OrElse neighbor.Y >= height Then
                        Continue For
                    End If
                    Dim kind As TerrainKind = terrainAt(neighbor.X, neighbor.Y)
                    ' Unknown tiles and off-map positions do not count as coast.
                    If kind <> TerrainKind.Unknown AndAlso
                        kind <> TerrainKind.Sea Then
                        chart(column, row) = 0
                        queue.Enqueue(New Point(column, row))
                        Exit For
                    End If
                Next
            Next
        Next

        Do While queue.Count > 0
            Dim tile As Point = queue.Dequeue()
            Dim depth As SByte = CSByte(chart(tile.X, tile.Y) - 1S)
            ' A tile at -3 would give -4, which every untouched sea tile already has, so rings
            ' stop there: coast 0, then -1, -2 and -3.
            If depth <= -4 Then Continue Do

            For edge As Integer = 0 To 5
                Dim neighbor As Point = TerrainArt.NeighborAcrossEdge(tile.X,
                    tile.Y, edge)
                ' Only deeper neighbours are raised, so a tile's value only ever rises and ends at
                ' its shallowest ring.
                If neighbor.X >= 0 AndAlso neighbor.Y >= 0 AndAlso
                    neighbor.X < width AndAlso neighbor.Y < height AndAlso
                    chart(neighbor.X, neighbor.Y) < depth Then
                    chart(neighbor.X, neighbor.Y) = depth
                    queue.Enqueue(neighbor)
                End If
            Next
        Loop

        Return chart
    End Function
End Module
