' Sets island elevations in two passes. BuildHighlands assigns level 0, 1 or 2 by noise
' percentiles, pins routes and camps to 1 and river channels to 0, and adds one deliberate cliff
' spur. It then raises single hexes to level 1 until every land hex is reachable from home with no
' step of more than one level. When the maximum elevation exceeds 2, RaiseSummits lifts a few
' peaks, and every target is then clamped to the maximum and written to the map.
Imports System.Drawing
Imports LORDETRA.Terrain

Partial Public NotInheritable Class ProceduralScenarioClass
    Inherits BaseScenarioClass

#Region "Highlands"

    ''' <summary>Raises hills and mountains by seeded noise, keeping routes and camps on
    ''' low ground and river channels flat, and makes sure every land hex stays
    ''' reachable from home in steps of at most one level.</summary>
    Private Sub BuildHighlands(map As HexMapData, land As HashSet(Of Point), network As Dictionary(Of Point, TerrainKind),
                               camps As HashSet(Of Point), home As Point, amount As MountainAmount, random As Random)
        ' Noise with a control point every fifth of the height, between 2 and 7 hexes apart.
        Dim field = NoiseField(map.Width, map.Height, Math.Max(2, Math.Min(7, map.Height \ 5)), random)
        Dim targets As New Dictionary(Of Point, Integer)()
        Dim claims As New HashSet(Of Point)(network.Keys.Concat(camps))
        Dim channels As New HashSet(Of Point)(network.Where(Function(pair) TerrainArt.RiverChannel(pair.Value)).Select(Function(pair) pair.Key))
        ' Hubs are route or camp hexes next to a bridge, and they cannot be the high hex of
        ' the spur.
        Dim hubs As New HashSet(Of Point)()
        For Each pair In network
            If pair.Value <> TerrainKind.Bridge Then Continue For
            For Each n In HexRulesClass.Neighbors(pair.Key)
                If claims.Contains(n) Then hubs.Add(n)
            Next
        Next
        Dim scores As New Dictionary(Of Point, Double)()
        For Each point In land
            scores(point) = LandscapeScore(field, point)
        Next

        Dim ordered = scores.Values.OrderBy(Function(v) v).ToArray()
        Dim fraction As Double
        Select Case amount
            Case MountainAmount.High : fraction = 0.5
            Case MountainAmount.Low : fraction = 0.88
            Case Else : fraction = 0.72
        End Select
        ' Percentile cuts: with 100 land hexes, colline is the score at index 40, and sierra
        ' is at index 49 for Many, 87 for Few and 71 otherwise.
        Dim colline = ordered(ordered.Length * 4 \ 10)
        Dim sierra = ordered(CInt(Math.Floor((ordered.Length - 1) * fraction)))

        For Each point In land
            ' Later rules override earlier ones: claims are forced to 1, natural forest to at
            ' least 1, and channels to 0.
            Dim raise = If(scores(point) >= sierra, 2, If(scores(point) > colline, 1, 0))
            If claims.Contains(point) Then raise = 1
            If map.NaturalTerrainAt(point.X, point.Y) = TerrainKind.Forest Then raise = Math.Max(1, raise)
            If channels.Contains(point) Then raise = 0
            targets.Add(point, raise)
        Next

        ' One spur: a high holdfast beside a low hex, with a hill flanking both.
        Dim bestSpur = Double.MinValue
        Dim holdfast, lift, summit As Point
        ' The spur pairs a hex that is not a channel or hub with a neighbour that is a channel
        ' or not natural forest, skipping pairs that are both road or both river. A third hex
        ' flanking both becomes the summit. The largest score drop wins, less penalties for
        ' claimed hexes.
        For Each deeper In land
            If channels.Contains(deeper) OrElse hubs.Contains(deeper) Then Continue For
            Dim around = HexRulesClass.Neighbors(deeper)
            For direction = 0 To 5
                Dim n = around(direction)
                If land.Contains(n) AndAlso
                   (channels.Contains(n) OrElse map.NaturalTerrainAt(n.X, n.Y) <> TerrainKind.Forest) Then
                    Dim deeperKind, nextKind As TerrainKind
                    If Not network.TryGetValue(deeper, deeperKind) OrElse Not network.TryGetValue(n, nextKind) OrElse
                       ((Not TerrainArt.CarriesRoad(deeperKind) OrElse Not TerrainArt.CarriesRoad(nextKind)) AndAlso
                        (Not TerrainArt.RiverChannel(deeperKind) OrElse Not TerrainArt.RiverChannel(nextKind))) Then
                        For Each side In {(direction + 5) Mod 6, (direction + 1) Mod 6}
                            Dim top = around(side)
                            If Not channels.Contains(top) AndAlso land.Contains(top) Then
                                Dim score = scores(deeper) - scores(n) + If(claims.Contains(deeper), -3, 0) +
                                            If(claims.Contains(n), -2, 0)
                                If score > bestSpur Then
                                    bestSpur = score
                                    holdfast = deeper
                                    lift = n
                                    summit = top
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        Next
        ' The spur's pair and all channels are claimed, so the levelling below never changes
        ' them.
        Dim claimed As New HashSet(Of Point)(channels)
        If bestSpur > Double.MinValue Then
            targets(holdfast) = 2
            targets(lift) = 0
            targets(summit) = 1
            claimed.Add(holdfast) : claimed.Add(lift)
        End If

        ' Repeat: flood from home over steps of at most one level. If any land is left out,
        ' set one unclaimed hex on the boundary to 1, which lies within one of any level from
        ' 0 to 2, and flood again.
        Do
            Dim close = New HashSet(Of Point) From {home}
            Dim cleared As New Queue(Of Point)(close)
            Do While cleared.Count > 0
                Dim cell = cleared.Dequeue()
                For Each neighbor In HexRulesClass.Neighbors(cell)
                    If land.Contains(neighbor) AndAlso Not close.Contains(neighbor) AndAlso
                       Math.Abs(targets(cell) - targets(neighbor)) <= 1 Then
                        close.Add(neighbor)
                        cleared.Enqueue(neighbor)
                    End If
                Next
            Loop
            If close.Count = land.Count Then Exit Do

            ' Level one step between the reached area and the rest of the land.
            Dim flank As Point? = Nothing
            For Each p In close
                For Each forward In HexRulesClass.Neighbors(p)
                    If land.Contains(forward) AndAlso Not close.Contains(forward) Then
                        If Not claimed.Contains(forward) Then
                            flank = forward
                        ElseIf Not claimed.Contains(p) Then
                            flank = p
                        End If
                        If flank.HasValue Then Exit For
                    End If
                Next
                If flank.HasValue Then Exit For
            Next
            ' Thrown only when every boundary pair is claimed on both sides.
            If Not flank.HasValue Then Throw New InvalidOperationException("No land approach to the highlands.")
            targets(flank.Value) = 1
        Loop

        If settings.MaxElevation > 2 Then RaiseSummits(map, land, channels, targets, scores, amount)
        For Each marked In targets
            ' Clamping here lets levels 1 and 2 fall to the map's maximum.
            map.SetScenarioElevation(marked.Key.X, marked.Key.Y, Math.Min(marked.Value, settings.MaxElevation))
        Next
    End Sub

    ''' <summary>Raises a few summits far from water and channels, with slopes falling
    ''' one level per hex around each.</summary>
    Private Sub RaiseSummits(map As HexMapData, land As HashSet(Of Point), channels As HashSet(Of Point),
                             heights As Dictionary(Of Point, Integer), scores As Dictionary(Of Point, Double),
                             amount As MountainAmount)
        ' height is the distance from the nearest water, channel or off-land hex, capped at
        ' MaxElevation. Hexes beyond the map edge do not count as water.
        Dim height(map.Width - 1, map.Height - 1) As Integer
        Dim frontier As New Queue(Of Point)()
        For y = 0 To map.Height - 1
            For x = 0 To map.Width - 1
                Dim p As New Point(x, y)
                If Not land.Contains(p) OrElse channels.Contains(p) Then
                    frontier.Enqueue(p)
                Else
                    height(x, y) = settings.MaxElevation
                End If
            Next
        Next
        Do While frontier.Count > 0
            Dim cell = frontier.Dequeue()
            For Each reach In HexRulesClass.Neighbors(cell)
                If map.Contains(reach) AndAlso height(reach.X, reach.Y) > height(cell.X, cell.Y) + 1 Then
                    height(reach.X, reach.Y) = height(cell.X, cell.Y) + 1
                    frontier.Enqueue(reach)
                End If
            Next
        Loop
        Dim summits As New List(Of Point)()
        ' One summit per span land hexes, plus one: 400 hexes at Normal give 3.
        Dim span = If(amount = MountainAmount.High, 90, If(amount = MountainAmount.Medium, 180, 360))
        Dim range = 1 + land.Count \ span
        For Each point In land.OrderByDescending(Function(p) height(p.X, p.Y)).ThenByDescending(Function(p) scores(p)).ThenBy(Function(p) p.Y).ThenBy(Function(p) p.X)
            ' Candidates run from the highest cap down. Nothing at height 2 or below
            ' qualifies, and summits stay MaxElevation + 2 hexes apart.
            If height(point.X, point.Y) <= 2 Then Exit For
            If summits.Any(Function(other) HexRulesClass.Distance(other, point) < settings.MaxElevation + 2) Then _
                Continue For
            summits.Add(point)
            If summits.Count >= range Then Exit For
        Next
        For Each point In land
            For Each top In summits
                Dim summit = height(top.X, top.Y) - HexRulesClass.Distance(point, top)
                ' Each land hex rises to the highest summit cone over it, falling one level
                ' per hex, never above its own cap and never below its current target. With a
                ' cap of 3, a summit of 4 two hexes away gives 2.
                heights(point) = Math.Max(heights(point), Math.Min(height(point.X, point.Y), summit))
            Next
        Next
    End Sub

#End Region
End Class
