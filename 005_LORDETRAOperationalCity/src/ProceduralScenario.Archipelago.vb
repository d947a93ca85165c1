' Builds multi-island worlds and picks coastal homes, deployment hexes, roads and rivers.
' GrowIslands first tries ScatterIslands, which places island centres at random with a reserved
' band of water and grows them with IslandGrowth. Failing that, it uses PackedIslands, which cuts
' the map into separated rectangular tracts. Either way it needs one water body touching every
' island before it chooses ports and berths. BuildRoutes links each island's objectives with
' cheapest paths from RouteDistances, then asks BuildRiverCourse for a river descending by coastal
' depth to the open sea, crossing roads only where CrossingsFit allows.
Imports System.Drawing
Imports LORDETRA.Terrain

Partial Public NotInheritable Class ProceduralScenarioClass
    Inherits BaseScenarioClass

#Region "Water fields and archipelagos"

    ''' <summary>Scatters the islands over the map, keeping a band of water of the given
    ''' width around each, or returns Nothing when they do not fit.</summary>
    Private Function ScatterIslands(map As HexMapData, random As Random, gap As Integer) As List(Of HashSet(Of Point))
        Dim islandCount = settings.Islands
        Dim bounds As New Rectangle(0, 0, map.Width, map.Height)
        ' A one-hex water rim is kept on seas of 55 percent or more, when the map is at least
        ' 8 hexes across.
        If settings.SeaPercent >= 55 AndAlso Math.Min(map.Width, map.Height) >= 8 Then bounds.Inflate(-1, -1)
        ' Weights lie between 1 and about 11. They are sorted so that island 0 gets the
        ' largest share of the land beyond the starting tiles.
        Dim weights = Enumerable.Range(1, islandCount).Select(Function(n) Math.Exp(2.4 * random.NextDouble())).
            OrderByDescending(Function(v) v).ToArray()
        Dim sizes = StartingIslandSizes()
        Dim total = sizes.Sum()
        Dim weightSum = weights.Sum()
        Dim noise = NoiseField(map.Width, map.Height, 2, random)
        Dim growths As New List(Of IslandGrowth)()
        ' Bit i of a hex is set when island i has reserved it. An island may take a hex only
        ' if no other island's bit is set there.
        Dim blocked(map.Width - 1, map.Height - 1) As Integer
        ' The reserved offsets around a hex, one set for even rows and one for odd rows.
        Dim buffers As New List(Of Point())()
        For parity = 0 To 1
            Dim offsets As New List(Of Point)()
            For dy = -gap To gap
                For dx = -gap To gap
                    ' In offset coordinates, the hexes within gap differ by row parity, hence
                    ' two tables. Gap 1 yields the hex itself and its six neighbours.
                    If HexRulesClass.Distance(New Point(0, parity), New Point(dx, parity + dy)) <= gap Then
                        offsets.Add(New Point(dx, dy))
                    End If
                Next
            Next
            buffers.Add(offsets.ToArray())
        Next

        Dim best As Point
        For index = 0 To islandCount - 1
            ' Starting tiles plus a weight-proportional share of the rest. With two islands,
            ' 100 land hexes and weights 8 and 2, island 0 wants 2 + 96 × 0.8 = 78.8.
            Dim desired = sizes(index) + (targetLand - total) * weights(index) / weightSum
            Dim radius = Math.Sqrt(desired / Math.PI)
            Dim bestScore = Double.MinValue
            ' 55 random tries. Each free hex is scored by clearance: its distance to the edge
            ' of the bounds relative to the radius (capped at 1.8), and for each island
            ' already placed, the room beyond the water band relative to the two radii. Up to
            ' 0.5 of jitter is added.
            For attempt = 1 To 55
                Dim candidate As New Point(random.Next(bounds.Left, bounds.Right), random.Next(bounds.Top, bounds.Bottom))
                If blocked(candidate.X, candidate.Y) = 0 Then
                    Dim edge = Math.Min(Math.Min(candidate.X - bounds.Left, bounds.Right - 1 - candidate.X),
                                        Math.Min(candidate.Y - bounds.Top, bounds.Bottom - 1 - candidate.Y))
                    Dim clearance = Math.Min(1.8, (edge + 1.0) / radius)
                    For Each other In growths
                        clearance = Math.Min(clearance, (HexRulesClass.Distance(candidate, other.Center) - gap) / (radius + other.Radius))
                    Next
                    Dim score = clearance + random.NextDouble() * 0.5
                    If score > bestScore Then
                        bestScore = score
                        best = candidate
                    End If
                End If
            Next
            ' None of the 55 tries hit a free hex.
            If bestScore = Double.MinValue Then Return Nothing
            Dim growth As New IslandGrowth(bounds, best, desired, noise, random)
            growths.Add(growth)
            ReserveWater(best, index, blocked, buffers, bounds)
            ' Islands that start with two tiles grow their second one now, before later
            ' centres are chosen. Failure abandons the whole scatter.
            If sizes(index) <> 1 Then
                Dim mask = Not (1 << index)
                If Not growth.GrowOne(Function(p) (blocked(p.X, p.Y) And mask) = 0) Then Return Nothing
                ReserveWater(growth.LastTile, index, blocked, buffers, bounds)
            End If
        Next

        ' The island with the largest weight per tile grows next.
        Dim exhausted(islandCount - 1) As Boolean
        ' total starts at the starting tile sum, which matches the tiles grown so far.
        Do While total < targetLand
            Dim chosen = -1
            Dim bestRatio = Double.MinValue
            ' Picks the non-exhausted island with the most weight per tile, with ties going to
            ' the lower index. Weights 6 and 2 with 3 and 1 tiles both give 2, so island 0
            ' grows.
            For i = 0 To islandCount - 1
                Dim ratio = weights(i) / growths(i).Land.Count
                If Not exhausted(i) AndAlso ratio > bestRatio Then
                    chosen = i
                    bestRatio = ratio
                End If
            Next
            ' Every island is boxed in.
            If chosen < 0 Then Return Nothing
            Dim growth = growths(chosen)
            Dim mask = Not (1 << chosen)
            If growth.GrowOne(Function(p) (blocked(p.X, p.Y) And mask) = 0) Then
                ReserveWater(growth.LastTile, chosen, blocked, buffers, bounds)
                total += 1
            Else
                ' A failed GrowOne means no allowed hex is left for that island, so it is not
                ' tried again.
                exhausted(chosen) = True
            End If
        Loop
        Return growths.Select(Function(c) c.Land).ToList()
    End Function

    ''' <summary>Marks the water around a hex as reserved against every other island.</summary>
    Private Shared Sub ReserveWater(cell As Point, owner As Integer, blocked As Integer(,),
                                    buffers As List(Of Point()), bounds As Rectangle)
        ' Offsets are chosen by the centre hex's row parity. Offsets that fall outside the
        ' bounds are skipped.
        For Each offset In buffers(cell.Y And 1)
            Dim x = cell.X + offset.X
            Dim y = cell.Y + offset.Y
            If bounds.Contains(x, y) Then blocked(x, y) = blocked(x, y) Or 1 << owner
        Next
    End Sub

    ''' <summary>Grows the islands, then moves both homes to the best port of their own
    ''' island on the shared ocean and picks a berth beside each.</summary>
    Private Function GrowIslands(map As HexMapData, random As Random, ByRef west As Point,
                                 ByRef east As Point, ByRef westBerth As Point,
                                 ByRef eastBerth As Point) As List(Of HashSet(Of Point))
        Dim islandCount = settings.Islands
        Dim islands As List(Of HashSet(Of Point)) = Nothing
        Dim ocean As HashSet(Of Point) = Nothing
        ' Scattering is tried only from 20 percent sea upward.
        If settings.SeaPercent >= 20 Then
            ' Scattered islands keep a water gap that shrinks on the second attempt.
            Dim averageWidth = Math.Sqrt(CDbl(map.Width * map.Height) / islandCount)
            ' The gap grows with the square of the sea share. A 30 by 20 map with 3 islands
            ' has an average width of about 14.1: 40 percent sea gives floor(1.09) = 1, and 60
            ' percent gives floor(2.44) = 2.
            Dim oceanRadius = Math.Max(1, CInt(Math.Floor(
                              0.48 * averageWidth * (settings.SeaPercent / 100) ^ 2)))
            For attempt = 1 To 2
                islands = ScatterIslands(map, random, oceanRadius)
                If islands IsNot Nothing Then
                    ' A scatter counts only if some water body touches every island.
                    ocean = SharedOcean(map, islands)
                    If ocean IsNot Nothing Then Exit For
                End If
                oceanRadius = Math.Max(1, oceanRadius - 1)
            Next
        End If
        If ocean Is Nothing Then
            ' Packed tracts are used when the sea is under 20 percent or both scatters fail.
            islands = PackedIslands(map, random)
            ocean = SharedOcean(map, islands)
        End If

        ' The original homes are kept as targets, because west and east are overwritten below.
        Dim westStart = west, eastStart = east
        ' Ports are island hexes next to the shared ocean.
        Dim ports = islands.Select(Function(group) group.Where(
            Function(p) HexRulesClass.Neighbors(p).Any(AddressOf ocean.Contains)).ToArray()).ToArray()
        Dim westIsland = -1
        Dim bestWestDistance = Double.MaxValue
        For i = 0 To islandCount - 1
            ' Single-tile islands cannot host a home.
            If islands(i).Count >= 2 Then
                Dim port = BestPort(ports(i), islands(i), westStart)
                ' Larger islands are slightly preferred.
                Dim distance = HexRulesClass.Distance(port, westStart) _
                               - Math.Min(5.0, Math.Sqrt(CDbl(islands(i).Count)) * 0.55)
                ' A 25-tile island gets 0.55 × 5 = 2.75 hexes of credit. The credit stops at
                ' 5, which is reached at about 83 tiles.
                If distance < bestWestDistance Then
                    bestWestDistance = distance
                    west = port
                    westIsland = i
                End If
            End If
        Next
        ' The west berth is the first ocean neighbour of the chosen port, and every port has
        ' at least one.
        Dim berth = HexRulesClass.Neighbors(west).First(AddressOf ocean.Contains)

        Dim bestEastDistance = Double.MaxValue
        For i = 0 To islandCount - 1
            If i <> westIsland AndAlso islands(i).Count >= 2 Then
                ' The rival must sit on another island and have ocean access other than the
                ' west berth.
                Dim rivalPorts = ports(i).Where(Function(p) HexRulesClass.Neighbors(p).Any(
                    Function(n) n <> berth AndAlso ocean.Contains(n))).ToArray()
                If rivalPorts.Length = 0 Then Continue For
                Dim port = BestPort(rivalPorts, islands(i), eastStart)
                Dim distance = HexRulesClass.Distance(port, eastStart) -
                               Math.Min(5.0, Math.Sqrt(CDbl(islands(i).Count)) * 0.55)
                If distance < bestEastDistance Then
                    bestEastDistance = distance
                    east = port
                End If
            End If
        Next
        westBerth = berth
        ' The rival's berth is the free water hex farthest from the first home.
        eastBerth = HexRulesClass.Neighbors(east).
            Where(Function(p) p <> berth AndAlso ocean.Contains(p)).
            OrderByDescending(Function(p) HexRulesClass.Distance(p, westStart)).First()
        Return islands
    End Function

    ''' <summary>Packs the islands into rectangular tracts laid out in bands across the
    ''' map, then grows each island inside its tract to its share of the land.</summary>
    Private Function PackedIslands(map As HexMapData, random As Random) _
        As List(Of HashSet(Of Point))
        Dim hull = settings.MapSize
        Dim alternate = New Size(hull.Height, hull.Width)
        ' A band count of 0 rules that orientation out. When both orientations work, a coin
        ' flip picks one.
        Dim streamwiseOfHull = ProceduralScenarioSettings.IslandBands(hull, settings.Islands, targetLand)
        Dim streamwiseOfAlternate = ProceduralScenarioSettings.IslandBands(alternate, settings.Islands, targetLand)
        Dim acrosswise = streamwiseOfHull = 0 OrElse (streamwiseOfAlternate > 0 AndAlso
                                               random.Next(2) = 0)
        ' Working in the swapped size lets one loop lay bands in either direction. x indexes
        ' across the bands and y along them, and they are mapped back to map axes when each
        ' tract is built.
        If acrosswise Then
            hull = alternate
            streamwiseOfHull = streamwiseOfAlternate
        End If
        Dim islandCount = settings.Islands
        ' Band widths share the height minus one-hex gaps between bands. A single band instead
        ' gets a one-hex margin before it, since x starts at 1.
        Dim bandWidths = DivideSpan(hull.Height - Math.Max(1,
                                    streamwiseOfHull - 1), streamwiseOfHull, random)
        Dim tracts As New List(Of Rectangle)()
        Dim x = If(streamwiseOfHull = 1, 1, 0)
        Dim offset = random.Next(streamwiseOfHull)
        For band = 0 To streamwiseOfHull - 1
            ' Each band gets islandCount \ bands islands, and a random rotation decides which
            ' bands take the remainder. The counts sum to islandCount, giving one tract per
            ' island: 5 islands in 2 bands split 2 and 3.
            Dim count = islandCount \ streamwiseOfHull + If((band + offset) Mod streamwiseOfHull < islandCount Mod streamwiseOfHull, 1, 0)
            ' More than two bands also leave a one-hex margin at the start of each band.
            Dim acrossMargin = If(streamwiseOfHull > 2, 1, 0)
            Dim lengths = DivideSpan(hull.Width - acrossMargin - (count - 1), count, random)
            Dim y = acrossMargin
            For Each length In lengths
                Dim bounds = If(acrosswise, New Rectangle(x, y, bandWidths(band), length),
                                New Rectangle(y, x, length, bandWidths(band)))
                tracts.Add(bounds)
                ' One hex of water between consecutive tracts, and between bands, keeps the
                ' islands apart.
                y += length + 1
            Next
            x += bandWidths(band) + 1
        Next

        ' Land is shared out by tract area weighted with a random factor.
        Dim areas = tracts.Select(Function(r) r.Width * r.Height).ToArray()
        ' Land goes out one hex at a time to the tract with the highest density per (desired +
        ' 1), never beyond a tract's area. Larger tracts, and those with a luckier random
        ' factor, get more.
        Dim density = areas.Select(Function(a) a * Math.Exp(2.8 * random.NextDouble())).ToArray()
        Dim desired = StartingIslandSizes()
        For n = desired.Sum() + 1 To targetLand
            Dim chosen As Integer = -1
            Dim deficit As Double = Double.MinValue
            For i = 0 To islandCount - 1
                If desired(i) < areas(i) AndAlso density(i) / (desired(i) + 1) > deficit Then
                    chosen = i
                    deficit = density(i) / (desired(i) + 1)
                End If
            Next
            desired(chosen) += 1
        Next

        Dim noise = NoiseField(map.Width, map.Height, 2, random)
        Dim result As New List(Of HashSet(Of Point))()
        For i = 0 To islandCount - 1
            Dim tract = tracts(i)
            Dim center As New Point(tract.Left + random.Next(tract.Width),
                                    tract.Top + random.Next(tract.Height))
            ' Each island grows freely inside its tract from a random centre until it reaches
            ' its share.
            Dim growth As New IslandGrowth(tract, center, desired(i), noise, random)
            Do While growth.Land.Count < desired(i)
                growth.GrowOne(Nothing)
            Loop
            result.Add(growth.Land)
        Next
        Return result
    End Function

    ''' <summary>The starting tile count per island: two where the land allows it, else one.</summary>
    Private Function StartingIslandSizes() As Integer()
        ' With 4 islands and 6 land hexes, baseline is 2, giving {2, 2, 1, 1}. With 100 land
        ' hexes, all four start at 2.
        Dim baseline = Math.Min(settings.Islands, targetLand - settings.Islands)
        Return Enumerable.Range(0, settings.Islands).Select(Function(i) If(i < baseline, 2, 1)).ToArray()
    End Function

    ''' <summary>The largest connected body of water that touches every island, or Nothing
    ''' when there is none.</summary>
    Private Shared Function SharedOcean(map As HexMapData,
                                        islands As List(Of HashSet(Of Point))) As HashSet(Of Point)
        ' Starts from every non-island hex, then peels off connected water bodies one at a
        ' time.
        Dim water As New HashSet(Of Point)()
        For y = 0 To map.Height - 1
            For x = 0 To map.Width - 1
                water.Add(New Point(x, y))
            Next
        Next
        For Each group In islands
            water.ExceptWith(group)
        Next
        Dim best As HashSet(Of Point) = Nothing
        ' Stops once the remaining water is too small to beat the best body found so far.
        Do While water.Count > If(best Is Nothing, 1, best.Count)
            Dim distance = LandDistances(water, water.First())
            Dim pool As New HashSet(Of Point)(distance.Keys)
            ' A body qualifies only if it has at least two hexes, is the largest so far, and
            ' borders every island.
            If pool.Count >= 2 AndAlso (best Is Nothing OrElse pool.Count > best.Count) AndAlso
               islands.All(Function(group) group.Any(
                   Function(p) HexRulesClass.Neighbors(p).Any(AddressOf pool.Contains))) Then best = pool
            water.ExceptWith(pool)
        Loop
        Return best
    End Function

    ''' <summary>The port nearest the target, preferring ports well embedded in their island.</summary>
    Private Shared Function BestPort(ports As Point(), island As HashSet(Of Point), target As Point) As Point
        ' Each island neighbour, up to three, takes 0.8 off the distance. A port 6 away with 3
        ' neighbours scores 3.6 and beats one 5 away with 1 neighbour at 4.2. OrderBy keeps
        ' array order on ties.
        Return ports.OrderBy(
            Function(p) HexRulesClass.Distance(p, target) -
                        0.8 * Math.Min(3, HexRulesClass.Neighbors(p).Count(AddressOf island.Contains))).First()
    End Function

    ''' <summary>Divides a length into pieces of nearly equal size with modest seeded variation.</summary>
    Private Shared Function DivideSpan(length As Integer, pieces As Integer, random As Random) As Integer()
        Dim result(), core, extra, start As Integer
        ' Splitting 19 into 2 gives a core of 9, with the one extra hex going to a random
        ' piece. The boundary then shifts by -2 to 2.
        core = length \ pieces
        result = Enumerable.Repeat(core, pieces).ToArray()
        extra = length Mod pieces
        start = random.Next(pieces)
        For i = 0 To extra - 1
            result((start + i) Mod pieces) += 1
        Next
        ' Shifting length between neighbours keeps the total unchanged.
        For index = 1 To pieces - 1
            ' Pieces under 4 long get no shift, though a draw is still taken.
            Dim shift = random.Next(-core \ 4, core \ 4 + 1)
            result(index - 1) += shift
            result(index) -= shift
        Next
        Return result
    End Function

    ''' <summary>Moves both homes onto the shores of one body of water, far enough apart;
    ''' without such water, onto the coast nearest each.</summary>
    Private Shared Sub ChooseCoastalCamps(map As HexMapData, land As HashSet(Of Point),
                                          ByRef west As Point, ByRef east As Point)
        ' Every hex on the map that is not land counts as water, lakes included.
        Dim water As New HashSet(Of Point)()
        For y = 0 To map.Height - 1
            For x = 0 To map.Width - 1
                Dim candidate As New Point(x, y)
                If Not land.Contains(candidate) Then water.Add(candidate)
            Next
        Next
        Dim homeA = west, homeB = east

        ' Each body of water is scored by its size and by how close its shores come to both homes.
        Dim bestLane = Double.MinValue
        ' Flood-fills one water body at a time, counting its hexes as basin and collecting the
        ' land hexes on its shore.
        Do While water.Count > 0
            Dim freeLane As New HashSet(Of Point)()
            Dim queue As New Queue(Of Point)()
            Dim cell = water.First()
            Dim basin = 0
            water.Remove(cell)
            queue.Enqueue(cell)
            Do While queue.Count > 0
                basin += 1
                For Each n In HexRulesClass.Neighbors(queue.Dequeue())
                    If land.Contains(n) Then freeLane.Add(n)
                    If water.Remove(n) Then queue.Enqueue(n)
                Next
            Loop
            If freeLane.Count <> 0 Then
                Dim westMouth = freeLane.OrderBy(Function(p) HexRulesClass.Distance(homeA, p)).First()
                Dim eastMouth = freeLane.OrderBy(Function(p) HexRulesClass.Distance(homeB, p)).First()
                ' The shore points nearest each home must be at least 3 apart, and at least
                ' half the distance between the homes.
                If HexRulesClass.Distance(westMouth, eastMouth) >= Math.Max(3,
                                                                            HexRulesClass.Distance(homeA, homeB) \ 2) Then
                    ' Larger bodies earn a logarithmic bonus, about 13.8 for 100 hexes, less
                    ' the distance each home has to move.
                    Dim scored = 3.0 * Math.Log(1 + basin) - HexRulesClass.Distance(homeA, westMouth) -
                                 HexRulesClass.Distance(homeB, eastMouth)
                    If scored > bestLane Then
                        bestLane = scored
                        west = westMouth
                        east = eastMouth
                    End If
                End If
            End If
        Loop

        ' No body qualified, so fall back to the plain coastline.
        If bestLane = Double.MinValue Then
            Dim coast = land.Where(Function(p) HexRulesClass.Neighbors(p).Any(
                Function(n) map.Contains(n) AndAlso Not land.Contains(n))).ToArray()
            Dim westShore = coast.Where(Function(p) HexRulesClass.Distance(p, homeA) < HexRulesClass.Distance(p, homeB)).
                OrderBy(Function(p) HexRulesClass.Distance(p, homeA))
            Dim eastShore = coast.Where(Function(p) HexRulesClass.Distance(p, homeB) < HexRulesClass.Distance(p, homeA)).
                OrderBy(Function(p) HexRulesClass.Distance(p, homeB))
            ' A home that lies off the land, possible when the continent grew from the map
            ' centre only, makes the first home take the coast hex nearest to it and the rival
            ' the coast hex farthest from that.
            If Not land.Contains(homeA) OrElse Not land.Contains(homeB) Then
                Dim nearest = coast.OrderBy(Function(p) HexRulesClass.Distance(homeA, p)).First()
                west = nearest
                east = coast.Where(Function(p) p <> nearest).
                    OrderByDescending(Function(p) HexRulesClass.Distance(nearest, p)).First()
                Return
            End If
            ' Otherwise each home takes the nearest coast hex strictly on its own side,
            ' keeping its old hex when there is none. The rival also stays 3 or more hexes
            ' from the first.
            Dim westCamp = westShore.DefaultIfEmpty(homeA).First()
            west = westCamp
            east = eastShore.Where(Function(p) HexRulesClass.Distance(p, westCamp) >= 3).DefaultIfEmpty(homeB).First()
        End If
    End Sub

    ''' <summary>The six deployment slots of a home: the home itself, then its land
    ''' neighbours on its own side, repeated as needed.</summary>
    Private Function ShoreSlots(land As HashSet(Of Point), home As Point, other As Point) As Point()
        ' Only land neighbours nearer this home than the other count as lanes.
        Dim lanes = HexRulesClass.Neighbors(home).Where(Function(p) land.Contains(p) AndAlso
                                                                      HexRulesClass.Distance(p, home) < HexRulesClass.Distance(p, other)).ToArray()
        Dim slots As Point() = New Point(5) {}
        slots(0) = home
        ' Up to two lanes on maps under 96 hexes, and up to five otherwise.
        Dim spread As Integer = Math.Min(lanes.Length, If(settings.MapSize.Width * settings.MapSize.Height < 96, 2, 5))
        ' Outposts are the bases beyond the two home bases. With 4 bases and 3 villages, the
        ' crowding limit below is 12 + 3 + 4 = 19 land hexes.
        Dim ownedBases = If(settings.Bases >= 2, settings.Bases - 2, settings.Bases)
        ' On crowded land all units share one neighbouring hex.
        If targetLand < 12 + settings.Villages + 2 * ownedBases Then _
            spread = Math.Min(spread, 1)
        ' Slots cycle through the lanes, so with 3 lanes slots 1 to 5 are lanes 0, 1, 2, 0, 1.
        ' With no lanes, every slot is the home.
        For i = 1 To slots.Length - 1
            slots(i) = If(spread = 0, home, lanes((i - 1) Mod spread))
        Next
        Return slots
    End Function

