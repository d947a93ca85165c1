' Plays a computer side's turn one step per TakeAction call. At the start of each round it buys
' reinforcements, one per call, until a purchase fails. It then queues the side's units, and the
' unit at the head of the queue issues one order per call until it has no worthwhile order left.
' For each call a fresh UnitPlan rates attacks, moves towards flags, firing positions, duty
' stations, sea crossings and scouting cells, then weighs the best few with simulated fire
' exchanges. Commander fields carry memory across calls: when each cell was last seen, last known
' enemy positions, goals claimed this round, cells the acting unit has passed, and the landmass
' numbering charted at construction. Callers keep calling while results come back; Nothing means
' the side is not to move or has nothing left to do.
Imports System.Drawing
Imports LORDETRA.Core
Imports LORDETRA.Terrain

''' <summary>
''' First-cut computer opponent. It drives a computer-controlled player's
''' turn, buying reinforcements and ordering units. It uses only the
''' information available to that player and acts only through
''' <see cref="UnitOrderClass"/> orders.
''' </summary>
Friend NotInheritable Class ComputerCommander

    Private ReadOnly engine As OperationalCityGameEngine
    ''' <summary>
    ''' Game data is read through this snapshot, while orders, previews, recruitment and
    ''' controller lookups go through the engine.
    ''' </summary>
    Private ReadOnly game As GameDataClass
    Private ReadOnly side As Integer
    ''' <summary>
    ''' The side's own view of the map; every terrain and visibility query in this class goes
    ''' through it, so decisions rest only on what the side has explored and can see.
    ''' </summary>
    Private ReadOnly recon As PlayerReconState

    ''' <summary>The round in which each map cell was last seen by the
    ''' side.</summary>
    Private ReadOnly lastScouted(,) As Integer

    ''' <summary>The last known position of each seen, living enemy unit,
    ''' keyed by its id. A position is kept after the unit leaves sight,
    ''' until that cell is seen again.</summary>
    Private ReadOnly sightings As New Dictionary(Of Integer, Point)

    ''' <summary>The map cells already chosen as a goal by a unit of this
    ''' force this round, keyed by the id of the assigned unit, so that
    ''' several units do not converge on one target.</summary>
    Private ReadOnly assignments As New Dictionary(Of Integer, Point)

    ''' <summary>The map cells that the acting unit has already marched
    ''' through on its current turn, so as not to get it stuck in loops
    ''' around the site it is trying to reach.</summary>
    Private ReadOnly visited As New HashSet(Of Point)

    ''' <summary>The side's units still to act this round, in order. The
    ''' unit at the head of the queue acts until it can do nothing more.
    ''' </summary>
    Private ReadOnly forces As New Queue(Of UnitClass)

    ''' <summary>The number of the landmass to which each explored land
    ''' cell belongs.</summary>
    Private ReadOnly islandIds As New Dictionary(Of Point, Integer)

    ''' <summary>The land cells that border the sea.</summary>
    Private ReadOnly beaches As New List(Of Point)

    ''' <summary>The landmass on which each transport, keyed by its id,
    ''' last loaded a passenger.</summary>
    Private ReadOnly pickupIsland As New Dictionary(Of Integer, Integer)

    ''' <summary>
    ''' Round of the side's most recent range practice; it is shared by all units, so at most
    ''' one practice is fired per round for the whole side.
    ''' </summary>
    Private lastDrillRound As Integer
    ''' <summary>
    ''' Compared with game.RoundNumber on every call to detect that a new round has begun.
    ''' </summary>
    Private round As Integer
    ''' <summary>
    ''' True from the start of a round until a call buys nothing; while set, each call tries one
    ''' recruitment before any unit acts.
    ''' </summary>
    Private deploying As Boolean
    ''' <summary>
    ''' Set after a successful unload and cleared whenever the head unit leaves the queue or a
    ''' round starts; while set, cargo ships make no ferry order and sprite set 2 units take no
    ''' rider.
    ''' </summary>
    Private handlingDone As Boolean

    Private _ActingUnit As UnitClass
    Private _ExecutedOrder As UnitOrderClass

    ''' <summary>
    ''' Coasts are charted once, from what the side has explored at this moment, so land
    ''' explored later gets no island number and IslandAt gives 0 for it. The scouting table
    ''' starts at 0 in every cell, which Scout and FerryOrder read as never seen.
    ''' </summary>
    Friend Sub New(ByVal engine As OperationalCityGameEngine, ByVal side As Integer)
        Me.engine = engine
        game = engine.GetGameData()
        Me.side = side
        recon = game.GetRecon(side)
        ChartCoasts()
        lastScouted = New Integer(game.Map.Width - 1, game.Map.Height - 1) {}
    End Sub

    ''' <summary>The unit the commander most recently considered, held or
    ''' moved. Feedback for the UI and nothing more.</summary>
    Friend ReadOnly Property ActingUnit() As UnitClass
        Get
            Return _ActingUnit
        End Get
    End Property

    ''' <summary>The order most recently executed successfully. Feedback
    ''' for the UI and nothing more.</summary>
    Friend ReadOnly Property ExecutedOrder() As UnitOrderClass
        Get
            Return _ExecutedOrder
        End Get
    End Property

    ''' <summary>
    ''' Number each connected landmass that the side has explored and list
    ''' its coastal cells. This is done once, when the commander is
    ''' created.
    ''' </summary>
    Private Sub ChartCoasts()
        ' Starts at 0 and is incremented before each use, so landmass numbers begin at 1 and 0
        ' stays free for IslandAt to mean unknown.
        Dim nextIsland As Integer
        For row As Integer = 0 To game.Map.Height - 1
            For col As Integer = 0 To game.Map.Width - 1
                Dim start As New Point(col, row)
                ' Skips cells that are already numbered, unexplored or sea, so each landmass
                ' is numbered once, from its first cell in row-major order.
                If islandIds.ContainsKey(start) OrElse Not recon.IsExplored(col, row) OrElse game.Map.TerrainAt(col, row, recon) = Terrain.TerrainKind.Sea Then
                    Continue For
                End If

                nextIsland += 1
                Dim pending As New Queue(Of Point)()
                pending.Enqueue(start)
                ' A cell is marked when it is queued rather than when it is dequeued, so no
                ' cell is ever queued twice.
                islandIds(start) = nextIsland
                While pending.Count > 0
                    Dim cell As Point = pending.Dequeue()
                    Dim touchesSea As Boolean = False

                    ' Off-map and unexplored neighbours count as neither sea nor land, so a
                    ' coast is recorded only where explored sea touches the cell.
                    For Each neighbors As Point In HexRulesClass.Neighbors(cell)
                        If game.Map.Contains(neighbors) AndAlso recon.IsExplored(neighbors.X, neighbors.Y) Then
                            If game.Map.TerrainAt(neighbors.X, neighbors.Y, recon) = Terrain.TerrainKind.Sea Then
                                touchesSea = True
                            ElseIf Not islandIds.ContainsKey(neighbors) Then
                                islandIds(neighbors) = nextIsland
                                pending.Enqueue(neighbors)
                            End If
                        End If
                    Next

                    ' Each cell is dequeued exactly once, so it appears in beaches at most
                    ' once.
                    If touchesSea Then
                        beaches.Add(cell)
                    End If
                End While
            Next
        Next
    End Sub

    ''' <summary>Give the charted landmass to which a cell belongs, or 0 if
    ''' that cell is not known to be land.</summary>
    Private Function IslandAt(ByVal cell As Point) As Integer
        ' TryGetValue leaves index at 0 for a missing cell, which is the answer for unknown
        ' land; every charted cell gives 1 or more.
        Dim index As Integer
        islandIds.TryGetValue(cell, index)
        Return index
    End Function

    ''' <summary>
    ''' The single action, and its outcome, of the current side's next
    ''' computer-controlled unit, or <c>Nothing</c> once there is no side
    ''' to move or nothing further to undertake.
    ''' </summary>
    Friend Function TakeAction() As OrderResultClass
        ' Cleared on every call so that UI feedback never shows an earlier call's unit or
        ' order.
        _ActingUnit = Nothing
        _ExecutedOrder = Nothing
        ' Returning Nothing here tells the caller to stop; the side acts only during its own
        ' player's turn.
        If game.GameOver OrElse game.CurrentPlayerId <> side Then
            Return Nothing
        End If

        ' A new round starts a fresh assessment.
        If round <> game.RoundNumber Then
            ' The first call of a new round resets all per-round state and turns purchasing
            ' back on; the queue is rebuilt from the current units once purchasing ends.
            round = game.RoundNumber
            deploying = True
            forces.Clear()
            assignments.Clear()
            visited.Clear()
            handlingDone = False
        End If

        ' The units on the map: the side's own, and the enemies it can see.
        Dim visible = game.Units.Where(Function(u) Not u.IsDestroyed AndAlso Not u.IsEmbarked)
        Dim own As UnitClass() = visible.Where(Function(u) engine.GetControllingPlayerId(u) = side).ToArray()
        Dim enemies As UnitClass() = visible.Where(Function(u) engine.GetControllingPlayerId(u) <> side AndAlso recon.CanSeeUnits(u.Column, u.Row)).ToArray()

        ' Record what is seen this round.
        RememberContacts(enemies)

        ' First priority: recruit units while credits allow, one purchase per call.
        If deploying Then
            ' A successful purchase ends the call, so each recruitment is its own step; a
            ' failed purchase, or no purchase at all, ends purchasing for the round.
            Dim purchased As OrderResultClass = BuyUnit(own, enemies)
            If purchased IsNot Nothing AndAlso purchased.Succeeded Then
                Return purchased
            End If

            ' Purchasing is switched off here, so the queue is filled once per round.
            ' OrderByDescending on a Boolean puts True first: cargo ships lead, then sprite
            ' set 2 units, then units with longer maximum attack range, with ties broken by
            ' ascending id.
            deploying = False

            ' Once all purchases are done, queue the units to act: cargo ships first, then sprite set 2 transports, then by weapon range.
            For Each candidate In own.OrderByDescending(Function(t) UnitArt.IsCargoShip(game.GetIndividualType(t.IndividualTypeId).SpriteSetId)).
                                ThenByDescending(Function(t) game.GetIndividualType(t.IndividualTypeId).SpriteSetId = 2).
                                ThenByDescending(Function(t) game.GetIndividualType(t.IndividualTypeId).MaximumAttackRange).
                                ThenBy(Function(t) t.Id)
                forces.Enqueue(candidate)
            Next
        End If

        ' The queue is empty once every unit has finished, or when the side has no units on
        ' the map.
        If forces.Count = 0 Then
            Return Nothing
        End If

        ' The unit at the head of the queue acts.
        Dim unit As UnitClass = forces.Peek()
        ' The same unit stays at the head across calls, one order per call, until it leaves
        ' the queue.
        _ActingUnit = unit

        ' The last action may have removed the unit from the map (embarkation, destruction) or used up its action points.
        ' In that case the unit leaves the queue so that the next unit can act.
        If unit.IsDestroyed OrElse unit.IsEmbarked OrElse unit.ActionPoints <= 0 Then
            ' Leaving the queue clears the per-unit state. The call still returns either a
            ' range practice or an empty successful result, so the caller keeps calling and
            ' does not mistake the change of unit for the end.
            forces.Dequeue()
            handlingDone = False
            visited.Clear()
            Return If(TryRangeCheck(unit), New OrderResultClass(True, "", 0, 0, Nothing, Nothing, Nothing, False))
        End If

        ' Having determined the unit to take action, we move on to determine the unit's course of action.
        visited.Add(unit.Position)
        ' The current cell is marked first, so the plan never picks a move back to where the
        ' unit stands. Each call builds a new plan, so no rating carries over between calls.
        Dim plan As New UnitPlan(Me, unit, own, enemies)

        ' The plan chooses an order, which is then executed.
        Dim order As UnitOrderClass = plan.Choose()
        If order IsNot Nothing Then
            ' The passenger is captured before the order runs, so it can still be queued after
            ' an unload.
            Dim passenger As UnitClass = unit.Passenger
            Dim result As OrderResultClass = engine.ExecuteOrder(order)
            If result.Succeeded Then
                _ExecutedOrder = order
                If order.Kind = OrderKind.Move Then
                    ' The claimed cell is the plan's goal, not the cell actually reached;
                    ' ConsiderMove in later plans divides the value of that goal for every
                    ' other unit for the rest of the round.
                    assignments(unit.Id) = plan.Goal
                End If

                ' Once unloaded, the passenger joins the queue to act on its own.
                If order.Kind = OrderKind.Unload Then
                    ' Blocks further ferry orders and rider loading until this unit leaves the
                    ' queue.
                    handlingDone = True
                    ' The passenger joins at the back, so it acts after the units already
                    ' queued; the Contains check keeps it from being queued twice.
                    If passenger IsNot Nothing AndAlso Not forces.Contains(passenger) Then
                        forces.Enqueue(passenger)
                    End If
                End If

                Return result
            End If
        End If

        ' A unit with nothing more to do leaves the queue.
        forces.Dequeue()
        ' A Nothing order or a failed order ends the unit's turn here; a failed order is not
        ' retried.
        handlingDone = False
        visited.Clear()

        ' Its turn ends with a range practice if one is due.
        Return If(TryRangeCheck(unit), New OrderResultClass(True, "", 0, 0, Nothing, Nothing, Nothing, False))
    End Function

    ''' <summary>
    ''' Once per round, in the afternoon, a unit standing at its duty post
    ''' fires at its practice square, when that square is seen, empty, in
    ''' range and in clear sight. The practice costs 50 action points.
    ''' </summary>
    ''' <remarks>
    ''' The firing is shown to the human player when both the unit and the
    ''' practice square are visible to them.
    ''' </remarks>
    Private Function TryRangeCheck(ByVal unit As UnitClass) As OrderResultClass
        ' The null-conditional makes square Nothing both for a unit without a duty and for a
        ' duty without a practice square. The remaining checks require the afternoon phase, no
        ' practice yet this round by any unit, a unit on the map standing exactly on its post,
        ' and the 50 action points spent below.
        Dim square = unit.Duty?.PracticeSquare
        If square Is Nothing OrElse
            Not game.Phase = DayPhase.Afternoon OrElse
            round = lastDrillRound OrElse
            unit.IsDestroyed OrElse unit.IsEmbarked OrElse
            unit.Position <> unit.Duty.Post OrElse unit.ActionPoints < 50 Then
            Return Nothing
        End If

        ' The practice square must be seen and empty, in range and in clear sight.
        Dim position As Point = square.Value
        If Not (recon.CanSeeUnits(position.X, position.Y) AndAlso game.GetUnitsAt(position.X, position.Y).Count = 0) OrElse
           Not CombatRulesClass.HasShooterInRange(game, unit, HexRulesClass.Distance(unit.Position, position)) OrElse
           Not ReconRulesClass.TraceSightLine(game.Map, unit.Position, position, recon, Nothing, 1.0) = PlayerSightStatus.TerrainVisible Then
            Return Nothing
        End If

        ' Recorded before the points are spent, so no other unit practises this round.
        lastDrillRound = round

        ' Only action points change; no combat is resolved here.
        unit.SpendAP(50)

        ' Show the firing to the human player if they can see it.
        Dim humanRecon = game.GetRecon(game.Players.First(Function(p) Not p.IsComputer).Id)
        ' The human is the first player not marked as a computer player; the happening list
        ' stays empty unless that player sees both the unit and the square.
        Dim happenings As New List(Of UiHappening)
        If humanRecon.CanSeeUnits(unit.Column, unit.Row) AndAlso humanRecon.IsTerrainVisible(position.X, position.Y) Then
            ' The happening carries the unit's living individuals and the path from its post
            ' to the square for display.
            happenings.Add(New UiUnitFiring(
                unit.Id, unit.Position, position,
                unit.Individuals.Where(Function(m) Not m.IsDestroyed).Select(Function(m) m.Id),
                New Dictionary(Of Integer, IReadOnlyList(Of Integer))(), False, False, False))
        End If

        ' Reports 50 action points spent and the unit's remainder, and is marked successful,
        ' so TakeAction returns it as this call's step.
        Return New OrderResultClass(True, "Afternoon range check.", 50, unit.ActionPoints, Nothing, Nothing, happenings, False)
    End Function

#Region "Memory"

    ''' <summary>Remember what can currently be seen: which cells the side
    ''' sees, and where its enemies are or are no longer.</summary>
    Private Sub RememberContacts(ByVal enemies As UnitClass())
        ' Cells in sight now are stamped with the current round, which Scout compares to find
        ' cells that are unseen or stale.
        For row As Integer = 0 To game.Map.Height - 1
            For col As Integer = 0 To game.Map.Width - 1
                If recon.CanSeeUnits(col, row) Then
                    lastScouted(col, row) = round
                End If
            Next
        Next

        ' Any remembered position now in sight is dropped, whether or not an enemy still
        ' stands there; ToArray lets entries be removed during the loop.
        For Each sighting In sightings.ToArray()
            If recon.CanSeeUnits(sighting.Value.X, sighting.Value.Y) Then
                sightings.Remove(sighting.Key)
            End If
        Next

        ' Enemies in sight are written back with their current cells. Example: an enemy last
        ' seen at (4,5) that slips out of sight stays remembered at (4,5) until that cell is
        ' in sight again, and is then forgotten.
        For Each enemy In enemies
            sightings(enemy.Id) = enemy.Position
        Next
    End Sub

#End Region

#Region "Purchases"

    ''' <summary>Ascertain whether a flag belongs to the side the computer
    ''' controls.</summary>
    Private Function Friendly(ByVal site As VictoryFlagClass) As Boolean
        ' An OwnerRegimeId equal to Nothing, that is 0, marks an unowned flag, which is never
        ' friendly; AndAlso keeps GetRegime from being called for it.
        Return site.OwnerRegimeId <> Nothing AndAlso game.GetRegime(site.OwnerRegimeId).PlayerId = side
    End Function

    ''' <summary>
    ''' Rate every recruitment offer at every base the side holds and, if
    ''' the side can afford the best one, recruit it.
    ''' </summary>
    Private Function BuyUnit(ByVal own As UnitClass(), ByVal enemies As UnitClass()) As OrderResultClass
        ' bestValue starts at 0 and the comparison below is strict, so an offer rated 0 or
        ' less is never chosen.
        Dim bestValue As Double
        Dim preferred As BaseRecruit = Nothing
        Dim at As Point

        ' Every offer at every base held by the side competes in one ranking; among equal
        ' values the first one found wins.
        For Each flag In game.VictoryFlags.Where(Function(f) f.IsBase AndAlso Friendly(f))
            ' With no enemy in sight, the enemy distance defaults to 999, so no threat bonus
            ' applies; with no target flag, the target distance defaults to 20.
            Dim regime = game.GetRegime(flag.OwnerRegimeId)

            ' The distance to the nearest seen enemy unit.
            Dim nearestEnemy As Integer = enemies.Select(Function(u) HexRulesClass.Distance(flag.Position, u.Position)).DefaultIfEmpty(999).Min()

            ' The distance to the nearest flag not held by the side.
            Dim nearestTarget As Integer = game.VictoryFlags.Where(Function(f) Not Friendly(f)).
                                              Select(Function(f) HexRulesClass.Distance(f.Position, flag.Position)).
                                              DefaultIfEmpty(20).Min()

            ' Offers come from the faction of the regime that holds this base, so bases of
            ' different regimes can offer different units.
            For Each offer In OperationalCityGameEngine.RecruitmentOffers(regime.FactionId)
                ' Reject naval offers if the base has nowhere to launch them.
                If UnitArt.IsNaval(offer.SpriteSet) AndAlso Not OperationalCityGameEngine.LaunchHex(game, flag.Position, side).HasValue Then
                    Continue For
                End If

                ' The value of an offer per credit reflects its strength and reach.
                Dim kind = game.GetIndividualType(offer.TypeId)
                Dim ownCount As Integer = own.Count(Function(u) u.IndividualTypeId = offer.TypeId)
                ' Per credit: the offer's size times the square root of hitpoints times
                ' attack, plus 8 per hex of maximum range, divided by price. Example: 4
                ' individuals with 16 hitpoints, attack 4 and range 2 at a price of 40 give 4
                ' × (8 + 16) / 40 = 2.4.
                Dim value As Double = offer.Count * (Math.Sqrt(CDbl(kind.Hitpoints) * kind.AttackValue) + CDbl(8 * kind.MaximumAttackRange)) / offer.Price

                ' Ships are only wanted when there is a target overseas or enemy ships to fight.
                If UnitArt.IsNaval(kind.SpriteSetId) Then
                    ' A flag on a cell with no island number gets 0, so it counts as overseas
                    ' unless the base cell also has no number.
                    Dim targetOverseas = game.VictoryFlags.Any(Function(f) Not Friendly(f) AndAlso IslandAt(f.Position) <> IslandAt(flag.Position))
                    Dim enemyAtSea = enemies.Any(Function(u) UnitArt.IsNaval(game.GetIndividualType(u.IndividualTypeId).SpriteSetId))

                    ' One transport is wanted when a target lies overseas.
                    If UnitArt.IsCargoShip(kind.SpriteSetId) Then
                        ' This fixed value replaces the per-credit rating; once the side owns
                        ' one cargo ship, ownCount makes every further one worth 0.
                        value = If(targetOverseas AndAlso ownCount = 0, 110, 0)
                    Else
                        ' Other naval types rate 75 when an enemy ship is in sight, 40 when
                        ' only an overseas target exists, and 0 otherwise.
                        value = If(enemyAtSea, 75, If(targetOverseas, 40, 0))
                    End If
                End If

                ' Flying units ignore the terrain and are worth more.
                If kind.Flies Then
                    ' The multiplier also scales any fixed naval value set above.
                    value *= 1.35
                End If

                ' Only one transport of sprite set 2 is wanted, and only while there are flags.
                If kind.SpriteSetId = 2 Then
                    ' This replaces every value set above, including the flying bonus, so the
                    ' type is rated 15 or 0 before the type 9 and variety factors.
                    value = If(ownCount = 0 AndAlso game.TotalFlags > 0, 15, 0)
                End If

                ' The first unit of type 9 is worth three times as much.
                If offer.TypeId = 9 AndAlso ownCount = 0 Then
                    value *= 3
                End If

                ' Favour variety, bases near targets and bases under threat.
                value = value / (1.0 + 0.45 * ownCount) * (1.0 + 0.6 / (1 + nearestTarget) + If(nearestEnemy <= 3, 0.45, 0))

                ' The line above divides by 1 + 0.45 per unit of this type already owned, and
                ' multiplies by 1 + 0.6 / (1 + target distance), plus 0.45 when an enemy is
                ' within 3. Example: 2.4 with one owned, a target 3 away and an enemy 2 away
                ' gives 2.4 / 1.45 × (1.15 + 0.45) ≈ 2.65.
                If value > bestValue Then
                    bestValue = value
                    preferred = offer
                    at = flag.Position
                End If
            Next
        Next

        ' When the computer has enough credit, the preferred offer is recruited.
        If preferred IsNot Nothing AndAlso preferred.Price <= game.Credits(side) Then
            ' The unit is recruited at the chosen base, and the result, successful or not,
            ' goes back to TakeAction.
            Return engine.Recruit(at, preferred.TypeId)
        End If

        ' Reached when no offer rated above 0 or the best one costs more than the side's
        ' credits; a cheaper affordable offer is not tried, and TakeAction then ends
        ' purchasing for the round.
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' The computer's assessment of what a particular unit can do on its
    ''' turn and which course of action best serves the side.
    ''' </summary>
    Private NotInheritable Class UnitPlan

        ''' <summary>
        ''' The plan reads the commander's shared memory (visited, assignments, sightings, recon
        ''' and the island charts); apart from FerryOrder recording pickupIsland, it writes only
        ''' its own fields.
        ''' </summary>
        Private ReadOnly ai As ComputerCommander
        Private ReadOnly game As GameDataClass
        Private ReadOnly unit As UnitClass
        Private ReadOnly kind As IndividualTypeClass
        Private ReadOnly own As UnitClass()
        Private ReadOnly enemies As UnitClass()

        ''' <summary>The positions of the seen enemy units.</summary>
        Private ReadOnly enemyHexes As HashSet(Of Point)
        ''' <summary>
        ''' Its costs are compared directly with the unit's action points, so they are treated
        ''' as the cost from the unit's current cell.
        ''' </summary>
        Private ReadOnly routes As MovementRulesClass.RouteSearch

        ''' <summary>Each cell considered as a goal, with the best value
        ''' found for moving there.</summary>
        Private ReadOnly moves As New Dictionary(Of Point, Double)

        ''' <summary>The attacks which the unit can make now, each with its
        ''' order and value.</summary>
        Private ReadOnly shots As New List(Of (Order As UnitOrderClass, Value As Double))

        ''' <summary>Ascertain whether a cell holds an enemy transport that
        ''' a unit whose duty is to hunt transports should go after.
        ''' </summary>
        Private Function IsPriorityTransport(ByVal cell As Point) As Boolean
            ' Units without a duty, or whose duty does not hunt transports, never get the
            ' bonus; otherwise any seen enemy in the cell of sprite set 2, or any cargo ship
            ' there, qualifies.
            If unit.Duty Is Nothing OrElse Not unit.Duty.HuntsTransports Then
                Return False
            End If

            Return enemies.Any(Function(e) e.Position = cell AndAlso
                (game.GetIndividualType(e.IndividualTypeId).SpriteSetId = 2 OrElse
                 UnitArt.IsCargoShip(game.GetIndividualType(e.IndividualTypeId).SpriteSetId)))
        End Function

        Friend Sub New(ByVal ai As ComputerCommander, ByVal unit As UnitClass, ByVal own As UnitClass(), ByVal enemies As UnitClass())
            Me.ai = ai
            game = ai.game
            Me.unit = unit
            ' The unit's own type drives movement costs and range here; individuals may have
            ' other types, which ConsiderFiringPositions takes into account.
            kind = game.GetIndividualType(unit.IndividualTypeId)
            Me.own = own
            Me.enemies = enemies
            ' A set, so a cell with several enemies is rated once.
            enemyHexes = New HashSet(Of Point)(enemies.Select(Function(e) e.Position))
            routes = New MovementRulesClass.RouteSearch(unit, True)
        End Sub

        ''' <summary>
        ''' The highest value seen so far, from attacks and moves alike. It gates the holding
        ''' rule, sea support and scouting, while TestPlans chooses from shots and moves.
        ''' </summary>
        Private bestScore As Double
        ''' <summary>
        ''' Set by attacks and cleared when a move outscores them; Choose uses it only to tell
        ''' whether anything at all was found.
        ''' </summary>
        Private bestOrder As UnitOrderClass

        ''' <summary>
        ''' The target cell of the best rated move, not the cell where the unit stops;
        ''' TakeAction stores it in assignments after a successful move. For a cargo ship it is
        ''' the chosen sea cell beside a beach.
        ''' </summary>
        Friend Goal As Point

        ''' <summary>
        ''' Plan the unit's duty: an escort stays close to the nearest unit
        ''' of its escorted type, a guard keeps to its station and engages
        ''' enemies within reach of its post or patrol point. Returns
        ''' whether the duty applies.
        ''' </summary>
        Private Function PlanCampaignDuty() As Boolean
            ' An escort duty is checked first and skips the station and engagement logic
            ' entirely.
            Dim duty As CampaignDuty = unit.Duty
            If duty.EscortType <> 0 Then
                Dim escorted As UnitClass = own.Where(Function(u) u.IndividualTypeId = duty.EscortType).
                    OrderBy(Function(u) HexRulesClass.Distance(unit.Position, u.Position)).FirstOrDefault()
                ' With no unit of the escorted type on the map the duty does not apply, and
                ' Choose falls back to the normal plan.
                If escorted Is Nothing Then
                    Return False
                End If

                ' Rejoin the escorted unit when more than two cells away.
                If HexRulesClass.Distance(unit.Position, escorted.Position) > 2 Then
                    ' Scans the box of rows and columns within two of the escorted unit and
                    ' keeps cells within hex distance 2. Example: cells at distance 1 rate 167
                    ' and at distance 2 rate 159, each with an arrival bonus of 80; the
                    ' escorted unit's own cell rates 175.
                    For row As Integer = Math.Max(0, escorted.Row - 2) To Math.Min(game.Map.Height - 1, escorted.Row + 2)
                        For col As Integer = Math.Max(0, escorted.Column - 2) To Math.Min(game.Map.Width - 1, escorted.Column + 2)
                            Dim cell As New Point(col, row)
                            Dim distance As Integer = HexRulesClass.Distance(cell, escorted.Position)
                            If distance <= 2 Then
                                ConsiderMove(cell, 175 - 8 * distance, 80)
                            End If
                        Next
                    Next
                End If

                ' Within two cells no move is considered, so only the attacks gathered in
                ' Choose compete, and with none the unit holds.
                Return True
            End If

            ' The station comes from the duty, given the round and the unit's cell, and is
            ' rated 135 with a bonus of 32 when it can be reached this turn.
            Dim station As Point = duty.Station(ai.round, unit.Position)
            ConsiderMove(station, 135, 32)

            ' An enemy is engaged when it lies within the duty radius plus the unit's maximum
            ' range of the post, or of the patrol point when one is set. Example: radius 3 and
            ' range 2 allow targets up to 5 cells from either point.
            For Each enemy In enemyHexes
                If HexRulesClass.Distance(enemy, duty.Post) > duty.Radius + kind.MaximumAttackRange Then
                    If Not duty.PatrolTo.HasValue Then
                        Continue For
                    End If
                    If HexRulesClass.Distance(enemy, duty.PatrolTo.Value) > duty.Radius + kind.MaximumAttackRange Then
                        Continue For
                    End If
                End If
                ' Passing the duty limits firing positions to cells the duty covers.
                ConsiderFiringPositions(enemy, duty)
            Next

            Return True
        End Function

        ''' <summary>
        ''' The unit's best order: an unloading, an attack, a move or a
        ''' loading, or <c>Nothing</c> if it should hold.
        ''' </summary>
        Friend Function Choose() As UnitOrderClass
            ' Cargo ships never attack, seek flags or scout; FerryOrder alone decides their
            ' order.
            If UnitArt.IsCargoShip(kind.SpriteSetId) Then
                Return FerryOrder()
            End If

            ' Read before any move and used by the holding rule below.
            Dim building As VictoryFlagClass = game.BuildingAt(unit.Position)

            ' A unit carrying a passenger unloads it once it has moved or enemies are near.
            If unit.Passenger IsNot Nothing AndAlso (ai.visited.Count > 1 OrElse enemies.Any(Function(e) HexRulesClass.Distance(e.Position, unit.Position) <= 3)) Then
                ' visited holds the start cell plus each cell reached this turn, so a count
                ' above 1 means the unit has moved. The unload is previewed, so a refused
                ' unload falls through to the other options.
                Dim unload As UnitOrderClass = UnitOrderClass.Unload(unit.Id)
                If ai.engine.PreviewOrder(unload).Succeeded Then
                    Return unload
                End If
            End If

            ' Rate an attack on each seen enemy.
            For Each enemy In enemyHexes
                ' Every seen enemy cell is previewed as an attack; any attack the preview
                ' refuses is skipped.
                Dim order As UnitOrderClass = UnitOrderClass.Attack(unit.Id, enemy.X, enemy.Y)
                Dim preview As OrderResultClass = ai.engine.PreviewOrder(order)
                If preview.Succeeded Then
                    Dim combat As CombatResultClass = preview.Combat
                    ' Hit chance times CumulativeEffectiveAttack over EffectiveAttack (at
                    ' least 1), capped below at the number of targets. Example: hit 0.5, 12
                    ' over 4 gives 1.5; with three targets and no response the value is 175 +
                    ' 37.5 + 20 = 232.5.
                    Dim killsWorth As Double = combat.HitProbability * combat.CumulativeEffectiveAttack / Math.Max(1.0, combat.EffectiveAttack)
                    Dim value As Double = 175.0 + 25.0 * Math.Min(killsWorth, combat.TargetIndividualCount) + If(combat.TargetCanRespond, 0, 20)

                    ' Attacking an enemy in a building is welcome.
                    If game.BuildingAt(enemy) IsNot Nothing Then
                        value += 10
                    End If

                    ' A transport is a prime target for a transport hunter.
                    If IsPriorityTransport(enemy) Then
                        value += 100
                    End If

                    ' Every successful preview is kept for TestPlans, whatever its rank.
                    shots.Add((order, value))

                    If value > bestScore Then
                        bestOrder = order
                        bestScore = value
                    End If
                End If
            Next

            ' A unit with a duty follows it.
            If unit.Duty IsNot Nothing AndAlso PlanCampaignDuty() Then
                ' With a duty that applies, flags, firing positions, sea support and scouting
                ' are all skipped.
                Return TestPlans()
            End If

            ' Consider moving to each flag not held by the side.
            For Each flag In game.VictoryFlags.Where(Function(f) Not ai.Friendly(f))

                ' Richer flags are worth more, and flags held by another side more again.
                Dim desiredness As Integer = 95 + flag.Value * 24 + If(flag.OwnerRegimeId <> Nothing, 12, 0)

                ' A flag that would win the game is the most important goal of all.
                Dim triumphant As Boolean = ai.game.Income(ai.side) + flag.Value >= ai.game.FlagsToWin
                ' Example: a flag of value 2 held by another side rates 95 + 48 + 12 = 155.
                ' The 900 for a winning flag is an arrival bonus, so it counts only when
                ' ConsiderMove finds the flag reachable this turn.
                ConsiderMove(flag.Position, desiredness, If(triumphant, 900, 55))
            Next

            ' The only unit holding a friendly building stays when enemies are close, unless it has a strong attack.
            If own.Length > 1 AndAlso
               building IsNot Nothing AndAlso ai.Friendly(building) AndAlso
               own.Count(Function(u) u.Position = unit.Position) = 1 AndAlso
               enemies.Any(Function(e) HexRulesClass.Distance(e.Position, unit.Position) <= 2) AndAlso bestScore < 175.0 Then
                ' bestScore here also includes the flag moves rated above, so a move rated 175
                ' or more also lets the unit leave. Returning Nothing ends the unit's turn in
                ' TakeAction.
                Return Nothing
            End If

            ' Consider firing positions against the four nearest enemies.
            For Each site In enemyHexes.OrderBy(Function(p) HexRulesClass.Distance(unit.Position, p)).Take(4)
                ' Only the four nearest enemy cells are searched, which bounds the scan of
                ' cells around targets.
                ConsiderFiringPositions(site)
            Next

            ' A unit of type 9 goes to own units that are not fully recharged.
            If unit.IndividualTypeId = 9 Then
                ' A unit with no recharge value defaults to 100 and is skipped; each unit
                ' below 100 yields a move to its cell rated 115 with a bonus of 32.
                For Each carrier In own.Where(Function(u) game.UnionRecharge(u).GetValueOrDefault(100) < 100)
                    ConsiderMove(carrier.Position, 115, 32)
                Next
            End If

            ' Without a strong plan, consider the sea.
            If bestScore < 150.0 Then
                ' Attacks and moves rated 150 or more suppress sea support, while weaker
                ' options still compete with it.
                ConsiderSeaSupport()
            End If

            ' Both tests together mean that neither an attack nor any move rated above 0 was
            ' found.
            If bestOrder Is Nothing AndAlso bestScore = 0 Then
                ' With nothing better to do, head for the last known enemy positions, or else scout.
                For Each markedEnemy In ai.sightings.Values
                    ' Remembered enemy positions, including those now out of sight, rate 100
                    ' with a bonus of 12.
                    ConsiderMove(markedEnemy, 100, 12)
                Next

                If bestScore = 0 Then
                    Scout()
                End If
            End If

            ' TestPlans makes the final choice; only a move goes on to the loading check
            ' below.
            Dim chosen As UnitOrderClass = TestPlans()
            If chosen Is Nothing OrElse chosen.Kind <> OrderKind.Move Then
                Return chosen
            End If

            ' A transport of sprite set 2 making a long move away from enemies takes a small friendly unit along.
            Dim destination As Point = chosen.Destination
            ' A move of three or more cells, with no seen enemy within 3 and no unload yet in
            ' this unit's turn, lets a sprite set 2 unit pick up a rider first.
            If kind.SpriteSetId = 2 AndAlso Not ai.handlingDone AndAlso unit.Passenger Is Nothing AndAlso
               HexRulesClass.Distance(unit.Position, destination) >= 3 AndAlso
               Not enemies.Any(Function(e) HexRulesClass.Distance(e.Position, unit.Position) <= 3) Then
                ' The rider must share the cell, be another unit, have at most four living
                ' individuals and be of an attacking type; the first match in own is taken,
                ' and a refused load falls back to the move.
                Dim rider As UnitClass = own.FirstOrDefault(Function(u) u.Position = unit.Position AndAlso u IsNot unit AndAlso
                    u.LivingIndividualCount <= 4 AndAlso game.GetIndividualType(u.IndividualTypeId).AttackValue > 0)
                If rider IsNot Nothing Then
                    Dim load As UnitOrderClass = UnitOrderClass.Load(unit.Id, rider.Id)
                    If ai.engine.PreviewOrder(load).Succeeded Then
                        Return load
                    End If
                End If
            End If

            Return chosen
        End Function

        ''' <summary>
        ''' Compare the best attacks and the best moves, each with the
        ''' expected outcome of the fire that may follow, and return the
        ''' best order.
        ''' </summary>
        Private Function TestPlans() As UnitOrderClass
            ' Starts at Double.MinValue, so the first candidate assessed is taken even with a
            ' negative value; with no shots and no moves the result is Nothing.
            Dim bestPlan As UnitOrderClass = Nothing
            Dim bestPlanValue As Double = Double.MinValue

            ' Assess the four best attacks.
            For Each shot In shots.OrderByDescending(Function(s) s.Value).Take(4)
                ' An attack is rated from the current cell with all action points. Example: a
                ' shot worth 232.5 whose trials average 39 rates 271.5.
                Dim value As Double = shot.Value + TrialExchange(unit.Position, unit.ActionPoints, shot.Order.Destination)
                If value > bestPlanValue Then
                    bestPlanValue = value
                    bestPlan = shot.Order
                End If
            Next

            ' Assess the eight best moves.
            Dim moved As New HashSet(Of Point)
            Dim routeCost As Integer
            Dim stepCost As Integer
            For Each reachedFurthest In moves.OrderByDescending(Function(k) k.Value).Take(8)
                ' A route is searched to each of the eight highest rated goal cells; a goal
                ' with no route is dropped.
                Dim route As IReadOnlyList(Of Point) = routes.FindRoute(game, kind, reachedFurthest.Key, ai.recon, routeCost)
                If route IsNot Nothing Then
                    ' Follow the route as far as this turn allows, stopping at a building not held by the side.
                    Dim furthest As Point = unit.Position
                    Dim spent As Integer = 0
                    ' The walk stops at the first step whose cost exceeds the unit's action
                    ' points, or right after entering a building not held by the side. spent
                    ' keeps the cost of the last step taken for the trial below.
                    For hex As Integer = 1 To route.Count - 1
                        If Not routes.TryCost(game, kind, route(hex), ai.recon, stepCost) OrElse
                           stepCost > unit.ActionPoints Then
                            Exit For
                        End If

                        furthest = route(hex)
                        spent = stepCost

                        Dim building = game.BuildingAt(furthest)
                        If building IsNot Nothing AndAlso
                           Not ai.Friendly(building) Then
                            Exit For
                        End If
                    Next

                    ' Do not return to a cell already visited this turn.
                    If ai.visited.Contains(furthest) Then
                        ' This includes the start cell, so a goal whose first step is
                        ' unaffordable yields no move.
                        Continue For
                    End If

                    ' Each end point is assessed once.
                    If Not moved.Add(furthest) Then
                        Continue For
                    End If

                    ' A move is worth its goal plus the best fire exchange from where it ends.
                    Dim worth As Double = reachedFurthest.Value
                    Dim likelyExchangeGain As Double = 0
                    ' Only the three nearest enemy cells are tried, each only when
                    ' HasShooterInRange allows a shot from the end point, using the action
                    ' points left after the move.
                    For Each site In enemyHexes.OrderBy(Function(p) HexRulesClass.Distance(furthest, p)).Take(3)
                        Dim siteDistance As Integer = HexRulesClass.Distance(furthest, site)
                        If CombatRulesClass.HasShooterInRange(game, unit, siteDistance) Then
                            likelyExchangeGain = Math.Max(likelyExchangeGain, TrialExchange(furthest, unit.ActionPoints - spent, site))
                        End If
                    Next
                    worth += likelyExchangeGain

                    For Each enemy In enemies
                        ' Each enemy that could fire on the end point lowers the worth of the move.
                        Dim enemyKind As IndividualTypeClass = game.GetIndividualType(enemy.IndividualTypeId)
                        Dim distanceToFurthest As Integer = HexRulesClass.Distance(enemy.Position, furthest)
                        ' An enemy counts only with 50 or more action points, a weapon that
                        ' reaches the end point and a clear sight line as traced on this
                        ' side's view; each such enemy costs 9.
                        If enemy.ActionPoints >= 50 AndAlso CombatRulesClass.WeaponCanReach(game.Map, enemyKind, enemy.Position, furthest, distanceToFurthest, ai.recon) AndAlso
                           ReconRulesClass.TraceSightLine(game.Map, enemy.Position, furthest, ai.recon, Nothing, 1.0) = PlayerSightStatus.TerrainVisible Then
                            worth -= 9
                        End If
                    Next

                    ' A move must strictly beat the best so far, and attacks are assessed
                    ' first, so a move of equal value never displaces an attack or an earlier
                    ' move.
                    If worth <= bestPlanValue Then
                        Continue For
                    End If

                    bestPlanValue = worth
                    ' Goal keeps the target cell while the order moves only to the reachable
                    ' end point.
                    Goal = reachedFurthest.Key
                    bestPlan = UnitOrderClass.Move(unit.Id, furthest.X, furthest.Y)
                End If
            Next

            Return bestPlan
        End Function

        ''' <summary>Make a trial copy of a unit's living individuals at a
        ''' given position, so that a fight can be simulated without
        ''' affecting the game.</summary>
        Private Shared Function CopyFormation(ByVal original As UnitClass, ByVal position As Point, ByVal ap As Integer) As UnitClass
            ' Destroyed individuals are dropped and new IndividualClass objects are built, so
            ' the trial unit holds none of the original's individual objects; id, name and
            ' regime are kept.
            Dim trialIndividuals = original.Individuals.Where(Function(m) Not m.IsDestroyed).
                Select(Function(m) New IndividualClass(m.Id, m.Name, m.IndividualTypeId, m.IsLeader, m.PortraitId, m.MountId))
            Return New UnitClass(
                original.Id, original.Name, original.RegimeId, original.IndividualTypeId,
                position.X, position.Y, ap, trialIndividuals)
        End Function

        ''' <summary>Simulate firing from a position at the enemies in a
        ''' target cell and give the average gain: inflicted casualties
        ''' count for, casualties suffered against.</summary>
        Private Function TrialExchange(ByVal position As Point, ByVal ap As Integer, ByVal target As Point) As Double
            ' The shot count below allows one shot per 50 action points, so with fewer there
            ' is no shot and no gain.
            If ap < 50 Then
                Return 0
            End If

            ' The enemies in the target cell.
            Dim defenders As UnitClass() = enemies.Where(Function(e) e.Position = target).ToArray()
            ' If no seen enemy stands in the target cell, each trial stops at once and the
            ' result is 0.
            Dim shoot As Integer = HexRulesClass.Distance(position, target)

            ' Three trials with fixed seeds.
            Dim total As Double = 0
            For trial As Integer = 1 To 3

                ' Fresh copies of both sides for each trial.
                Dim attacker As UnitClass = CopyFormation(unit, position, ap)
                Dim trialDefenders As UnitClass() = defenders.Select(Function(t) ComputerCommander.UnitPlan.CopyFormation(t, target, t.ActionPoints)).ToArray()
                ' Seeds depend only on the trial number and the round, so every assessment
                ' within one round draws the same random numbers.
                Dim rng As New Random(trial * 197 + ai.round)
                Dim injuries = New List(Of UiHappening)()
                ' This local shadows the list field of the same name within this method.
                ' Example: 120 action points allow 2 shots, 75 allow 1, and there are never
                ' more than 2.
                Dim shots As Integer = Math.Min(2, ap \ 50)
                For shot As Integer = 1 To shots

                    ' Stop once either side is gone.
                    Dim targets As UnitClass() = trialDefenders.Where(Function(t) Not t.IsDestroyed).ToArray()
                    If targets.Length = 0 OrElse attacker.IsDestroyed Then
                        Exit For
                    End If

                    Dim firepower As CombatResultClass = CombatRulesClass.DescribeAttack(game, attacker, targets, target, shoot, ai.recon, False)
                    If Not firepower.HasAttackingShooter Then
                        Exit For
                    End If

                    ' Score the outcome.
                    Dim worth As CombatResultClass = CombatRulesClass.ResolveAttack(firepower, rng, injuries, False, True)
                    ' Each shot scores 15, plus 24 per enemy casualty, minus 19 per own
                    ' casualty. Example: one kill and no loss scores 39.
                    total += 15 + 24 * worth.TargetCasualties - 19 * worth.AttackerCasualties
                Next
            Next

            ' Average over the three trials.
            Return total / 3
        End Function

        ''' <summary>Consider moves by sea: warships gather beside the
        ''' side's transports and beside flags not held by the side; land
        ''' units with no target on their island make for a beach near an
        ''' empty transport.
        ''' </summary>
        Private Sub ConsiderSeaSupport()
            ' Cargo ships never reach this point because Choose sends them to FerryOrder, so
            ' this branch serves other naval units.
            If UnitArt.IsNaval(kind.SpriteSetId) Then
                For Each ship In own.Where(Function(u) UnitArt.IsCargoShip(game.GetIndividualType(u.IndividualTypeId).SpriteSetId))
                    ' Sea cells beside each own cargo ship rate 70 and those beside each flag
                    ' not held by the side rate 78, both with a bonus of only 3, so route cost
                    ' dominates.
                    For Each connectionHex In HexRulesClass.Neighbors(ship.Position)
                        If game.Map.Contains(connectionHex) AndAlso game.Map.TerrainAt(connectionHex.X, connectionHex.Y, ai.recon) = Terrain.TerrainKind.Sea Then
                            ConsiderMove(connectionHex, 70, 3)
                        End If
                    Next
                Next
                For Each objective In game.VictoryFlags.Where(Function(f) Not ai.Friendly(f))
                    For Each plausibleCell In HexRulesClass.Neighbors(objective.Position)
                        If game.Map.Contains(plausibleCell) AndAlso game.Map.TerrainAt(plausibleCell.X, plausibleCell.Y, ai.recon) = Terrain.TerrainKind.Sea Then
                            ConsiderMove(plausibleCell, 78, 3)
                        End If
                    Next
                Next

            ElseIf Not kind.Flies AndAlso kind.AttackValue <> 0 AndAlso enemies.Length <= 0 Then
                ' The landmass the unit stands on.
                Dim island As Integer = ai.IslandAt(unit.Position)

                ' Look overseas only when no target flag is on this island and there is another island to reach.
                Dim baseTargets() As VictoryFlagClass = game.VictoryFlags.Where(Function(f) Not ai.Friendly(f)).ToArray()
                ' A crossing is sought when this island holds no target flag and either target
                ' flags exist elsewhere or some beach lies on another island.
                If Not baseTargets.Any(Function(f) ai.IslandAt(f.Position) = island) AndAlso
                   (baseTargets.Length <> 0 OrElse Not ai.beaches.All(Function(p) ai.IslandAt(p) = island)) Then
                    ' Make for a beach of this island near an empty transport.
                    Dim transports As UnitClass() = own.Where(Function(u) UnitArt.IsCargoShip(game.GetIndividualType(u.IndividualTypeId).SpriteSetId) AndAlso u.Passenger Is Nothing).ToArray()
                    ' A unit already on a beach plans no further beach move, and with no empty
                    ' cargo ship nothing is considered.
                    If transports.Length <> 0 AndAlso Not ai.beaches.Contains(unit.Position) Then
                        ' Beaches of this island are ordered by the unit's distance plus the
                        ' distance to the nearest empty ship, and the eight lowest are rated.
                        ' Example: a beach 8 cells from the nearest ship rates 115 / 2 = 57.5
                        ' with a bonus of 8.
                        For Each plausibleBeach In ai.beaches.Where(Function(p) ai.IslandAt(p) = island).OrderBy(Function(p) HexRulesClass.Distance(p, unit.Position) + transports.Min(Function(t) HexRulesClass.Distance(p, t.Position))).Take(8)
                            Dim distanceToNearestTransport As Integer = transports.Min(Function(t) HexRulesClass.Distance(plausibleBeach, t.Position))
                            ConsiderMove(plausibleBeach, 115 / (1.0 + CDbl(distanceToNearestTransport) / 8), 8)
                        Next
                    End If
                End If
            End If
        End Sub

#Region "Transports"

        ''' <summary>The best order for a cargo ship: load a unit waiting on
        ''' a beach, land its passenger on a beach of another island with
        ''' objectives, or sail towards such a beach.</summary>
        Private Function FerryOrder() As UnitOrderClass
            ' Only one loading or unloading per round.
            If ai.handlingDone Then
                Return Nothing
            End If
            ' The passenger decides the mode: an empty ship seeks a unit to load, and a loaded
            ' ship seeks a beach to land on.
            Dim passenger As UnitClass = unit.Passenger

            ' The objectives: flags not held by the side and enemies last seen on land.
            Dim objectives As New List(Of Point)(
                game.VictoryFlags.Where(Function(f) Not ai.Friendly(f)).Select(Function(f) f.Position).
                Concat(ai.sightings.Values.Where(Function(cell) ai.IslandAt(cell) > 0)).
                Distinct())

            ' With no objective known, the beaches never seen become objectives.
            If objectives.Count = 0 Then
                ' A beach whose entry is 0 has not been stamped by RememberContacts in any
                ' round.
                objectives.AddRange(ai.beaches.Where(Function(p) ai.lastScouted(p.X, p.Y) = 0))
            End If

            ' An empty ship with nowhere to go stays put.
            If objectives.Count = 0 AndAlso passenger Is Nothing Then
                Return Nothing
            End If

            ' A loaded ship with no objective away from the island it loaded on makes for the beaches of other islands.
            If passenger IsNot Nothing Then
                Dim fromIsland As Integer
                ' A ship with no recorded pickup gets island 0.
                ai.pickupIsland.TryGetValue(unit.Id, fromIsland)
                ' When every objective lies on the pickup island, all beaches of other islands
                ' become objectives, so the passenger is carried away from it.
                If Not objectives.Any(Function(p) ai.IslandAt(p) <> fromIsland) Then
                    objectives.AddRange(ai.beaches.Where(Function(p) ai.IslandAt(p) <> fromIsland))
                End If
                If objectives.Count = 0 Then
                    Return Nothing
                End If
            End If

            ' The islands that hold objectives.
            Dim islands As New HashSet(Of Integer)(objectives.Select(Function(p) ai.IslandAt(p)))

            ' Find the cheapest sea cell beside a suitable beach.
            Dim bestCost As Double = Double.MaxValue
            ' bestCost is minimised: approach cost plus value, lowest first, so the value
            ' terms below act as penalties.
            Dim ferryOnto As UnitClass = Nothing
            Dim disembarkFrom As Integer
            ai.pickupIsland.TryGetValue(unit.Id, disembarkFrom)
            ' Candidates are land, non-flying, attacking units with no passenger and no duty.
            Dim cargoes() As UnitClass = own.Where(Function(u) Not UnitArt.IsNaval(game.GetIndividualType(u.IndividualTypeId).SpriteSetId) AndAlso
                    Not game.GetIndividualType(u.IndividualTypeId).Flies AndAlso
                    u.Passenger Is Nothing AndAlso u.Duty Is Nothing AndAlso game.GetIndividualType(u.IndividualTypeId).AttackValue > 0).ToArray()
            Dim arrivalPlace As Point
            Dim approachCost As Integer
            For Each beach In ai.beaches
                Dim island As Integer = ai.IslandAt(beach)
                Dim value As Double
                Dim cargo As UnitClass = Nothing
                If passenger Is Nothing Then
                    ' Pick up a unit standing on a beach, if there are objectives on some other island.
                    If Not islands.Any(Function(other) other <> island) Then
                        Continue For
                    End If
                    ' A pickup beach needs an objective island other than its own and an
                    ' eligible unit standing on it.
                    cargo = cargoes.FirstOrDefault(Function(u) u.Position = beach)
                    ' Do not take the last unit away from an island with objectives.
                    If cargo Is Nothing OrElse
                       (islands.Contains(island) AndAlso cargoes.Count(Function(u) ai.IslandAt(u.Position) = island) <= 1) Then
                        Continue For
                    End If
                    ' The 35 penalty favours islands without objectives, and subtracting up to
                    ' 6 favours fuller units. Example: approach cost 40 on an island without
                    ' objectives with a unit of 5 gives 35.
                    value = If(islands.Contains(island), 35, 0) - Math.Min(6, cargo.LivingIndividualCount)
                Else
                    ' Land on another island with objectives, on a free beach the passenger can enter.
                    If island = disembarkFrom OrElse Not islands.Contains(island) OrElse enemyHexes.Contains(beach) Then
                        ' A landing beach must lie on an objective island other than the
                        ' pickup island and hold no seen enemy.
                        Continue For
                    End If
                    ' AndAlso binds before OrElse: a forest beach is refused for a passenger
                    ' whose ForestMoveAP is 0, and a river beach for one that RequiresBridge.
                    If game.Map.TerrainAt(beach.X, beach.Y, ai.recon) = Terrain.TerrainKind.Forest AndAlso game.GetIndividualType(passenger.IndividualTypeId).ForestMoveAP = 0 OrElse
                       TerrainArt.IsRiver(game.Map.TerrainAt(beach.X, beach.Y, ai.recon)) AndAlso game.GetIndividualType(passenger.IndividualTypeId).RequiresBridge Then
                        Continue For
                    End If
                    ' Prefer beaches close to an objective and away from own units already there.
                    value = 14 * objectives.Where(Function(p) ai.IslandAt(p) = island).Min(Function(p) HexRulesClass.Distance(beach, p))
                    ' The penalty is 14 per cell from the beach to the nearest objective on
                    ' its island, plus 8 per eligible own unit already there. Example: an
                    ' objective 3 away and one own unit give 42 + 8 = 50 before the approach
                    ' cost.
                    value += 8 * cargoes.Count(Function(u) ai.IslandAt(u.Position) = island)
                End If

                ' Only sea cells beside the beach that the ship can reach are tried, each with
                ' its own approach cost.
                For Each seaCell In HexRulesClass.Neighbors(beach)
                    If game.Map.Contains(seaCell) AndAlso game.Map.TerrainAt(seaCell.X, seaCell.Y, ai.recon) = Terrain.TerrainKind.Sea AndAlso
                       routes.TryCost(game, kind, seaCell, ai.recon, approachCost) Then
                        Dim posit As Double = approachCost + value
                        If posit < bestCost Then
                            bestCost = posit
                            Goal = seaCell
                            arrivalPlace = beach
                            ferryOnto = cargo
                        End If
                    End If
                Next
            Next

            ' Nowhere to go.
            If bestCost = Double.MaxValue Then
                ' No beach qualified, or none had a reachable sea cell beside it.
                Return Nothing

                ' Already beside the chosen beach: load or land.
            ElseIf Goal = unit.Position Then
                ' Goal equal to the current cell means the ship already lies beside the chosen
                ' beach; loading or landing needs at least 25 action points.
                If unit.ActionPoints < 25 Then
                    Return Nothing

                ElseIf passenger IsNot Nothing Then
                    ' Lands on the beach chosen together with this sea cell.
                    Return UnitOrderClass.LandPassengers(unit.Id, arrivalPlace)
                Else
                    ' Remember where the passenger was picked up.
                    ai.pickupIsland(unit.Id) = ai.IslandAt(arrivalPlace)
                    Return UnitOrderClass.Load(unit.Id, ferryOnto.Id)
                End If
            Else
                ' Sail along the route as far as this turn allows.
                Dim routeCost As Integer
                Dim furthest As Point = unit.Position
                ' Waypoints after the start are followed while their cost from the start stays
                ' within the action points; routeCost is reused to receive each waypoint's
                ' cost.
                For Each waypoint In routes.FindRoute(game, kind, Goal, ai.recon, routeCost).Skip(1)
                    If Not routes.TryCost(game, kind, waypoint, ai.recon, routeCost) Then
                        Exit For
                    End If
                    If routeCost > unit.ActionPoints Then
                        Exit For
                    End If
                    furthest = waypoint
                Next

                ' Stopping on a cell already visited this turn, including the start when no
                ' step is affordable, ends the ship's turn.
                If ai.visited.Contains(furthest) Then
                    Return Nothing
                End If

                Return UnitOrderClass.Move(unit.Id, furthest.X, furthest.Y)
            End If
        End Function

