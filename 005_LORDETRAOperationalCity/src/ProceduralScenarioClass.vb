' Builds a complete game world from a settings object and one integer seed. The constructor fixes
' the land and forest targets and three seed-derived switches. CreateGameData then runs the stages
' in a fixed order: choose two homes, grow one continent or several islands, place objectives, lay
' routes and rivers per island, paint fields and forest, raise highlands, and deploy units. Each
' stage after the land draws from its own Random, built by XORing the seed with a constant, so its
' draws do not shift when an earlier stage consumes more or fewer numbers. One set of hexes to
' keep clear grows as it passes from objective placement to route building to painting, so those
' calls must keep their order.
Imports System.Drawing
Imports LORDETRA.Core
Imports LORDETRA.Terrain

''' <summary>A scenario grown from one seed: land or islands, rival bases and villages,
''' roads and rivers between them, forest and highlands, and the opening forces of both
''' sides.</summary>
Public NotInheritable Class ProceduralScenarioClass
    Inherits BaseScenarioClass

    Private ReadOnly settings As ProceduralScenarioSettings
    Private ReadOnly seed As Integer
    ''' <summary>
    ''' The three switches are fixed in the constructor and read by Mirror, LandscapeScore,
    ''' PlaceSites, NewRegime and CreateGameData.
    ''' </summary>
    Private ReadOnly northSouth, looseSymmetry, balanceObjectives As Boolean
    ''' <summary>
    ''' Hex counts. targetLand is where every growth routine stops, and targetForest is how many
    ''' land hexes PaintLand turns to forest.
    ''' </summary>
    Private ReadOnly targetLand, targetForest As Integer

    ''' <summary>An island that grows inside its area, one tile at a time, along a
    ''' randomly turned and bent ridge roughened by noise.</summary>
    Private NotInheritable Class IslandGrowth
        Public ReadOnly Land As New HashSet(Of Point)()
        Public ReadOnly Center As Point
        Public ReadOnly Radius As Double
        ''' <summary>
        ''' The tile accepted most recently. Only its neighbours are scored on the next GrowOne
        ''' call, so each accepted tile feeds the frontier on the call that follows it.
        ''' </summary>
        Public LastTile As Point

        Private ReadOnly area As Rectangle
        Private ReadOnly noise As Double(,)
        Private ReadOnly cosine, sine, length, bend, head, roughness As Double
        ''' <summary>
        ''' Every hex ever scored, whether accepted, refused or still waiting. A hex is never
        ''' scored twice, so a tile refused by the allowed predicate is dropped for good.
        ''' </summary>
        Private ReadOnly seen As New HashSet(Of Point)()
        ''' <summary>
        ''' Ordered by cost, then by row-major index inside the area. This breaks ties
        ''' deterministically and keeps equal costs from colliding in the set.
        ''' </summary>
        Private ReadOnly frontier As New SortedSet(Of (Cost As Double, Key As Integer))()

        Public Sub New(area As Rectangle, origin As Point, desired As Double, noise As Double(,), random As Random)
            Me.area = area
            Me.noise = noise
            Center = origin
            ' Radius of a disc with the desired area, so 30 tiles gives about 3.09. The shape
            ' terms below are measured in these units.
            Radius = Math.Sqrt(desired / Math.PI)
            ' Exactly five draws are taken here, in this order, so the island's shape depends
            ' on the state of the shared Random at construction.
            Dim turn = random.NextDouble() * Math.PI * 2
            cosine = Math.Cos(turn)
            sine = Math.Sin(turn)
            ' length (1.1 to 2.45) stretches the shape along the turned axis. bend curves the
            ' ridge, head shifts a second lobe along the axis, and roughness (0.55 to 1.8)
            ' scales how much the noise decides.
            length = 1.1 + random.NextDouble() * 1.35
            bend = random.NextDouble() * 1.8 - 0.9
            head = random.NextDouble() * 1.4 - 0.7
            roughness = 0.55 + random.NextDouble() * 1.25
            Land.Add(origin)
            seen.Add(origin)
            LastTile = origin
        End Sub

        ''' <summary>Adds the cheapest allowed frontier tile to the island.</summary>
        Public Function GrowOne(allowed As Func(Of Point, Boolean)) As Boolean
            ' Score the new neighbours of the last accepted tile. Hexes outside the area are
            ' never scored.
            For Each neighbor In HexRulesClass.Neighbors(LastTile)
                If area.Contains(neighbor) AndAlso seen.Add(neighbor) Then
                    ' Converts offset coordinates to a plain plane, with odd rows shifted half
                    ' a hex and rows 0.866 apart. Distances are then roughly Euclidean before
                    ' dividing by Radius.
                    Dim centerX = (neighbor.X - Center.X + 0.5 * ((neighbor.Y And 1) - (Center.Y And 1))) / Radius
                    Dim centerY = (neighbor.Y - Center.Y) * 0.866 / Radius
                    ' Rotates into the island's own axes. Dividing along by length and
                    ' multiplying across by it elongates the cheap region.
                    Dim along = (centerX * cosine + centerY * sine) / length
                    Dim across = (-centerX * sine + centerY * cosine) * length
                    ' ridge is an ellipse whose axis the sine term curves by up to bend. head
                    ' is a second, offset ellipse with a floor of 0.24. The cheaper of the two
                    ' wins, giving one or two lobes.
                    Dim ridge = along * along + (across - bend * Math.Sin(2.5 * along)) ^ 2
                    Dim head = 0.24 + 1.4 * (along - Me.head) ^ 2 +
                               0.58 * (across + bend) ^ 2
                    ' coast is the distance to the area's edge. The 0.8/(1+coast) term costs
                    ' 0.8 on the edge and 0.4 one hex in, then fades inward.
                    Dim coast = Math.Min(Math.Min(neighbor.X - area.Left,
                                                  area.Right - 1 - neighbor.X),
                                         Math.Min(neighbor.Y - area.Top, area.Bottom - 1 - neighbor.Y))
                    Dim cost = Math.Min(ridge, head) + roughness * noise(neighbor.X, neighbor.Y) + 0.8 / (1 + coast)
                    frontier.Add((cost, (neighbor.Y - area.Y) * area.Width + neighbor.X - area.X))
                End If
            Next

            ' Pop the cheapest candidates. A refused one is removed and, being in seen, never
            ' returns. False means the frontier is empty and LastTile is unchanged.
            Do While frontier.Count > 0
                Dim cell = frontier.Min
                frontier.Remove(cell)
                Dim point As New Point(area.X + cell.Key Mod area.Width,
                                       area.Y + cell.Key \ area.Width)
                ' A Nothing predicate accepts every candidate, as PackedIslands uses it.
                If allowed Is Nothing OrElse allowed(point) Then
                    Land.Add(point)
                    LastTile = point
                    Return True
                End If
            Loop
            Return False
        End Function
    End Class

    ''' <summary>Reads the scenario intent; the seed fixes every decision made from here on.</summary>
    Public Sub New(settings As ProceduralScenarioSettings, seed As Integer)
        Me.settings = settings
        Me.seed = seed
        Dim h = settings.MapSize.Height
        ' LandCount turns the map size and sea share into a hex count. Forest is a percentage
        ' of that: 200 land hexes at 25 percent gives 50.
        targetLand = ProceduralScenarioSettings.LandCount(settings.MapSize, settings.SeaPercent)
        targetForest = CInt(targetLand * settings.ForestPercent / 100)
        ' A separate Random, so these switches take no draws from the stream CreateGameData
        ' uses. looseSymmetry comes up on one draw in two, balanceObjectives on two in three.
        Dim variety As New Random(seed Xor 3584292)
        looseSymmetry = variety.Next(2) = 0
        balanceObjectives = variety.Next(3) <> 0
        ' North-south layouts need a single landmass, at least ten rows and a seed divisible
        ' by three.
        northSouth = settings.Islands = 1 AndAlso h >= 10 AndAlso seed Mod 3 = 0
    End Sub

    ''' <summary>Builds the complete world this scenario describes.</summary>
    Public Overrides Function CreateGameData() As GameDataClass
        ' All map-shaping draws come from this stream in a fixed order. Adding, removing or
        ' reordering a draw before GrowLand or GrowIslands changes every map for a given seed.
        Dim random As New Random(seed)
        Dim w = settings.MapSize.Width, h = settings.MapSize.Height

        ' The first home lies near one edge; the rival's home mirrors it, shifted a little.
        Dim west = If(northSouth,
            New Point(random.Next(w \ 3, w - w \ 3), Math.Max(1, h \ 7)),
            New Point(w \ 8, random.Next(h \ 3, h - h \ 3)))
        Dim east = Mirror(west)

        Dim hullAcross = If(northSouth, w, h)
        Dim hullLength = If(northSouth, h, w)
        ' headingWidth is the smaller of a quarter of the map across and a third of its
        ' length, at least 1. A 30 by 20 east-west map gives min(5, 10) = 5, so offset falls
        ' in -5..5, or -2..2 after halving.
        Dim headingWidth = Math.Max(1, Math.Min(hullAcross \ 4, hullLength \ 3))
        Dim offset = random.Next(-headingWidth, headingWidth + 1)
        If looseSymmetry Then offset \= 2
        If northSouth Then
            ' Clamping keeps the rival home at least one hex from either side edge.
            east.X = Math.Max(1, Math.Min(w - 2, east.X + offset))
            ' Strict symmetry on 14 or more rows replaces the mirrored depth with a random
            ' one. With h = 20 the rival lands on row 15 to 18.
            If Not looseSymmetry AndAlso h >= 14 Then east.Y = h - 1 - random.Next(1, h \ 4)
        Else
            east.Y = Math.Max(1, Math.Min(h - 2, east.Y + offset))
            ' Keeps the rival home at least one column from the right edge.
            east.X = Math.Min(w - 2, east.X)
            If Not looseSymmetry AndAlso w >= 14 Then east.X = w - 1 - random.Next(1, w \ 4)
        End If

        Dim map As New HexMapData(seed, west, w, h)
        Dim westSlots = DeploymentSlots(west)
        ' The rival's slots are computed on its mirror image and then mirrored back. Both
        ' sides thus get the same slot pattern even though neighbour order differs between row
        ' parities.
        Dim eastSlots = DeploymentSlots(Mirror(east)).Select(AddressOf Mirror).ToArray()
        Dim slots As New HashSet(Of Point)(westSlots.Concat(eastSlots))
        Dim walk = HexRulesClass.Line(west, east)
        ' clear is the backbone the continent grows from: both homes' slots and the straight
        ' line between them, so the homes start joined by land.
        Dim clear As New HashSet(Of Point)(slots.Concat(walk))
        Dim westBerth, eastBerth As Point
        Dim land As HashSet(Of Point)
        Dim islands As List(Of HashSet(Of Point))
        If settings.Islands = 1 Then
            ' Above half sea, the backbone shrinks to the map centre alone and the land need
            ' not span the homes. ChooseCoastalCamps then moves the homes onto its coast.
            If settings.SeaPercent > 50 Then clear = New HashSet(Of Point) From {New Point(w \ 2, h \ 2)}

            land = GrowLand(map, clear, random)
            islands = New List(Of HashSet(Of Point)) From {land}
            If settings.SeaPercent > 0 Then ChooseCoastalCamps(map, land, west, east)
        Else
            ' GrowIslands can move both homes and sets the berths. The berths are read only
            ' when there is more than one island.
            islands = GrowIslands(map, random, west, east, westBerth, eastBerth)
            land = New HashSet(Of Point)(islands.SelectMany(Function(group) group))
        End If
        ' Set only now, after the homes have reached their final hexes.
        map.SetStartingHex(west)

        ' The first slot lists came from the initial homes and served only as backbone. These
        ' are the deployment hexes on the final land.
        westSlots = ShoreSlots(land, west, east)
        eastSlots = ShoreSlots(land, east, west)
        slots = New HashSet(Of Point)(westSlots.Concat(eastSlots))
        walk = HexRulesClass.Line(west, east)
        ' avoid holds hexes that later stages keep free. PlaceSites and BuildRoutes add to it,
        ' and PaintLand keeps ridges and forest off it.
        Dim avoid As New HashSet(Of Point) From {west, east, westSlots(3), eastSlots(3), westSlots(5), eastSlots(5)}

        ' Objectives are placed before terrain so routes and highlands can work around them.
        Dim regimes = {NewRegime(1, settings.West), NewRegime(2, settings.East)}
        ' Objective placement uses its own derived stream, as do roads, painting and
        ' highlands.
        Dim sites = PlaceSites(land, slots, avoid, west, east, regimes,
                               New Random(seed Xor 19089))
        Dim terrain As New Dictionary(Of Point, TerrainKind)()
        Dim roads As New Random(seed Xor 22370)
        ' Routes are built island by island. Each island is anchored at the west home if it
        ' lies there, else at its first objective, else at any of its hexes. It is joined to
        ' the east home only when that home is on the same island.
        For Each group In islands
            Dim home = sites.Where(Function(flag) group.Contains(flag.Position)).ToList()
            Dim local = If(group.Contains(west), west,
                           If(home.Count > 0, home(0).Position, group.First()))
            Dim rival = If(group.Contains(east), east, local)
            For Each routeCell In BuildRoutes(map, group, slots, local, rival, home, avoid, roads)
                terrain.Add(routeCell.Key, routeCell.Value)
            Next
        Next
        ' PaintLand runs before the route terrain is written, so roads, rivers and bridges
        ' overwrite any field or forest on their hexes.
        PaintLand(map, land, avoid, walk, terrain, New Random(seed Xor 6427))
        For Each sourced In terrain
            map.SetScenarioTerrain(sourced.Key.X, sourced.Key.Y, sourced.Value)
        Next
        Dim mountains = settings.Mountains
        ' Auto gives normal mountains on odd seeds and none on even ones.
        If mountains = MountainAmount.Auto Then mountains = If((seed And 1) <> 0, MountainAmount.Medium, MountainAmount.None)
        If mountains <> MountainAmount.None AndAlso settings.MaxElevation > 0 Then
            Dim highlands As New Random(seed Xor 2406937)
            For Each group In islands
                ' Each island gets only its own route cells. Its reachability check starts
                ' from the west home or, failing that, from an arbitrary hex of that island.
                BuildHighlands(map, group, terrain.Where(Function(t) group.Contains(t.Key)).ToDictionary(Function(t) t.Key, Function(t) t.Value),
                    slots, If(group.Contains(west), west, group.First()), mountains, highlands)
            Next
        End If
        map.SetDefaultSlopes()

        Dim types = FirstScenarioClass.CreateStandardUnitTypes(100)
        Dim units As New List(Of UnitClass)()
        ' nextUnit is passed by reference to every CreateUnit call, so both sides and the
        ' ships share one running counter.
        Dim nextUnit = 1
        Deploy(regimes(0), westSlots, types, units, nextUnit)
        Deploy(regimes(1), eastSlots, types, units, nextUnit)

        ' On separate islands each side starts with a cargo ship at its berth.
        If islands.Count > 1 Then
            For Each regime In regimes
                ' Player 1 sails from the west berth, player 2 from the east berth.
                Dim fleetSite = If(regime.PlayerId = 1, westBerth, eastBerth)
                ' The ship is the first recruitment offer of the faction whose sprite set is a
                ' cargo ship. First throws if the faction offers none.
                Dim transport = OperationalCityGameEngine.RecruitmentOffers(regime.FactionId).First(
                    Function(offer) UnitArt.IsCargoShip(offer.SpriteSet))
                units.Add(FirstScenarioClass.CreateUnit(units.Count + 1, transport.Name & " 1", regime.Id,
                                                        types(transport.TypeId), fleetSite, 1, nextUnit, Nothing, 0))
            Next
        End If

        Dim players = {New PlayerClass(1, "Player 1"),
                       New PlayerClass(2, If(settings.ComputerOpponent, "AI", "Player 2"), settings.ComputerOpponent)}
        ' (4x + 4) \ 5 is the ceiling of four fifths of the total objective value: 10 gives 8,
        ' 11 gives 9, and 0 gives 0.
        Dim objectiveIncome = sites.Sum(Function(f) f.Value)
        Dim game As New GameDataClass(map, players, regimes, types.Values, units, 1,
                                      sites, (4 * objectiveIncome + 4) \ 5,
                                      settings.FogOfWar, DayPhase.Morning)
        If settings.FogOfWar Then
            For Each player In players
                game.GetRecon(player.Id).RememberSurveyedMap()
            Next
        End If
        Return game
    End Function

    Private Function NewRegime(side As Integer, faction As GameFaction) As RegimeClass
        Dim name = ProceduralScenarioSettings.FactionName(faction)
        ' The side suffix is added only when both sides share a faction, which keeps the two
        ' regime names distinct.
        If settings.West = settings.East Then
            name &= If(northSouth, If(side = 1, " North", " South"), If(side = 1, " West", " East"))
        End If
        ' The side number serves as both regime id and player id.
        Return New RegimeClass(side, name, side, ProceduralScenarioSettings.SideColor(side), CInt(faction))
    End Function

    ''' <summary>The hex opposite to a given one: mirrored top to bottom on north-south
    ''' maps, otherwise left to right.</summary>
    Private Function Mirror(p As Point) As Point
        ' North-south mirroring reflects about the even row (h - 1) \ 2 * 2 / 2, which keeps
        ' row parity and so hex alignment. With 12 rows, y maps to 10 - y, so the last row
        ' lands at -1. East-west mirroring subtracts one more on odd rows, which sit half a
        ' hex to the right: with width 10, (0, 1) maps to (8, 1).
        Return If(northSouth, New Point(p.X, 2 * ((settings.MapSize.Height - 1) \ 2) - p.Y),
                  New Point(settings.MapSize.Width - 1 - p.X - (p.Y And 1), p.Y))
    End Function

    ''' <summary>Scores terrain, blending in the mirrored field when symmetry is loose.</summary>
    Private Function LandscapeScore(field As Double(,), p As Point) As Double
        ' Strict symmetry uses the raw field. Loose symmetry mixes in 32 percent of the
        ' mirrored hex's value, which ties the two halves partly together.
        Dim score = field(p.X, p.Y)
        If Not looseSymmetry Then Return score
        Dim mirrored = Mirror(p)
        ' A mirror that falls off the map, which can happen on even heights, falls back to the
        ' raw score.
        If mirrored.X < 0 OrElse mirrored.X > field.GetUpperBound(0) OrElse
           mirrored.Y < 0 OrElse mirrored.Y > field.GetUpperBound(1) Then Return score
        Return 0.68 * score + 0.32 * field(mirrored.X, mirrored.Y)
    End Function

#Region "World backbone"

    ''' <summary>Grows one continent from the backbone: each step takes the cheapest
    ''' neighbouring hex by noise, plus a faint ellipse that keeps the land central.</summary>
    Private Function GrowLand(map As HexMapData, backbone As HashSet(Of Point), random As Random) As HashSet(Of Point)
        Dim w = map.Width, h = map.Height
        ' Noise with a control point every quarter of the shorter side, at least 2 hexes
        ' apart.
        Dim field = NoiseField(w, h, Math.Max(2, Math.Min(w, h) \ 4), random)
        Dim land As New HashSet(Of Point)(backbone)
        ' Neighbours of each newly added hex are scored once. queued keeps a hex from being
        ' scored again, even after it becomes land.
        Dim frontier As New Queue(Of Point)(land)
        Dim queued As New HashSet(Of Point)()
        Dim cost As New SortedSet(Of (Cost As Double, Key As Integer))()

        ' Growth stops as soon as the land reaches targetLand. A backbone that is already that
        ' large is returned unchanged.
        Do While land.Count < targetLand
            Do While frontier.Count > 0
                For Each neighbor In HexRulesClass.Neighbors(frontier.Dequeue())
                    If map.Contains(neighbor) AndAlso Not land.Contains(neighbor) AndAlso queued.Add(neighbor) Then
                        ' wx and wy run from about -1 to 1 across the map. The added 0.65 wx²
                        ' + 0.85 wy² is near 0 at the centre and 1.5 in a corner, which pulls
                        ' land inward, more strongly in the row direction.
                        Dim wx = (neighbor.X + 0.5) * 2.0 / w - 1, wy = (neighbor.Y + 0.5) * 2.0 / h - 1
                        Dim total = LandscapeScore(field, neighbor) +
                                    0.65 * wx * wx + 0.85 * wy * wy
                        cost.Add((total, neighbor.Y * w + neighbor.X))
                    End If
                Next
            Loop
            ' Takes the cheapest scored hex anywhere on the coast, not just next to the last
            ' addition. Ties go to the lower row-major index.
            Dim cell = cost.Min
            cost.Remove(cell)
            Dim point As New Point(cell.Key Mod w, cell.Key \ w)
            land.Add(point)
            frontier.Enqueue(point)
        Loop
        Return land
    End Function

    ''' <summary>
    ''' Value noise: random values on a coarse lattice spaced `spacing` hexes apart, bilinearly
    ''' interpolated to every hex, so results lie in [0, 1).
    ''' </summary>
    Private Shared Function NoiseField(w As Integer, h As Integer, spacing As Integer, random As Random) As Double(,)
        ' The lattice has one extra column and row beyond w \ spacing, so gx + 1 and gy + 1
        ' stay in range. Filling it takes (w \ spacing + 2) * (h \ spacing + 2) draws.
        Dim grid As Double(,) = New Double(w \ spacing + 1, h \ spacing + 1) {}
        For y = 0 To grid.GetUpperBound(1)
            For x = 0 To grid.GetUpperBound(0)
                grid(x, y) = random.NextDouble()
            Next
        Next

        Dim field As Double(,) = New Double(w - 1, h - 1) {}
        For y = 0 To h - 1
            For x = 0 To w - 1
                Dim gx = x \ spacing, gy = y \ spacing
                ' With spacing 4 and x = 19, gx = 4 and fx = 0.75, so the value is three
                ' quarters lattice column 5 and one quarter column 4.
                Dim fx = CDbl(x Mod spacing) / spacing, fy = CDbl(y Mod spacing) / spacing
                Dim top = grid(gx, gy) * (1 - fx) + grid(gx + 1, gy) * fx
                Dim bottom = grid(gx, gy + 1) * (1 - fx) + grid(gx + 1, gy + 1) * fx
                field(x, y) = top * (1 - fy) + bottom * fy
            Next
        Next
        Return field
    End Function

#End Region
#Region "Objective placement"

    ''' <summary>
    ''' Places home bases, neutral outposts and villages. Each pick scores every free land hex
    ''' by its distance from the objectives already placed, capped near half the home-to-home
    ''' distance, plus jitter. When balanceObjectives holds, the score also depends on how
    ''' closely the hex's difference in land distance to the two homes matches a target that
    ''' alternates sides. Each placed hex, and a base's kept neighbour, is added to both the
    ''' local taken set and the caller's clear set.
    ''' </summary>
    Private Function PlaceSites(land As HashSet(Of Point), camps As HashSet(Of Point),
                                clear As HashSet(Of Point), west As Point, east As Point,
                                regimes As RegimeClass(), random As Random) As List(Of VictoryFlagClass)
        Dim result As New List(Of VictoryFlagClass)()
        If settings.Bases >= 2 Then
            result.Add(New VictoryFlagClass(west.X, west.Y, 1, FlagSite.SupplyBase, Nothing, regimes(0).Name & " Base"))
            result.Add(New VictoryFlagClass(east.X, east.Y, 2, FlagSite.SupplyBase, Nothing, regimes(1).Name & " Base"))
        End If
        ' Outposts are the bases left after the two home bases, or all of the bases when fewer
        ' than two were requested.
        Dim insideBases = settings.Bases - result.Count

        Dim anchors = result.Select(Function(f) f.Position).ToList()
        ' With no home bases, balancing still measures from the two homes.
        If balanceObjectives AndAlso anchors.Count = 0 Then anchors.AddRange({west, east})
        Dim taken As New HashSet(Of Point)(camps)
        ' Sorted by row, then column, so ties resolve the same way for a given seed.
        Dim candidates As Point() = land.OrderBy(Function(p) p.Y).ThenBy(Function(p) p.X).ToArray()
        Dim westFromWest = LandDistances(land, west), westFromEast = LandDistances(land, east)
        For Each p In land
            ' Hexes not reachable over land, such as those on another island, get the straight
            ' hex distance plus 4.
            If Not westFromWest.ContainsKey(p) Then westFromWest(p) = HexRulesClass.Distance(west, p) + 4
            If Not westFromEast.ContainsKey(p) Then westFromEast(p) = HexRulesClass.Distance(east, p) + 4
        Next
        ' decisiveDistance D is the land distance between the homes, and every spacing below
        ' scales with it.
        Dim decisiveDistance = westFromWest(east)
        For Each role In {FlagSite.SupplyBase, FlagSite.Village}
            Dim count = If(role = FlagSite.SupplyBase, insideBases, settings.Villages)
            ' The target for the distance difference. D = 20 gives ±11, so the first pick
            ' favours a hex 11 steps nearer one home than the other.
            Dim parity = If(random.Next(2) = 0, -1, 1) * 0.55 * decisiveDistance
            For ordinal = 1 To count
                Dim best As Point
                Dim bestScore = Double.MinValue
                Dim occupyGraph As Point? = Nothing
                ' The last objective of an odd count aims for an even split.
                Dim wantedParity = If(ordinal = count AndAlso count Mod 2 = 1, 0.0, parity)
                ' Each objective takes the free hex farthest from the objectives already placed.
                For Each p In candidates
                    If Not taken.Contains(p) Then
                        Dim graph As Point? = Nothing
                        If role = FlagSite.SupplyBase Then
                            ' A base needs a free land neighbour that is kept clear beside it.
                            For Each rival In HexRulesClass.Neighbors(p)
                                If land.Contains(rival) AndAlso
                                   Not result.Any(Function(f) f.Position = rival) Then
                                    graph = rival
                                    ' Keeps the first qualifying neighbour that is already
                                    ' taken, otherwise the last qualifying one. A base hex
                                    ' with none is not considered.
                                    If taken.Contains(rival) Then Exit For
                                End If
                            Next
                            If Not graph.HasValue Then Continue For
                        End If
                        ' Distance to the nearest placed objective, or D when there is none.
                        Dim centralFloor = If(anchors.Count = 0, decisiveDistance, anchors.Min(
                            Function(other) HexRulesClass.Distance(other, p)))
                        ' Worked case with D = 20: separation is min(floor, 9.6) plus up to
                        ' 3.2 of jitter. A hex within one step of an objective loses 9. Under
                        ' balancing, a hex whose difference misses the target by 5 loses 3.4.
                        Dim separation = Math.Min(CDbl(centralFloor),
                                                  Math.Max(2, decisiveDistance * 0.48))
                        separation += random.NextDouble() * Math.Max(1, decisiveDistance * 0.16)
                        If centralFloor < 2 Then separation -= 9
                        If balanceObjectives Then _
                            separation -= 0.68 * Math.Abs(westFromWest(p) - westFromEast(p) - wantedParity)
                        If separation > bestScore Then
                            bestScore = separation
                            best = p
                            occupyGraph = graph
                        End If
                    End If
                Next
                ' No free hex qualified, including base hexes that lack a land neighbour.
                If bestScore = Double.MinValue Then _
                    Throw New InvalidOperationException("No room for the requested objectives.")

                anchors.Add(best)
                taken.Add(best)
                clear.Add(best)
                If occupyGraph.HasValue Then
                    taken.Add(occupyGraph.Value)
                    clear.Add(occupyGraph.Value)
                End If
                If role = FlagSite.SupplyBase Then
                    ' Outposts are neutral with owner 0, while the home bases belong to sides
                    ' 1 and 2. Village identities cycle from 1 to 6.
                    result.Add(New VictoryFlagClass(best.X, best.Y, 0, role, Nothing, $"Outpost {ordinal}"))
                Else
                    result.Add(New VictoryFlagClass(
                        best.X, best.Y, 0, role, CType((ordinal - 1) Mod 6 + 1, VillageIdentity), Nothing))
                End If
                ' After an odd pick, the next target is the negative of the difference
                ' actually achieved, pairing objectives across the middle. After an even pick,
                ' a fresh target of 0.22 to 0.67 D is drawn on the side opposite the last
                ' target.
                If ordinal Mod 2 = 1 Then
                    parity = -(westFromWest(best) - westFromEast(best))
                Else
                    parity = -Math.Sign(If(wantedParity = 0, 1, wantedParity)) * decisiveDistance *
                             (0.22 + 0.45 * random.NextDouble())
                End If
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Breadth-first hop counts from home through hexes of the given set. home is included at 0
    ''' even if it is not in the set, and unreachable hexes are absent. SharedOcean also runs
    ''' this over water.
    ''' </summary>
    Private Shared Function LandDistances(land As HashSet(Of Point), home As Point) As Dictionary(Of Point, Integer)
        Dim result As New Dictionary(Of Point, Integer) From {{home, 0}}
        Dim queue As New Queue(Of Point)({home})
        Do While queue.Count > 0
            Dim c = queue.Dequeue()
            For Each n In HexRulesClass.Neighbors(c)
                If land.Contains(n) AndAlso Not result.ContainsKey(n) Then
                    result.Add(n, result(c) + 1)
                    queue.Enqueue(n)
                End If
            Next
        Loop
        Return result
    End Function

    Private Sub PaintLand(map As HexMapData, land As HashSet(Of Point), clear As HashSet(Of Point),
                          road As IReadOnlyList(Of Point), network As Dictionary(Of Point, TerrainKind),
                          random As Random)
        ' Two fields drawn in this order from the painting stream: forest preference first,
        ' then ridges.
        Dim field = NoiseField(map.Width, map.Height, 4, random)
        Dim ridges = NoiseField(map.Width, map.Height, 5, random)
        Dim roadAt As New HashSet(Of Point)(road)
        For Each point In land
            map.SetScenarioTerrain(point.X, point.Y, TerrainKind.Plains)
            ' Ridges appear only on maps that allow elevation, and only where the score,
            ' blended under loose symmetry, exceeds 0.62.
            If settings.MaxElevation > 0 AndAlso Not clear.Contains(point) AndAlso
               Not roadAt.Contains(point) AndAlso LandscapeScore(ridges, point) > 0.62 Then
                map.SetScenarioElevation(point.X, point.Y, 1)
            End If
        Next

        ' Forest goes to the best-scoring land, away from roads, routes and cleared hexes.
        Dim forest = land.OrderBy(Function(p) settings.MaxElevation = 0 AndAlso
            map.NaturalTerrainAt(p.X, p.Y) = TerrainKind.Beach).ThenByDescending(
            Function(p) LandscapeScore(field, p) - If(roadAt.Contains(p), 1, 0) -
            If(network.ContainsKey(p), 3, 0) - If(clear.Contains(p), If(network.ContainsKey(p), 4, 12), 0)).
            ThenBy(Function(p) p.Y).ThenBy(Function(p) p.X)
        ' The forest order puts natural hills last on flat maps, since False sorts before
        ' True. It then ranks by field score, less 1 on the home line, 3 on a route, and 12 on
        ' cleared ground (or 4 for cleared ground that is also a route). Row and column break
        ' ties. Forest hexes are lifted to level 1 where elevation is allowed.
        For Each point In forest.Take(targetForest)
            If settings.MaxElevation > 0 Then map.SetScenarioElevation(point.X, point.Y, 1)
            map.SetScenarioTerrain(point.X, point.Y, TerrainKind.Forest)
        Next
    End Sub

#End Region
End Class
