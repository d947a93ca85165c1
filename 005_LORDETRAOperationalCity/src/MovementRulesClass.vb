' Computes movement costs and cheapest routes on the hex map. StepCost prices one step between
' adjacent hexes from terrain, edge, slope and troop kind, as far as the player's recon knowledge
' reveals them. RouteSearch runs a cost-ordered search over those step costs from the unit's
' position. It keeps its costs, predecessors and frontier between calls, so each query continues
' where the previous one stopped. Hexes holding enemies that the player can see are never entered,
' and BuildPath turns the stored predecessors into a route.
Imports System.Drawing

Module MovementRulesClass

    ''' <summary>
    ''' Extra AP that StepCost adds when a step climbs a half cliff to higher ground. For example, a
    ''' plains cost of 4 becomes 14 unless the troop ignores uphill costs.
    ''' </summary>
    Private Const UphillAP As Integer = 10

    ''' <summary>
    ''' Dijkstra-style search whose frontier groups hexes into buckets by total cost; only the queue
    ''' entry that matches a hex's current cost counts. All state is measured from the unit's
    ''' position at construction, and each query extends the same settled set, so the unit must not
    ''' move between the constructor and later calls.
    ''' </summary>
    Friend NotInheritable Class RouteSearch

        ''' <summary>
        ''' Die Einheit, deren Bewegung berechnet wird.
        ''' </summary>
        ''' <remarks>
        ''' Kosten und Vorgänger werden wiederverwendet: Ein Zug sucht mehrere Routen derselben
        ''' Einheit und beginnt jede an ihrer Position, deshalb genügt es, nach einer Suche
        ''' lediglich pro Ziel nachzufassen.
        ''' </remarks>
        Public ReadOnly Unit As UnitClass

        ''' <summary>
        ''' Best total AP known so far for each hex, counted from the start. It is final only for
        ''' hexes in settled and still tentative for hexes waiting in the frontier.
        ''' </summary>
        Private ReadOnly costs As Dictionary(Of Point, Integer)

        ''' <summary>Voriges Feld auf der billigsten Route der ausgegebenen Kosten.</summary>
        Private ReadOnly previousHex As Dictionary(Of Point, Point)

        ''' <summary>In <see cref="costs">aufsteigender</see> Reihenfolge abgeschlossene Felder.</summary>
        Private ReadOnly settled As HashSet(Of Point)

        ''' <summary>Offene Felder; eines kann mehrfach eingetragen sein.</summary>
        Private ReadOnly frontier As SortedDictionary(Of Integer, Queue(Of Point))

        ''' <summary>
        ''' When set, a step is dropped if it costs more than the unit could ever spend on it. From
        ''' the start hex the limit is the remaining ActionPoints; from any other hex it is a full
        ''' turn's TurnStartAP.
        ''' </summary>
        Private ReadOnly planAcrossTurns As Boolean

        ''' <summary>
        ''' Only seeds the start hex at cost 0. No expansion happens until a query asks for it.
        ''' </summary>
        Public Sub New(unit As UnitClass, Optional planAcrossTurns As Boolean = False)
            Me.Unit = unit
            Me.planAcrossTurns = planAcrossTurns

            costs = New Dictionary(Of Point, Integer)
            previousHex = New Dictionary(Of Point, Point)
            settled = New HashSet(Of Point)

            costs.Add(unit.Position, 0)
            frontier = New SortedDictionary(Of Integer, Queue(Of Point))
            frontier.Add(0, New Queue(Of Point)({unit.Position}))
        End Sub

        ''' <summary>
        ''' Liefert die billigste Route der Einheit zum Ziel.
        ''' </summary>
        ''' <param name="apCost">Kosten des Ziels auf der Route, nur im Erfolgsfall gesetzt.</param>
        ''' <returns>Ausgangsfeld bis einschließlich Ziel; <c>Nothing</c>, wenn das Ziel
        ''' unerreichbar ist.</returns>
        Public Function FindRoute(game As GameDataClass, troop As IndividualTypeClass,
                                  destination As Point, recon As PlayerReconState,
                                  ByRef apCost As Integer) As IReadOnlyList(Of Point)
            ' On failure, apCost keeps the caller's value.
            If Not Me.TryCost(game, troop, destination, recon, apCost) Then Return Nothing

            ' Walks previousHex back from the destination, so the route matches the returned cost.
            Return BuildPath(Me.Unit.Position, destination, Me.previousHex)
        End Function

        ''' <summary>
        ''' Sucht eine Route und weist <paramref name="apCost">ihre Kosten</paramref> nur im
        ''' Erfolgsfall zu.
        ''' </summary>
        Friend Function TryCost(game As GameDataClass, troop As IndividualTypeClass,
                                destination As Point, recon As PlayerReconState,
                                ByRef apCost As Integer) As Boolean
            ' No cost limit is set, so this runs until the destination is settled or every
            ' reachable hex is. If an earlier call already settled the destination, Expand does
            ' nothing.
            Me.Expand(game, troop, recon, destination, Integer.MaxValue)

            ' Only settled costs are final. After an earlier limited expansion, a hex still in the
            ' frontier can hold a tentative cost that a cheaper route would lower.
            Return Me.settled.Contains(destination) AndAlso
                   Me.costs.TryGetValue(destination, apCost)
        End Function

        ''' <summary>
        ''' Ob die Einheit in dieser Bewegungsphase irgendeinen Nachbarn des Ziels erreichen
        ''' kann.
        ''' </summary>
        ''' <remarks>
        ''' Offene Felder, deren Kosten die AP nicht übersteigen, sind bereits abgeschlossen.
        ''' </remarks>
        Public Function BordersReachableArea(game As GameDataClass, troop As IndividualTypeClass,
                                             destination As Point,
                                             recon As PlayerReconState) As Boolean
            ' Settles every hex reachable within the current ActionPoints and stops there, leaving
            ' costlier entries for later calls. Nothing leaves the Point? without a value, so no
            ' destination ends the run early.
            Me.Expand(game, troop, recon, Nothing, Me.Unit.ActionPoints)

            ' The destination itself need not be enterable, for example a hex with a visible
            ' enemy. With 20 AP, a neighbor at cost 18 makes this True; one at cost 21 does not.
            Return Neighbors(destination).Any(Function(hex) As Boolean
                                                  Dim cost As Integer
                                                  Return Me.costs.TryGetValue(hex, cost) AndAlso
                                                         cost <= Me.Unit.ActionPoints
                                              End Function)
        End Function

        ''' <summary>
        ''' Rechnet nach Abschnitten <see cref="costs">aufsteigender Kosten</see>, bis
        ''' <paramref name="destination">Ziel</paramref> abgeschlossen ist, spätestens aber bei
        ''' <paramref name="limit">Kosten</paramref> darüber.
        ''' </summary>
        Private Sub Expand(game As GameDataClass, troop As IndividualTypeClass,
                           recon As PlayerReconState, destination As Point?, limit As Integer)
            ' Needed by ContainsEnemy to tell enemy units from the player's own.
            Dim player As Integer = game.GetControllingPlayerId(Me.Unit)

            Do While 0 < Me.frontier.Count AndAlso
                     (Not destination.HasValue OrElse Not Me.settled.Contains(destination.Value))

                ' SortedDictionary enumerates keys in ascending order, so First is the cheapest
                ' bucket.
                Dim cheapest = Me.frontier.First
                ' Checked before dequeuing, so hexes above the limit stay queued for a later call
                ' with a higher limit.
                If limit < cheapest.Key Then Exit Do

                Dim hex = cheapest.Value.Dequeue
                ' Empty buckets are removed so that First always yields a hex.
                If cheapest.Value.Count = 0 Then Me.frontier.Remove(cheapest.Key)
                ' Stale entry: the hex was re-queued at a lower cost, and only that cost counts.
                If cheapest.Key <> Me.costs(hex) Then Continue Do

                Me.settled.Add(hex)

                For Each neighbor In Neighbors(hex)
                    ' AndAlso binds tighter than OrElse, so enemies stop movement only where this
                    ' player can see units. Unseen enemies do not block a route.
                    If Not game.Map.Contains(neighbor) OrElse
                       Me.settled.Contains(neighbor) OrElse
                       recon.CanSeeUnits(neighbor.X, neighbor.Y) AndAlso
                       ContainsEnemy(game, neighbor, player) Then
                        Continue For
                    End If

                    ' TurnStartAP is passed so that river steps cost a whole turn's AP.
                    Dim cost = StepCost(game.Map, troop, hex, neighbor, recon, Me.Unit.TurnStartAP)
                    ' A forest-crushing troop pays a whole turn to leave a known sparse-forest hex
                    ' other than its start. This applies only where StepCost allowed the step at
                    ' all.
                    If cost IsNot Nothing AndAlso troop.CrushesForest AndAlso
                       hex <> Me.Unit.Position AndAlso
                       recon.IsExplored(hex.X, hex.Y) AndAlso
                       game.Map.TerrainAt(hex.X, hex.Y, recon) = Terrain.TerrainKind.Forest Then
                        cost = Me.Unit.TurnStartAP
                    End If
                    If cost Is Nothing Then Continue For

                    ' For example, with 6 AP left, a 10-AP step out of the start hex is dropped
                    ' even if TurnStartAP is 12.
                    If Me.planAcrossTurns AndAlso cost.Value > If(hex = Me.Unit.Position,
                                                                  Me.Unit.ActionPoints,
                                                                  Me.Unit.TurnStartAP) Then

                        Continue For
                    End If

                    Dim total As Integer = cheapest.Key + cost.Value

                    Dim previous As Integer
                    ' Only a strictly cheaper total replaces a known one, so on ties the first
                    ' predecessor found stays.
                    If Not Me.costs.TryGetValue(neighbor, previous) OrElse total < previous Then
                        Dim bucket As Queue(Of Point) = Nothing
                        If Not Me.frontier.TryGetValue(total, bucket) Then
                            bucket = New Queue(Of Point)
                            Me.frontier.Add(total, bucket)
                        End If

                        ' Any older queue entry for this hex stays behind and is skipped as stale
                        ' when it is dequeued.
                        bucket.Enqueue(neighbor)
                        Me.costs(neighbor) = total
                        Me.previousHex(neighbor) = hex
                    End If
                Next
            Loop
        End Sub

    End Class

    ''' <summary>
    ''' Returns Nothing when the step is impossible, otherwise its AP cost. Without knowledge the
    ''' true map is used. With knowledge, an unexplored destination is treated as plains for land
    ''' troops and as passable water for ships.
    ''' </summary>
    Friend Function StepCost(map As HexMapData, troop As IndividualTypeClass,
                             source As Point, destination As Point,
                             Optional knowledge As PlayerReconState = Nothing,
                             Optional turnStartAP As Integer? = Nothing) As Integer?

        ' Only steps between adjacent on-map hexes have a cost.
        If Not map.Contains(source) OrElse
           Not map.Contains(destination) OrElse
           Distance(source, destination) <> 1 Then

            Return Nothing
        End If

        If Core.UnitArt.IsNaval(troop.SpriteSetId) Then
            If (knowledge Is Nothing OrElse knowledge.IsExplored(destination.X, destination.Y)) AndAlso
               map.TerrainAt(destination.X, destination.Y, knowledge) <> Terrain.TerrainKind.Sea Then

                Return Nothing
            End If

            ' Ships pay the plains cost on every water step.
            Return troop.PlainsMoveAP
        End If

        ' Flyers ignore terrain, edges and slopes.
        If troop.Flies Then Return troop.PlainsMoveAP

        Dim knownTerrain As Boolean = knowledge Is Nothing OrElse
                                      knowledge.IsExplored(destination.X, destination.Y)
        Dim destinationTerrain As Terrain.TerrainKind = Terrain.TerrainKind.Plains
        Dim uphill As Boolean = False
        If knownTerrain Then
            destinationTerrain = map.TerrainAt(destination.X, destination.Y, knowledge)
            If destinationTerrain = Terrain.TerrainKind.Sea Then Return Nothing

            ' Edges are judged only when both hexes are explored.
            If knowledge Is Nothing OrElse knowledge.IsExplored(source.X, source.Y) Then
                Dim edge = map.EdgeBetween(source, destination)
                If edge = TerrainEdgeKind.Cliff OrElse edge = TerrainEdgeKind.Cliff Then Return Nothing

                ' A step counts as uphill only across a half cliff to higher ground; other edges
                ' add nothing.
                uphill = (edge = TerrainEdgeKind.Slope AndAlso
                          map.GroundElevationAt(destination.X, destination.Y) >
                          map.GroundElevationAt(source.X, source.Y))
            End If
        End If
        ' Runs after the terrain lookup, so an unexplored destination, treated as plains, never
        ' stops a troop that needs a bridge.
        If Terrain.TerrainArt.IsRiver(destinationTerrain) AndAlso troop.RequiresBridge Then Return Nothing

        Dim sourceTerrain As Terrain.TerrainKind = If(knowledge Is Nothing OrElse
                                                      knowledge.IsExplored(source.X, source.Y),
                                                      map.TerrainAt(source.X, source.Y, knowledge),
                                                      Terrain.TerrainKind.Unknown)

        ' Entering or leaving a river hex costs the whole turn: the AP at turn start when given,
        ' otherwise the troop's maximum.
        If Terrain.TerrainArt.IsRiver(destinationTerrain) OrElse Terrain.TerrainArt.IsRiver(sourceTerrain) Then
            If destinationTerrain = Terrain.TerrainKind.Forest AndAlso troop.ForestMoveAP <= 0 Then Return Nothing

            Dim riverCost As Integer = If(turnStartAP, troop.MaximumAP)

            If riverCost <= 0 Then Return Nothing
            Return riverCost
        End If

        If Terrain.TerrainArt.CarriesRoad(destinationTerrain) Then
            ' Roads cost 60 % of the plains cost, at least 1. CInt rounds to the nearest integer:
            ' 4 AP gives 2.4, which becomes 2, and 1 AP gives 0.6, which becomes 1.
            Return Math.Max(1, CInt(troop.PlainsMoveAP * 0.6))
        End If

        Dim integerCost As Integer = If(destinationTerrain = Terrain.TerrainKind.Forest,
                                        troop.ForestMoveAP, troop.PlainsMoveAP)
        ' A zero or negative move cost marks terrain the troop cannot enter.
        If integerCost <= 0 Then Return Nothing

        If uphill AndAlso Not troop.IgnoresUphillCost Then integerCost += UphillAP

        Return integerCost
    End Function

    ''' <summary>
    ''' Scans all units linearly. Embarked and destroyed units never count as occupying a hex.
    ''' </summary>
    Friend Function ContainsEnemy(game As GameDataClass, cell As Point, playerId As Integer) As Boolean
        For Each unit In game.Units
            If Not unit.IsEmbarked AndAlso
               Not unit.IsDestroyed AndAlso
               unit.Position = cell AndAlso
               game.GetControllingPlayerId(unit) <> playerId Then

                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Follows predecessors from the destination back to first, then reverses, so the list runs
    ''' from first to destination inclusive. Every hex on the chain except first must have a
    ''' predecessor. When first equals the destination, the result has one element.
    ''' </summary>
    Private Function BuildPath(first As Point, destination As Point,
                               previousHex As Dictionary(Of Point, Point)) As IReadOnlyList(Of Point)

        Dim path As New List(Of Point) From {destination}
        Dim here As Point = destination
        Do While here <> first
            here = previousHex(here)
            path.Add(here)
        Loop
        path.Reverse()
        Return path.AsReadOnly
    End Function

End Module