#End Region

        ''' <summary>Rate a move to a cell: the value shrinks with the cost
        ''' of getting there and with other units already heading there, and
        ''' gains a bonus if the cell can be reached this turn. The best
        ''' rated cell becomes the goal.</summary>
        Private Sub ConsiderMove(ByVal cell As Point, ByVal value As Double, ByVal arrivalBonus As Double)
            ' Visited cells and cells holding seen enemies are never goals, so a unit is not
            ' sent back along its path or into an enemy.
            If ai.visited.Contains(cell) OrElse enemyHexes.Contains(cell) Then
                Return
            End If

            Dim cost As Integer
            ' Cells with no known route are dropped without a trace.
            If routes.TryCost(game, kind, cell, ai.recon, cost) Then
                ' Example: value 155 at cost 70 becomes 155 / 1.5 ≈ 103.3; with 100 action
                ' points it gains a bonus of 55, to 158.3; if one other unit has claimed this
                ' cell, dividing by 1.25 gives about 126.7.
                value /= 1.0 + CDbl(cost) / 140
                If cost <= unit.ActionPoints Then
                    value += arrivalBonus
                End If
                value /= 1.0 + 0.25 * ai.assignments.Where(Function(a) a.Key <> unit.Id AndAlso a.Value = cell).Count()
                Dim worth As Double
                ' Keeps the highest value per cell across all callers; TestPlans ranks these.
                If Not moves.TryGetValue(cell, worth) OrElse value > worth Then
                    moves(cell) = value
                End If
                ' A lower value still stays in moves; only bestScore and Goal track the single
                ' best.
                If value <= bestScore Then
                    Return
                End If
                bestScore = value
                Goal = cell
                bestOrder = Nothing
            End If
        End Sub

        ''' <summary>Consider the cells from which the unit could fire at a
        ''' target, within the duty's area if a duty is given.</summary>
        Private Sub ConsiderFiringPositions(ByVal target As Point, Optional ByVal duty As CampaignDuty = Nothing)
            ' A hunted transport in the target cell adds 65 to every firing position around
            ' it.
            Dim opportunity As Integer = If(IsPriorityTransport(target), 65, 0)

            ' Each living individual contributes its own type, or the unit's type when it has
            ' none, so a mixed unit searches out to its longest weapon.
            Dim kinds As IndividualTypeClass() = unit.Individuals.Where(Function(m) Not m.IsDestroyed).
                Select(Function(m) game.GetIndividualType(If(m.IndividualTypeId, unit.IndividualTypeId))).Distinct().ToArray()
            Dim longest As Integer = kinds.Max(Function(w) w.MaximumAttackRange)

            ' Search the cells within the longest weapon range of the target.
            For row As Integer = Math.Max(0, target.Y - longest) To Math.Min(game.Map.Height - 1, target.Y + longest)
                For col As Integer = Math.Max(0, target.X - longest) To Math.Min(game.Map.Width - 1, target.X + longest)

                    ' The rows and columns scanned form a box; the hex distance test below
                    ' trims it to cells within range.
                    Dim position As Point = New Point(col, row)
                    Dim positionTargetDistance As Integer = HexRulesClass.Distance(position, target)

                    ' Keep within the duty's area.
                    If duty IsNot Nothing AndAlso Not duty.Covers(position) Then
                        Continue For
                    End If

                    ' The cell must be free, not yet visited, and within reach of some weapon.
                    If positionTargetDistance = 0 OrElse positionTargetDistance > longest OrElse
                       ai.visited.Contains(position) OrElse enemyHexes.Contains(position) OrElse
                       Not kinds.Any(Function(w) CombatRulesClass.WeaponCanReach(game.Map, w, position, target, positionTargetDistance, ai.recon)) Then
                        Continue For
                    End If

                    ' The target must be in sight from the cell.
                    Dim sight As PlayerSightStatus = ReconRulesClass.TraceSightLine(game.Map, position, target, ai.recon, Nothing, 1.0)
                    ' A line that is Clear or Seen is accepted here, unlike the Clear-only
                    ' tests in TestPlans and TryRangeCheck.
                    If sight <> PlayerSightStatus.TerrainVisible AndAlso sight <> PlayerSightStatus.UnitsDetectable Then
                        Continue For
                    End If

                    ' The cell must be reachable.
                    Dim distance As Integer
                    ' An unreachable firing cell is skipped before any value is computed.
                    If Not routes.TryCost(game, kind, position, ai.recon, distance) Then
                        Continue For
                    End If

                    ' Example: a cell 3 from the target inside a building rates 97 + 9 + 25 =
                    ' 131, or 196 when a hunted transport stands in the target cell.
                    Dim buildingBonus As Integer = If(game.BuildingAt(position) Is Nothing, 0, 25)
                    ' The bonus of 95 applies only when the unit can reach the cell and still
                    ' keep 50 action points to fire; otherwise a reachable cell gets 18
                    ' through ConsiderMove's own reach test.
                    Dim drop As Integer = If(distance + 50 <= unit.ActionPoints, 95, 18)

                    ' Cells farther from the target, in buildings, or facing a hunted transport are preferred.
                    ConsiderMove(position, 97 + positionTargetDistance * 3 + buildingBonus + opportunity, drop)
                Next
            Next
        End Sub

        ''' <summary>Consider moving to the cells not seen this round that
        ''' the unit can travel, the longer unseen the better.</summary>
        Private Sub Scout()
            For row As Integer = 0 To game.Map.Height - 1
                For col As Integer = 0 To game.Map.Width - 1
                    ' Comparisons chain left to right, so a cell qualifies when whether it is
                    ' sea matches whether the unit is naval; flying units may scout any cell,
                    ' and cells in sight this round are skipped.
                    If ai.lastScouted(col, row) <> ai.round AndAlso
                       (kind.Flies OrElse game.Map.TerrainAt(col, row, ai.recon) = Terrain.TerrainKind.Sea = UnitArt.IsNaval(kind.SpriteSetId)) Then
                        ' A cell whose entry is 0 gets the full gap of 12; otherwise the gap
                        ' is the rounds since it was last seen, capped at 12. Example: seen
                        ' two rounds ago gives 18 + 8 = 26, and an entry of 0 gives 66.
                        Dim gap As Integer = If(ai.lastScouted(col, row) = Nothing, 12, Math.Min(12, ai.round - ai.lastScouted(col, row)))
                        ' Nothing as the arrival bonus is 0, so a scouting value depends only
                        ' on the gap, the route cost and the claims of other units.
                        ConsiderMove(New Point(col, row), 18 + 4 * gap, Nothing)
                    End If
                Next
            Next
        End Sub

    End Class

End Class
