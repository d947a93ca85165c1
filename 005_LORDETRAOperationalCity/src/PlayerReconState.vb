' Tracks one player's view of a hex map in parallel arrays sized to the map. Each tile has an
' explored flag, the player's current recon points and a remembered copy of its terrain and
' plants. ClearCurrentSight resets sight, and Observe then raises the points on tiles in range of
' each viewing origin. Every tile that is seen is also written into memory. Visibility and unit
' detection are worked out from the current points. RevealWholeMap and RememberSurveyedMap mark
' tiles as known without any line-of-sight checks.
Imports System.Drawing

Imports LORDETRA.Core
Imports LORDETRA.Terrain

''' <summary>
''' Represents what a player has already explored and what they can currently see with their existing units.
''' </summary>
Public NotInheritable Class PlayerReconState

    Private ReadOnly map As HexMapData

    ' What the player has explored during the match and therefore "knows" about.
    Private ReadOnly explored As Boolean(,)
    ' The recon points with which the player currently sees each tile on the map.
    Private ReadOnly currentPoints As Integer(,)
    ' What the player remembers about explored tiles, potentially outdated.
    Friend ReadOnly RememberedTiles As Terrain.TerrainKind(,)
    ''' <summary>
    ''' Plants remembered per tile, taken from the map when the tile was last seen.
    ''' </summary>
    Friend ReadOnly RememberedPlants As PlantPlacement(,)()

    Friend Sub New(map As HexMapData)
        Me.map = map

        ' Arrays are sized Width by Height, so valid indices are 0 to Width-1 for columns and 0 to
        ' Height-1 for rows.
        Me.RememberedTiles = New Terrain.TerrainKind(map.Width - 1, map.Height - 1) {}
        Me.RememberedPlants = New PlantPlacement(map.Width - 1, map.Height - 1)() {}

        Me.explored = New Boolean(map.Width - 1, map.Height - 1) {}
        ' Points start at 0 rather than -1, so every tile counts as visible until
        ' ClearCurrentSight runs.
        Me.currentPoints = New Integer(map.Width - 1, map.Height - 1) {}
    End Sub

    Public Function PointsAt(column As Integer, row As Integer) As Integer
        Return Me.currentPoints(column, row)
    End Function

    Public Function IsExplored(column As Integer, row As Integer) As Boolean
        Return Me.explored(column, row)
    End Function

    ''' <summary>
    ''' Marks every tile explored and copies its present terrain, without changing current points.
    ''' </summary>
    Friend Sub RememberSurveyedMap()
        For row As Integer = 0 To map.Height - 1
            For column As Integer = 0 To map.Width - 1
                RememberTerrain(column, row)
            Next
        Next
    End Sub

    Friend Sub RememberTerrain(column As Integer, row As Integer)
        Me.explored(column, row) = True

        Me.RememberedTiles(column, row) = map.TerrainAt(column, row)
        Me.RememberedPlants(column, row) = map.PlantsAt(column, row)
    End Sub

    Public Function IsTerrainVisible(column As Integer, row As Integer) As Boolean
        ' -1 is the no-sight value written by ClearCurrentSight, so any value of 0 or more counts
        ' as visible.
        Return Me.PointsAt(column, row) > -1
    End Function

    Public Function CanSeeUnits(column As Integer, row As Integer) As Boolean
        Return Me.IsTerrainVisible(column, row) AndAlso
               ReconRulesClass.CanDetectUnits(map.CoverAt(column, row, Nothing), Me.PointsAt(column, row))
    End Function

    Friend Sub RevealWholeMap()
        For row As Integer = 0 To map.Height - 1
            For column As Integer = 0 To map.Width - 1
                ' Every tile is set to a fixed 9 points, and its terrain is remembered.
                Me.currentPoints(column, row) = 9
                RememberTerrain(column, row)
            Next
        Next
    End Sub

    Friend Sub ClearCurrentSight()
        For row As Integer = 0 To map.Height - 1
            For column As Integer = 0 To map.Width - 1
                ' Must run before a new round of Observe calls, because Observe only ever raises a
                ' tile's value.
                Me.currentPoints(column, row) = -1
            Next
        Next
    End Sub

    Friend Sub Observe(origin As Point, reconPoints As Integer,
                       Optional maxRange As Integer = Integer.MaxValue)
        ' A source with -1 points sees nothing, and an origin off the map is ignored.
        If reconPoints = -1 OrElse Not map.Contains(origin) Then Return

        ' maxRange caps how far sight reaches, but the points left are still counted from
        ' reconPoints. For example, with 5 points and maxRange 3, a tile at distance 2 gets 3
        ' points, and tiles at distance 4 are skipped.
        Dim losRange As Integer = Math.Min(reconPoints, maxRange)
        Dim deltaX As Integer = Math.Min(losRange, map.Width - 1)
        ' The scan covers a rectangle of losRange columns and rows on each side of the origin,
        ' clipped to the map. The distance check below then removes tiles that are too far away.
        Dim deltaY As Integer = Math.Min(losRange, map.Height - 1)

        For row As Integer = Math.Max(0, origin.Y - deltaY) To Math.Min(map.Height - 1, origin.Y + deltaY)
            For column As Integer = Math.Max(0, origin.X - deltaX) To Math.Min(map.Width - 1, origin.X + deltaX)
                Dim terrainAddress = New Point(column, row)
                Dim distance As Integer = HexRulesClass.Distance(origin, terrainAddress)
                If distance <= losRange Then
                    Dim pointsLeft As Integer = reconPoints - distance
                    ' Where several units see the same tile, the highest points are kept. The
                    ' line-of-sight test only runs when the tile would improve.
                    If pointsLeft > Me.currentPoints(column, row) AndAlso
                       ReconRulesClass.HasLineOfSight(map, origin, terrainAddress) Then
                        Me.currentPoints(column, row) = pointsLeft

                        RememberTerrain(column, row)
                    End If
                End If
            Next
        Next
    End Sub

End Class