#End Region
#Region "Roads and rivers"

    ''' <summary>
    ''' Lays a road tree on one island plus a river and returns their terrain by hex. The tree
    ''' grows greedily: each round reruns RouteDistances from the whole network and adds the
    ''' cheapest path to the nearest pending objective or rival home. A base left without an
    ''' adjacent road keeps one neighbour in clear. The river is then traced around camps,
    ''' objectives and roads.
    ''' </summary>
    Private Function BuildRoutes(map As HexMapData, land As HashSet(Of Point), camps As HashSet(Of Point),
                                 west As Point, east As Point, sites As List(Of VictoryFlagClass),
                                 clear As HashSet(Of Point),
                                 random As Random) _
        As Dictionary(Of Point, TerrainKind)
        Dim flags As New HashSet(Of Point)(sites.Select(Function(s) s.Position))
        Dim network As New HashSet(Of Point)()
        ' A random starting direction for RouteDistances, so equal-cost paths vary by seed.
        Dim orientation = random.Next(6)
        Dim noise = NoiseField(map.Width, map.Height, 3, random)
        If flags.Count > 0 Then
            ' Starting from the home, each objective in turn is joined by the cheapest
            ' road to the network built so far, nearest objectives first.
            network.Add(west)
            Dim pending As New HashSet(Of Point)(flags) From {east}
            pending.ExceptWith(network)
            Do While pending.Count > 0
                Dim prior As Dictionary(Of Point, Point) = Nothing
                Dim viable = RouteDistances(land, network, orientation, noise, map, prior)
                Dim fulfill = pending.OrderBy(Function(p) viable(p)).ThenBy(Function(p) p.Y).ThenBy(Function(p) p.X).First()
                pending.Remove(fulfill)
                ' Walks the predecessor chain back until it meets the network, joining road
                ' links on the way. Add returning False marks the meeting point.
                Do While network.Add(fulfill)
                    Dim back = prior(fulfill)
                    map.JoinRoad(fulfill, back)
                    fulfill = back
                Loop
                ' Pending targets that the new path passed through are already connected.
                pending.ExceptWith(network)
            Loop
        End If

        For Each base In sites.Where(Function(f) f.IsBase)
            ' A base with no road beside it keeps one neighbouring hex clear.
            Dim ring = HexRulesClass.Neighbors(base.Position).Where(
                Function(n) land.Contains(n) AndAlso Not flags.Contains(n)).ToArray()
            Dim enclosing = ring.Where(Function(n) network.Contains(n)).ToArray()
            If enclosing.Length = 0 AndAlso ring.Length <> 0 Then
                ' Prefers a neighbour that is already clear, since True sorts first in
                ' descending order.
                Dim bastion = ring.OrderByDescending(
                    Function(p) clear.Contains(p)).First()
                clear.Add(bastion)
            End If
        Next

        Dim river = BuildRiverCourse(map, land, camps, flags, network, random)
        Dim result = network.ToDictionary(Function(p) p, Function(p) TerrainKind.Road)
        For Each tile In river
            ' A river hex that carries a road becomes a bridge.
            result(tile) = If(network.Contains(tile), TerrainKind.Bridge, TerrainKind.River)
        Next
        Return result
    End Function

    ''' <summary>Traces a river from the deepest inland hex down to an open-sea mouth, or
    ''' returns an empty set when the land is too shallow or no course fits.</summary>
    Private Shared Function BuildRiverCourse(map As HexMapData, land As HashSet(Of Point),
                                             camps As HashSet(Of Point), towns As HashSet(Of Point),
                                             roads As HashSet(Of Point), random As Random) _
        As HashSet(Of Point)
        ' Only water connected to the map border counts, so enclosed lakes are not open sea.
        Dim water = OpenSea(map, land)
        Dim result As New HashSet(Of Point)()
        If water.Count = 0 Then Return result
        ' Depth of every land hex from the nearest coast.
        Dim distance As New Dictionary(Of Point, Integer)()
        Dim queue As New Queue(Of Point)()
        ' Coastal hexes, next to any non-land hex on the map including lakes, have depth 1.
        For Each cell In land
            If HexRulesClass.Neighbors(cell).Any(Function(n) map.Contains(n) AndAlso Not land.Contains(n)) Then
                distance.Add(cell, 1)
                queue.Enqueue(cell)
            End If
        Next
        Do While queue.Count > 0
            Dim current = queue.Dequeue()
            For Each n In HexRulesClass.Neighbors(current)
                If land.Contains(n) AndAlso Not distance.ContainsKey(n) Then
                    distance.Add(n, distance(current) + 1)
                    queue.Enqueue(n)
                End If
            Next
        Loop
        Dim maximumDistance = distance.Values.Max()
        ' Land whose deepest hex is under 5 gets no river.
        If maximumDistance < 5 Then Return result
        ' A mouth may open only onto the open sea.
        Dim outlets As New HashSet(Of Point)(distance.Keys.Where(
            Function(p) distance(p) = 1 AndAlso HexRulesClass.Neighbors(p).Where(
                Function(n) map.Contains(n) AndAlso Not land.Contains(n)).All(AddressOf water.Contains)))
        Dim free As New HashSet(Of Point)(land)
        free.ExceptWith(camps)
        free.ExceptWith(towns)
        ' Starts are the deepest hexes that are free, off roads and not on the map border,
        ' tried in random order.
        Dim candidates = distance.Keys.Where(Function(p) distance(p) = maximumDistance AndAlso free.Contains(p) AndAlso
                Not roads.Contains(p) AndAlso
                p.X > 0 AndAlso p.Y > 0 AndAlso p.X < map.Width - 1 AndAlso p.Y < map.Height - 1).
                OrderBy(Function(p) random.Next()).ToArray()
        For Each start In candidates
            Dim course As New List(Of Point) From {start}
            Dim budget = 800
            ' The course descends one depth per step, so a depth-6 start yields a six-hex
            ' river ending on an outlet. Each start gets its own budget of 800 calls.
            If TraceRiver(map, course, distance, outlets, free, roads, random, budget) Then
                Return New HashSet(Of Point)(course)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Depth-first search down the depth gradient, with backtracking. It enters a road hex only
    ''' when it is at least the third river hex, at depth 3 or more, and not coming from another
    ''' road hex. At depth 1 it succeeds only on an outlet whose crossings pass CrossingsFit.
    ''' </summary>
    Private Shared Function TraceRiver(map As HexMapData, course As List(Of Point), depth As Dictionary(Of Point, Integer),
                                       outlets As HashSet(Of Point), free As HashSet(Of Point),
                                       roads As HashSet(Of Point), random As Random, ByRef budget As Integer) _
        As Boolean
        Dim current = course.Last()
        ' budget is passed by reference, so every call in one search draws from the same 800.
        budget -= 1
        If depth(current) = 1 Then _
            Return outlets.Contains(current) AndAlso CrossingsFit(map, course, roads)

        Dim nextCells = HexRulesClass.Neighbors(current).Where(
            Function(n) free.Contains(n) AndAlso depth(n) = depth(current) - 1 AndAlso
                        (Not roads.Contains(n) OrElse
                         (course.Count >= 2 AndAlso depth(n) >= 3 AndAlso Not roads.Contains(current)))
                       ).OrderBy(Function(n) random.Next()).ToArray()
        For Each cell In nextCells
            ' Out of budget, so unwind without trying further branches.
            If budget <= 0 Then Exit For
            course.Add(cell)
            If TraceRiver(map, course, depth, outlets, free, roads, random, budget) Then Return True
            course.RemoveAt(course.Count - 1)
        Next
        Return False
    End Function

    ''' <summary>
    ''' Seeds the search with the non-land hexes on the map border, then floods through non-land
    ''' hexes inside the map.
    ''' </summary>
    Private Shared Function OpenSea(map As HexMapData, land As HashSet(Of Point)) As HashSet(Of Point)
        Dim water As New HashSet(Of Point)()
        Dim pending As New Queue(Of Point)()
        For y = 0 To map.Height - 1
            For x = 0 To map.Width - 1
                If y > 0 AndAlso y < map.Height - 1 AndAlso x > 0 AndAlso x < map.Width - 1 Then _
                    Continue For
                Dim candidate As New Point(x, y)
                If Not land.Contains(candidate) AndAlso water.Add(candidate) Then pending.Enqueue(candidate)
            Next
        Next
        Do While pending.Count > 0
            For Each c In HexRulesClass.Neighbors(pending.Dequeue())
                If map.Contains(c) AndAlso Not land.Contains(c) AndAlso water.Add(c) Then pending.Enqueue(c)
            Next
        Loop
        Return water
    End Function

    ''' <summary>
    ''' Each road hex on the course must be at least third from either end and must not follow
    ''' another road hex. It must also have exactly one road link on each side of the river.
    ''' </summary>
    Private Shared Function CrossingsFit(map As HexMapData, course As List(Of Point),
                                         roads As HashSet(Of Point)) As Boolean
        For index = 0 To course.Count - 1
            If roads.Contains(course(index)) Then
                If index < 2 OrElse index > course.Count - 3 OrElse roads.Contains(course(index - 1)) Then _
                    Return False
                Dim neighbors = HexRulesClass.Neighbors(course(index))
                Dim incoming = Array.IndexOf(neighbors, course(index - 1))
                Dim outgoing = Array.IndexOf(neighbors, course(index + 1))
                Dim onIncomingSide = 0, onOutgoingSide = 0
                For direction = 0 To 5
                    ' Directions from incoming up to, but not including, outgoing form one
                    ' side. With incoming 1 and outgoing 4, directions 1, 2 and 3 are on the
                    ' incoming side and 4, 5 and 0 on the other.
                    If Not map.HasRoadLink(course(index), neighbors(direction)) Then Continue For
                    ' A crossing needs exactly one road link on each side of the river.
                    If (direction - incoming + 6) Mod 6 < (outgoing - incoming + 6) Mod 6 Then
                        onIncomingSide += 1
                    Else
                        onOutgoingSide += 1
                    End If
                Next
                If onIncomingSide <> 1 OrElse onOutgoingSide <> 1 Then _
                    Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Multi-source Dijkstra with lazy deletion: stale queue entries whose cost no longer
    ''' matches result are skipped. Each step costs 10 plus the roughness times 5, rounded, so
    ''' 10 to 15. previous records each reached hex's predecessor, so a path can be walked back
    ''' to a source.
    ''' </summary>
    Private Shared Function RouteDistances(land As HashSet(Of Point),
                                           sources As IEnumerable(Of Point),
                                           orientation As Integer, roughness As Double(,),
                                           map As HexMapData,
                                           ByRef previous As Dictionary(Of Point, Point)) As Dictionary(Of Point, Integer)
        ' Cheapest road costs over land, rougher ground costing more.
        Dim result As New Dictionary(Of Point, Integer)()
        Dim pending As New SortedSet(Of (TotalCost As Integer, Key As Integer))()
        previous = New Dictionary(Of Point, Point)()
        For Each p In sources
            pending.Add((0, p.Y * map.Width + p.X))
            result(p) = 0
        Next
        Do While pending.Count > 0
            Dim current = pending.Min
            pending.Remove(current)
            Dim cell As New Point(current.Key Mod map.Width, current.Key \ map.Width)
            If result(cell) <> current.TotalCost Then Continue Do
            Dim around = HexRulesClass.Neighbors(cell)
            For direction = 0 To 5
                ' orientation rotates the order in which neighbours are relaxed. Only a
                ' strictly cheaper total replaces a known one, so among tied paths the first
                ' relaxation wins.
                Dim n = around((direction + orientation) Mod 6)
                If land.Contains(n) Then
                    Dim cost = 10 + CInt(roughness(n.X, n.Y) * 5)
                    Dim total = current.TotalCost + cost
                    Dim known As Integer
                    If Not result.TryGetValue(n, known) OrElse known > total Then
                        result(n) = total
                        previous(n) = cell
                        pending.Add((total, n.Y * map.Width + n.X))
                    End If
                End If
            Next
        Loop
        Return result
    End Function

#End Region
End Class
