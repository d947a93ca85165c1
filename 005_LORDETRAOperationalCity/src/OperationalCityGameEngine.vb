' Runs one hex strategy match held in a single mutable GameDataClass. Clients call through the
' nested PlayerSession, which refuses previews, recruitment and turn ends during a computer turn
' and otherwise forwards to Recruit, PreviewOrder and EndTurn. Every order goes through
' EvaluateOrder, the same check a preview uses, and ExecuteOrder runs it again before it changes
' units, AP, terrain or recon. Moves, attacks and transfers collect UiHappening events for the
' viewer, then settle flag captures and elimination. A game must first be activated through
' StartNewGame or a prepared procedural game, and each activation restarts combat draws from the
' same seed.
Imports System.Collections.Generic
Imports System.Drawing
Imports LORDETRA.Core
Imports LORDETRA.Terrain

''' <summary>
''' The operational-city rules engine: recruitment, orders, movement, combat, turns,
''' and victory. Persistence and UI belong outside this type.
''' </summary>
Public NotInheritable Class OperationalCityGameEngine
    ''' <summary>
    ''' AP a transport spends to load or unload one passenger. TransportOrder checks it, reports it
    ''' as the cost, and deducts it only when the order is applied.
    ''' </summary>
    Friend Const HandlingAP As Integer = 25
    ''' <summary>
    ''' Seed that ActivateGame gives to combatRandom, so every activated game starts the same
    ''' sequence of combat draws.
    ''' </summary>
    Public Const CombatSeed As Integer = 20112026

    ''' <summary>
    ''' The active game, or Nothing until ActivateGame runs. The public getters below return
    ''' Nothing, an empty list or 0 in that state.
    ''' </summary>
    Private game As GameDataClass
    ''' <summary>
    ''' Shared by ExecuteAttack and intercept fire, so the order in which attacks resolve decides
    ''' which draws each one receives.
    ''' </summary>
    Private combatRandom As Random
    Private commander As ComputerCommander
    ''' <summary>
    ''' Scenario used by the parameterless StartNewGame. It is never Nothing, because the
    ''' constructor substitutes FirstScenarioClass.
    ''' </summary>
    Private ReadOnly defaultScenario As BaseScenarioClass

    ''' <summary>
    ''' Recruitment menu for faction 1. Recruit looks its entries up by TypeId, charges their Price
    ''' and deploys their Count individuals; these read-only lists are shared by every engine
    ''' instance.
    ''' </summary>
    Private Shared ReadOnly guard As IReadOnlyList(Of BaseRecruit) = Array.AsReadOnly(New BaseRecruit() {
        New BaseRecruit(1, 0, "Infantry", 3, 10),
        New BaseRecruit(3, 2, "Truck", 1, 8),
        New BaseRecruit(11, 22, "Landing Craft", 1, 9),
        New BaseRecruit(12, 23, "Patrol Cutter", 1, 17)})
    ''' <summary>
    ''' Recruitment menu for faction 2, in the same shape as guard.
    ''' </summary>
    Private Shared ReadOnly pack As IReadOnlyList(Of BaseRecruit) = Array.AsReadOnly(New BaseRecruit() {
        New BaseRecruit(2, 1, "Lizardous dogs", 6, 10),
        New BaseRecruit(4, 3, "Monstrous condors", 2, 8),
        New BaseRecruit(5, 11, "Monstrosaurus", 1, 15),
        New BaseRecruit(13, 24, "Raft Turtle", 1, 9),
        New BaseRecruit(14, 25, "Reptiloid Orca", 1, 18)})
    ''' <summary>
    ''' Recruitment menu for faction 4. Note that it is declared before hippos, which serves faction
    ''' 3.
    ''' </summary>
    Private Shared ReadOnly machines As IReadOnlyList(Of BaseRecruit) = Array.AsReadOnly(New BaseRecruit() {
        New BaseRecruit(8, 17, "Riveters", 3, 11),
        New BaseRecruit(9, 18, "Dynamo", 1, 12),
        New BaseRecruit(10, 19, "Coil Gun", 1, 19),
        New BaseRecruit(17, 28, "Gear Ferry", 1, 9),
        New BaseRecruit(18, 29, "Arc Monitor", 1, 20)})
    ''' <summary>
    ''' Recruitment menu for faction 3.
    ''' </summary>
    Private Shared ReadOnly hippos As IReadOnlyList(Of BaseRecruit) = Array.AsReadOnly(New BaseRecruit() {
        New BaseRecruit(6, 12, "Heavy Hippos", 2, 20),
        New BaseRecruit(7, 16, "Mega-Rocky", 1, 25),
        New BaseRecruit(15, 26, "Reed Barge", 1, 9),
        New BaseRecruit(16, 27, "Tusk Ram", 1, 19)})

    Sub New()
        Me.New(New FirstScenarioClass())
    End Sub

    ''' <summary>Creates an engine that activates the supplied scenario by default.</summary>
    Sub New(defaultScenario As BaseScenarioClass)
        ' A Nothing argument falls back to FirstScenarioClass, so the parameterless StartNewGame
        ' always has a scenario to build.
        Me.defaultScenario = If(defaultScenario, New FirstScenarioClass())
    End Sub

    ''' <summary>The single gameplay session exposed to game clients.</summary>
    Public Function OpenPlayerSession() As IPlayerGameSession
        ' Each call wraps this same engine, so every session shares one game state instead of
        ' owning a separate one.
        Return New PlayerSession(Me)
    End Function

    ''' <summary>Preview of what the viewer's recon can resolve without firing.</summary>
    Private Function GetSightPreview(unitId As Integer, target As Point) As PlayerSightPreview
        ' Returns Nothing unless the unit belongs to the active player, is on the map and free,
        ' and aims at a different hex that is also on the map.
        Dim unit = GetUnit(unitId)
        If unit Is Nothing OrElse unit.IsEmbarked OrElse unit.IsDestroyed _
            OrElse GetControllingPlayerId(unit) <> game.CurrentPlayerId _
            OrElse Not game.Map.Contains(unit.Position) OrElse Not game.Map.Contains(target) _
            OrElse unit.Position = target Then Return Nothing

        Dim distance = HexRulesClass.Distance(unit.Position, target)
        ' GetReconPoints fills this through its reference parameter. A value of -1 means the unit
        ' has no recon reach, and no preview is built.
        Dim reconMaximum As Integer = Nothing
        Dim reconPoints = ReconRulesClass.GetReconPoints(game, unit, distance, reconMaximum)
        If reconMaximum = -1 Then Return Nothing

        Dim recon = game.GetRecon(game.CurrentPlayerId)
        Dim visibility = HexMapData.GetHexVisibility(recon, target.X, target.Y)
        ' A detection threshold is derived only for hexes the player has some visibility of. For
        ' any other hex it stays Nothing, and a clear line then ends with status Clear.
        Dim threshold As Integer? = Nothing
        If visibility <> PlayerHexVisibility.Unexplored Then _
            threshold = ReconRulesClass.UnitDetectionThreshold(game.Map.CoverAt(target.X, target.Y, recon))

        ' Beyond recon reach, no sight line is traced: recon points are reported as if at distance
        ' 0, and the status is None.
        If distance > reconMaximum Then
            reconPoints = ReconRulesClass.GetReconPoints(game, unit, 0, reconMaximum)
            Return New PlayerSightPreview(
                unit.Position, target, distance, reconPoints, threshold,
                PlayerSightStatus.OutOfRange, visibility, Nothing, Nothing, reconMaximum)
        End If

        Dim blocker As Point? = Nothing
        Dim blockerSteepness As Double = Nothing
        ' TraceSightLine returns any blocking hex and its steepness through the reference
        ' parameters. A non-Clear result is returned as it stands, together with that blocker.
        Dim status = ReconRulesClass.TraceSightLine(game.Map, unit.Position, target, recon,
            blocker, blockerSteepness)
        If status <> PlayerSightStatus.TerrainVisible Then _
            Return New PlayerSightPreview(
                unit.Position, target, distance, reconPoints, threshold, status, visibility,
                blocker, If(blocker.HasValue, CDbl(blockerSteepness), CType(Nothing, Double?)), reconMaximum)

        status = PlayerSightStatus.TerrainVisible
        ' The target counts as Seen when the points left after distance meet the threshold. For
        ' example, 8 recon points at distance 3 leave 5, so a threshold of 4 gives Seen and a
        ' threshold of 6 gives Unseen.
        If threshold.HasValue Then _
            status = If(reconPoints - distance >= threshold.Value,
                PlayerSightStatus.UnitsDetectable, PlayerSightStatus.TerrainOnly)

        Return New PlayerSightPreview(
            unit.Position, target, distance, reconPoints, threshold, status, visibility, Nothing, Nothing, reconMaximum)
    End Function

    ''' <summary>Whether a rejected order should remain visible as a red arrow.</summary>
    Private Function ShowRejectedArrow(order As UnitOrderClass) As Boolean
        ' Returns False for any order the active player could not legitimately aim: no game, a
        ' finished game, an off-map destination, or a unit that is missing, embarked, destroyed or
        ' not the active player's.
        If game Is Nothing OrElse game.GameOver OrElse order Is Nothing _
            OrElse Not game.Map.Contains(order.Destination) Then Return False

        Dim unit = GetUnit(order.UnitId)
        If unit Is Nothing OrElse unit.IsEmbarked OrElse unit.IsDestroyed _
            OrElse GetControllingPlayerId(unit) <> game.CurrentPlayerId Then Return False
        ' An order aimed at distance 0 or 1 always keeps its arrow, whatever the rejection reason.
        If HexRulesClass.Distance(unit.Position, order.Destination) <= 1 Then Return True

        Dim recon = game.GetRecon(game.CurrentPlayerId)
        If order.Kind = OrderKind.Move Then
            ' The cached route search is rebuilt only when it belongs to another unit. PreviewMove
            ' reuses the same cache through game.MoveRoutes.
            If game.MoveRoutes Is Nothing OrElse game.MoveRoutes.Unit IsNot unit Then _
                game.MoveRoutes = New MovementRulesClass.RouteSearch(unit, False)
            Return game.MoveRoutes.BordersReachableArea(
                game, GetIndividualType(unit.IndividualTypeId), order.Destination, recon)
        End If

        ' A failed attack arrow draws only when some individual could reach a hex next to
        ' the target through a clear or unsurveyed sight line.
        If unit.ActionPoints < 50 Then Return False

        ' Each on-map neighbour of the target is tried as a firing hex measured from the unit's
        ' current position. It must be in range for some shooter, have a Clear or Unknown sight
        ' line, and be reachable by some living individual's weapon.
        For Each hex As Point In HexRulesClass.Neighbors(order.Destination)
            If Not game.Map.Contains(hex) Then Continue For
            Dim distance = HexRulesClass.Distance(unit.Position, hex)
            If Not CombatRulesClass.HasShooterInRange(game, unit, distance) Then Continue For

            Dim status = ReconRulesClass.TraceSightLine(game.Map, unit.Position, hex, recon, Nothing, 1.0)
            If status <> PlayerSightStatus.TerrainVisible AndAlso status <> PlayerSightStatus.UnknownTerrain Then Continue For

            For Each individual In unit.Individuals
                If individual.IsDestroyed Then Continue For
                ' An individual without its own type id uses the unit's type.
                Dim individualType = GetIndividualType(individual.IndividualTypeId.GetValueOrDefault(unit.IndividualTypeId))
                If CombatRulesClass.WeaponCanReach(game.Map, individualType, unit.Position, hex, distance, recon) _
                    Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Keyed by the value callers pass, which Recruit and GetFlagViews take from a regime's
    ''' FactionId. The values 1, 2, 3 and 4 give guard, pack, hippos and machines; any other value
    ''' gives an empty menu, so nothing can be recruited.
    ''' </summary>
    Friend Shared Function RecruitmentOffers(regimeId As Integer) As IReadOnlyList(Of BaseRecruit)
        Select Case regimeId
            Case 1 : Return guard
            Case 2 : Return pack
            Case 3 : Return hippos
            Case 4 : Return machines
            Case Else : Return Array.Empty(Of BaseRecruit)()
        End Select
    End Function

    ''' <summary>The sea hex where a base recruits a ship; Nothing when no free sea hex borders the base.</summary>
    Friend Shared Function LaunchHex(game As GameDataClass, baseCell As Point, player As Integer) _
        As Point?
        ' Returns the first qualifying neighbour in HexRulesClass.Neighbors order, so when two
        ' free sea hexes border a base, ships always appear on the same one.
        For Each neighbour In HexRulesClass.Neighbors(baseCell)
            If game.Map.Contains(neighbour) AndAlso game.Map.TerrainAt(neighbour.X, neighbour.Y) = TerrainKind.Sea _
                AndAlso Not MovementRulesClass.ContainsEnemy(game, neighbour, player) Then Return neighbour
        Next
        Return Nothing
    End Function

    ''' <summary>Spends credits at a held base to create a new unit of the regime.</summary>
    Public Function Recruit(baseCell As Point, typeId As Integer) As OrderResultClass
        If game Is Nothing OrElse game.GameOver Then Return Reject("Recruitment is closed.")

        Dim base = game.BaseAt(baseCell)
        ' The base must be owned by a regime whose player is active and must hold no enemy. The
        ' owner-0 test short-circuits first, so an unowned base never reaches GetRegime.
        If base Is Nothing OrElse base.OwnerRegimeId = 0 _
            OrElse game.GetRegime(base.OwnerRegimeId).PlayerId <> game.CurrentPlayerId _
            OrElse MovementRulesClass.ContainsEnemy(game, baseCell, game.CurrentPlayerId) Then _
            Return Reject("Select a base you control.")

        ' An offer is valid only when the owning regime's faction menu lists the type and the game
        ' also knows that type.
        Dim offer = RecruitmentOffers(game.GetRegime(base.OwnerRegimeId).FactionId) _
            .FirstOrDefault(Function(e) e.TypeId = typeId)
        Dim type = game.GetIndividualType(typeId)
        If offer Is Nothing OrElse type Is Nothing Then Return Reject("This regime cannot recruit that unit.")
        If game.Credits(game.CurrentPlayerId) < offer.Price Then _
            Return Reject($"This unit costs {offer.Price} cr.")
        ' Land units appear on the base hex. Naval offers are placed on LaunchHex instead and are
        ' refused when it finds no free sea hex.
        Dim deployCell = baseCell
        If UnitArt.IsNaval(offer.SpriteSet) Then
            Dim launch = LaunchHex(game, baseCell, game.CurrentPlayerId)
            If launch Is Nothing Then
                Return Reject("A ship needs a friendly coastal base with an accessible sea hex.")
            End If
            deployCell = launch.Value
        End If

        ' The name suffix counts this regime's existing units of the type, destroyed ones
        ' included. With two already recruited, the new unit gets the suffix 3.
        Dim index = game.Units.Where(Function(u) u.IndividualTypeId = typeId _
            AndAlso u.RegimeId = base.OwnerRegimeId).Count() + 1
        ' Fresh ids are one past the largest id in use, or 1 in an empty game. The individual id
        ' is the first id handed to CreateUnit for the new unit's individuals.
        Dim unitId = game.Units.Select(Function(u) u.Id).DefaultIfEmpty(0).Max() + 1
        Dim individualId = game.Units.SelectMany(Function(u) u.Individuals) _
            .Select(Function(m) m.Id).DefaultIfEmpty(0).Max() + 1
        Dim unit = FirstScenarioClass.CreateUnit(unitId, $"{type.Name} {index}",
            base.OwnerRegimeId, type, deployCell, offer.Count, individualId, Nothing, 0)
        ' Commission receives the price with the unit; the credit check above has already
        ' confirmed the player can pay it.
        game.Commission(unit, offer.Price)
        ' ObservedDeployment yields events only during a computer turn, so a human recruitment
        ' returns no happenings.
        Return New OrderResultClass(True, $"{unit.Name} deployed at ({deployCell.X}, {deployCell.Y}).",
                                    0, 0, Nothing, Nothing, ObservedDeployment(deployCell), False)
    End Function

    ''' <summary>Loads or unloads a passenger for 25 transport AP.</summary>
    Private Function TransportOrder(carrier As UnitClass, order As UnitOrderClass, apply As Boolean) _
        As OrderResultClass
        ' A truck (SpriteSet 2) works from its own hex; a cargo ship from an
        ' adjacent shore. Everything else about a transfer is identical.
        Dim setId = GetIndividualType(carrier.IndividualTypeId).SpriteSetId
        ' Only cargo ships and sprite set 2 can carry passengers. Every other unit is rejected
        ' before its AP is examined.
        Dim shipping = UnitArt.IsCargoShip(setId)
        If Not shipping AndAlso setId <> 2 Then Return Reject("Select a transport.")
        ' When apply is False this is a preview: every check runs, no state changes, and the
        ' result reports the AP that would remain.
        If carrier.ActionPoints < HandlingAP Then Return Reject("Handling passengers costs 25 transport AP.")

        ' A carrier holds at most one passenger, so a load requires an empty hold and an unload
        ' requires a full one.
        Dim passenger = carrier.Passenger
        Dim endCell = carrier.Position
        Dim message As String
        If order.Kind = OrderKind.Load Then
            If passenger IsNot Nothing Then Return Reject("This transport already carries a unit.")
            passenger = GetUnit(order.PassengerId)
            ' The passenger must be a different unit of the same regime that is alive, not
            ' embarked and not carrying anyone itself.
            If passenger Is Nothing OrElse passenger Is carrier OrElse
               passenger.RegimeId <> carrier.RegimeId OrElse passenger.IsDestroyed OrElse
               passenger.IsEmbarked OrElse passenger.Passenger IsNot Nothing Then _
                Return Reject("Choose an available friendly unit.")

            Dim passengerType = GetIndividualType(passenger.IndividualTypeId)
            If UnitArt.IsNaval(passengerType.SpriteSetId) Then Return Reject("Ships cannot be carried.")
            If shipping Then
                ' A ship loads only a non-flying unit that stands on a non-sea hex exactly one
                ' step away. A truck loads only from its own hex, and a unit with five living
                ' individuals is refused.
                If Not (Not passengerType.Flies AndAlso HexRulesClass.Distance(carrier.Position, passenger.Position) = 1 _
                        AndAlso game.Map.TerrainAt(passenger.Column, passenger.Row) <> TerrainKind.Sea) Then _
                    Return Reject("Choose a land unit on an adjacent shore.")
            ElseIf passenger.Position <> carrier.Position OrElse passenger.LivingIndividualCount > 4 Then
                Return Reject("A truck carries up to four living individuals from its own hex.")
            End If
            ' For a load, the reported end hex is the passenger's hex; the visibility check after
            ' the transfer uses it.
            endCell = passenger.Position
            message = $"{carrier.Name} loaded {passenger.Name}."
            If apply Then carrier.LoadPassenger(passenger)
        Else
            If passenger Is Nothing Then Return Reject("This transport is empty.")

            If shipping Then
                ' A ship unloads onto an adjacent hex named by the order. A truck requires the
                ' destination (-1, -1) and unloads on its own hex.
                endCell = order.Destination
                If Not game.Map.Contains(endCell) OrElse HexRulesClass.Distance(carrier.Position, endCell) <> 1 _
                    Then Return Reject("Choose an adjacent shore hex.")
                ' In a preview, an enemy in a hex hidden by the fog of war does not block the landing.
                Dim landingRecon = game.GetRecon(game.CurrentPlayerId)
                ' Execution always checks for enemies on the landing hex, while a preview counts
                ' only enemies the active player can see there.
                If (apply OrElse landingRecon.CanSeeUnits(endCell.X, endCell.Y)) _
                        AndAlso MovementRulesClass.ContainsEnemy(game, endCell, game.CurrentPlayerId) Then _
                    Return Reject("The landing is blocked.")
            ElseIf order.Destination <> New Point(-1, -1) Then
                Return Reject("A truck unloads in its own hex.")
            End If

            Dim passengerType = GetIndividualType(passenger.IndividualTypeId)
            Dim terrain = game.Map.TerrainAt(endCell.X, endCell.Y)
            ' AndAlso binds tighter than OrElse. A non-flying passenger therefore cannot land on
            ' sea, on forest without forest movement AP, or on a river when it needs a bridge;
            ' flying passengers skip all three rules.
            If Not passengerType.Flies AndAlso terrain = TerrainKind.Sea _
                    OrElse (Not passengerType.Flies AndAlso (terrain = TerrainKind.Forest AndAlso passengerType.ForestMoveAP <= 0 _
                    OrElse (TerrainArt.IsRiver(terrain) AndAlso passengerType.RequiresBridge))) Then _
                Return Reject("The passenger cannot unload on this terrain.")
            message = $"{passenger.Name} unloaded at ({endCell.X}, {endCell.Y})."
            If apply Then carrier.UnloadPassenger(endCell)
        End If

        ' Remaining AP is computed before anything is spent, so a preview and an execution report
        ' the same value.
        Dim remaining = carrier.ActionPoints - HandlingAP
        If Not apply Then Return New OrderResultClass(True, message, HandlingAP, remaining,
                                                      Nothing, Nothing, Nothing, False)
        carrier.SpendAP(HandlingAP)
        ' Recon is refreshed before the visibility test below, so that test judges the positions
        ' after the transfer.
        game.RefreshRecon()

        ' The viewer sees the transfer if either the end hex or the transport's hex is in sight.
        Dim happenings As New List(Of UiHappening)
        ' The end hex is tried first; the transport's own hex is tried only when the end hex
        ' yields nothing.
        Dim observed = If(ObservedDeployment(endCell), ObservedDeployment(carrier.Position))
        If observed IsNot Nothing Then happenings.AddRange(observed)

        ' Flag captures are resolved after unloads only.
        If order.Kind = OrderKind.Unload Then ResolveFlagCaptures(happenings)

        Return New OrderResultClass(True, message, HandlingAP, remaining,
                                    Nothing, Nothing, happenings, False)
    End Function

    ''' <summary>Destroys the passengers of every destroyed transport.</summary>
    Private Sub DestroyWreckedCargo()
        ' Every destroyed carrier still holding a passenger loses all of that passenger's
        ' individuals, and its hold is then cleared with UnloadPassenger(Nothing). Both attacks
        ' and intercept volleys call this.
        For Each carrier In game.Units
            If carrier.Passenger IsNot Nothing AndAlso carrier.IsDestroyed Then
                For Each individual In carrier.Passenger.Individuals
                    individual.Destroy()
                Next
                carrier.UnloadPassenger(Nothing)
            End If
        Next
    End Sub

    ''' <summary>Creates the engine's initial turn-based game state.</summary>
    Public Sub StartNewGame()
        StartNewGame(defaultScenario)
    End Sub

    ''' <summary>Creates the initial turn-based game from an explicit scenario.</summary>
    Public Sub StartNewGame(scenario As BaseScenarioClass)
        ' The scenario builds the game data, and ActivateGame then installs it.
        ActivateGame(scenario.CreateGameData())
    End Sub

    ''' <summary>Activates a scenario composed elsewhere before the first order is accepted.</summary>
    Private Sub ActivateGame(prepared As GameDataClass)
        ' Replaces any running game outright, and restarts the combat generator from CombatSeed.
        game = prepared
        commander = Nothing
        combatRandom = New Random(CombatSeed)
    End Sub

    ''' <summary>The active player's operational view; Nothing before a game is played.</summary>
    Public Function GetPlayerView() As PlayerView
        If game Is Nothing Then Return Nothing
        ' Built for the current player. The session builds from ViewerId instead, so during a
        ' computer turn it still shows the human's view.
        Return BuildPlayerView(game.CurrentPlayerId)
    End Function

    ''' <summary>Builds a complete view from a single viewer's perspective.</summary>
    Private Function BuildPlayerView(viewer As Integer) As PlayerView
        ' Every enemy unit is filtered through the viewer's recon, so enemies outside it never
        ' appear in the view.
        Dim recon = game.GetRecon(viewer)
        Dim flags = GetFlagViews(game)
        Dim units As New List(Of PlayerUnitView)
        For Each unit In game.Units
            ' Embarked units are not listed on their own; they appear only through their carrier's
            ' passenger name, count and sprite.
            If unit.IsDestroyed OrElse unit.IsEmbarked _
                OrElse (GetControllingPlayerId(unit) <> viewer _
                AndAlso Not recon.CanSeeUnits(unit.Column, unit.Row)) Then Continue For
            Dim unitType = GetIndividualType(unit.IndividualTypeId)
            Dim regime = GetRegime(unit.RegimeId)
            Dim individuals = New List(Of PlayerIndividualView)(unit.Individuals.Count)
            For Each individual In unit.Individuals
                individuals.Add(ViewIndividual(unit, individual))
            Next
            ' For a carrier, the passenger's living leader supplies the sprite shown on the
            ' transport, or its first living individual when there is no leader. OrderByDescending
            ' sorts True before False.
            Dim razedPassenger = unit.Passenger
            Dim passengerSprite As Integer? = Nothing
            If razedPassenger IsNot Nothing Then
                Dim razedLeader = razedPassenger.Individuals.Where(Function(m) Not m.IsDestroyed) _
                    .OrderByDescending(Function(m) m.IsLeader).FirstOrDefault
                If razedLeader IsNot Nothing Then passengerSprite = ViewIndividual(razedPassenger, razedLeader).SpriteSetId
            End If
            ' The maximum attack range is the largest over the unit's living individuals, each
            ' using its own type or else the unit's. The recharge value is filled in only for the
            ' viewer's own units.
            units.Add(New PlayerUnitView(
                unit.Id, unit.Name, unit.Position, unit.ActionPoints, regime.PlayerId, regime.Name,
                unitType.MaximumAP, unitType.AttackValue, unitType.Hitpoints,
                unitType.MinimumAttackRange,
                unit.Individuals.Where(Function(m) Not m.IsDestroyed).Max(
                    Function(m) GetIndividualType(m.IndividualTypeId.GetValueOrDefault(unit.IndividualTypeId)).MaximumAttackRange),
                individuals, regime.Color, FacesLeft(unit, regime.PlayerId, flags), unitType.AttacksPerIndividual,
                If(regime.PlayerId = viewer, game.UnionRecharge(unit), Nothing),
                unitType.Flies, unitType.SpriteSetId = 2, razedPassenger?.Name, If(razedPassenger?.LivingIndividualCount, 0),
                UnitArt.IsCargoShip(unitType.SpriteSetId), passengerSprite))
        Next

        ' The viewer's regime id and faction id fall back to 0 when the viewer controls no regime.
        Dim winner = GetPlayer(game.WinningPlayerId)
        Dim viewerRegime = game.Regimes.FirstOrDefault(Function(r) r.PlayerId = viewer)
        Return New PlayerView(
            game.Map.GetPlayerMapSnapshot(recon),
            units, viewer, GetPlayer(viewer).Name, game.RoundNumber,
            game.GameOver, winner?.Name, game.IsDraw, flags,
            GetVictoryView(winner), CurrentPlayerIndex() + 1, game.Players.Count,
            game.FlagsToWin, game.Credits(viewer),
            If(viewerRegime?.Id, 0),
            If(viewerRegime?.FactionId, 0),
            game.Phase)
    End Function

    Private ReadOnly Property IsComputerTurn() As Boolean
        Get
            ' False when no game exists; otherwise the current player's IsComputer flag.
            Return game IsNot Nothing AndAlso game.GetPlayer(game.CurrentPlayerId).IsComputer
        End Get
    End Property

    ''' <summary>Whose recon and map a disclosure is shown from.</summary>
    Private Function ViewerId() As Integer
        ' During a computer turn, disclosures are shown from the first human player in the players
        ' list.
        If Not IsComputerTurn Then Return game.CurrentPlayerId
        Return game.Players.First(Function(p) Not p.IsComputer).Id
    End Function

    ''' <summary>During the computer's turn, a view refresh if the viewer's recon sees the hex; otherwise Nothing.</summary>
    Private Function ObservedDeployment(cell As Point) As UiHappening()
        ' On a human turn this returns Nothing, so actions taken then add no refresh through this
        ' path.
        If Not IsComputerTurn Then Return Nothing
        Dim recon = ViewerId()
        Return If(game.GetRecon(recon).CanSeeUnits(cell.X, cell.Y),
                  New UiHappening() {New UiReconChanged(BuildPlayerView(recon))}, Nothing)
    End Function

    ''' <summary>Whether the unit faces left, toward the nearest visible enemy within four hexes, else the nearest enemy flag.</summary>
    Private Function FacesLeft(unit As UnitClass, owner As Integer,
                               flags As IReadOnlyList(Of VictoryFlagView)) As Boolean
        Dim recon = game.GetRecon(owner)
        ' Only enemies closer than 5 count, which makes four hexes the reach. Distance 0 is
        ' skipped, because a shared hex gives no direction.
        Dim bestDistance = 5
        Dim target As Point? = Nothing
        For Each other In game.Units
            If Not other.IsEmbarked AndAlso Not other.IsDestroyed AndAlso GetControllingPlayerId(other) <> owner Then
                Dim d = HexRulesClass.Distance(unit.Position, other.Position)
                If d <> 0 AndAlso d < bestDistance AndAlso recon.CanSeeUnits(other.Column, other.Row) Then
                    target = other.Position
                    bestDistance = d
                End If
            End If
        Next
        If Not target.HasValue Then
            ' When no enemy is visible, the nearest flag of another player is used instead.
            ' Neutral flags, with PlayerId 0, are ignored.
            bestDistance = Integer.MaxValue
            For Each flag In flags
                If flag.PlayerId <> 0 AndAlso flag.PlayerId <> owner Then
                    Dim d = HexRulesClass.Distance(unit.Position, flag.Position)
                    If d <> 0 AndAlso d < bestDistance Then
                        target = flag.Position
                        bestDistance = d
                    End If
                End If
            Next
        End If
        If Not target.HasValue Then Return False
        With target.Value
            ' Compares horizontal positions in half-hex units, treating odd rows as shifted half a
            ' hex to the right. A target at (3, 1) gives 7 and a unit at (4, 0) gives 8, so the
            ' unit faces left.
            Return (2 * .X + (.Y And 1)) < (2 * unit.Column + (unit.Row And 1))
        End With
    End Function

    ''' <summary>
    ''' Returns the active player's index in turn order. A current player missing from the list
    ''' breaks an invariant, so this throws.
    ''' </summary>
    Private Function CurrentPlayerIndex() As Integer
        For index = 0 To game.Players.Count - 1
            If game.Players(index).Id = game.CurrentPlayerId Then Return index
        Next
        Throw New InvalidOperationException("The active player is missing from the turn order.")
    End Function

    ''' <summary>Derives one individual's displayed sprite set, weapon range, and portrait.</summary>
    Private Function ViewIndividual(unit As UnitClass, individual As IndividualClass) As PlayerIndividualView
        ' Leaders get a sprite set derived from their portrait. Defensive hitpoints are computed
        ' from the individual's own effective type.
        Dim type = GetIndividualType(individual.IndividualTypeId.GetValueOrDefault(unit.IndividualTypeId))
        Return New PlayerIndividualView(
            individual.Id,
            If(individual.IsLeader, UnitArt.SpriteSetForLeader(type.SpriteSetId, individual.PortraitId), type.SpriteSetId),
            individual.IsDestroyed, individual.Name, individual.IsLeader,
            individual.DefensiveHitpoints(type), individual.PortraitId, individual.MountId)
    End Function

    Private Shared Function GetFlagViews(game As GameDataClass) _
        As IReadOnlyList(Of VictoryFlagView)
        ' Shared, because it needs only game data; recruitment offers are attached only to base
        ' flags.
        Dim flags As New List(Of VictoryFlagView)(game.VictoryFlags.Count)
        For Each flag In game.VictoryFlags
            Dim regime = game.GetRegime(flag.OwnerRegimeId)
            ' A flag whose owner regime cannot be found is shown as neutral, in silver, with no
            ' offers and no faction.
            If regime Is Nothing Then
                flags.Add(New VictoryFlagView(flag.Position, 0, "Neutral", 0, Color.Silver, flag.Site, Nothing, flag.Village, flag.BaseName, Nothing))
            Else
                flags.Add(New VictoryFlagView(
                    flag.Position, regime.Id, regime.Name, regime.PlayerId, regime.Color, flag.Site,
                    If(flag.IsBase, RecruitmentOffers(regime.FactionId).Where(
                        Function(o) Not UnitArt.IsNaval(o.SpriteSet) OrElse
                        HexRulesClass.Neighbors(flag.Position).Any(
                            Function(p) game.Map.Contains(p) AndAlso game.Map.TerrainAt(p.X, p.Y) = TerrainKind.Sea)).ToArray(), Nothing),
                    flag.Village, flag.BaseName, regime.FactionId))
            End If
        Next
        Return flags.AsReadOnly()
    End Function

    ''' <summary>The victory display: the winner's surviving individuals, with flag income
    ''' or the winning regime's score.</summary>
    Private Function GetVictoryView(winner As PlayerClass) As VictoryView
        ' Returns Nothing when no winning player is found.
        If winner Is Nothing Then Return Nothing
        ' flagCredits marks a flag victory on a map that has base flags. A flag victory without
        ' base flags counts only the regime that won the flags.
        Dim flagVictory = game.WinningFlagRegimeId <> 0
        Dim flagCredits = flagVictory AndAlso game.VictoryFlags.Any(Function(f) f.IsBase)
        Dim headline As New List(Of PlayerIndividualView)
        Dim winners As New HashSet(Of Integer)
        For Each unit In game.Units
            ' Headline individuals come from the winner's living units, including embarked ones.
            ' In a flag victory without base flags, only the winning flag regime's units are used.
            If unit.IsDestroyed OrElse GetControllingPlayerId(unit) <> winner.Id _
                OrElse (flagVictory AndAlso Not flagCredits AndAlso unit.RegimeId <> game.WinningFlagRegimeId) Then Continue For
            winners.Add(unit.RegimeId)
            For Each individual In unit.Individuals
                If Not individual.IsDestroyed Then headline.Add(ViewIndividual(unit, individual))
            Next
        Next
        ' A regime is named when the flag rule picks one, or when the winner's units belong to
        ' exactly one regime. With several regimes, the player's name is shown in silver, with
        ' income as the figure when base flags exist and 0 otherwise.
        Dim winnerRegime As RegimeClass = If(flagVictory AndAlso Not flagCredits, GetRegime(game.WinningFlagRegimeId),
                                              If(winners.Count = 1, GetRegime(winners.First()), Nothing))
        If winnerRegime Is Nothing Then Return New VictoryView(winner.Name, Color.Silver, flagVictory, headline,
                                                               If(flagCredits, game.Income(winner.Id), 0))
        Return New VictoryView(winnerRegime.Name, winnerRegime.Color, flagVictory, headline,
                               game.VictoryScore(winnerRegime))
    End Function

    ''' <summary>Whether a unit is on the map and either controlled or seen by the active player.</summary>
    Private Function IsVisibleToActivePlayer(unit As UnitClass, recon As PlayerReconState) As Boolean
        ' Units of the active player count regardless of recon, while embarked and destroyed units
        ' never count.
        Return Not unit.IsEmbarked AndAlso Not unit.IsDestroyed AndAlso
               (GetControllingPlayerId(unit) = game.CurrentPlayerId OrElse
                recon.CanSeeUnits(unit.Column, unit.Row))
    End Function

    ''' <summary>The complete mutable game data; Nothing before a game is started.</summary>
    Public Function GetGameData() As GameDataClass
        Return game
    End Function

    ''' <summary>The map for the active game; Nothing before a game is started.</summary>
    Public Function GetMap() As HexMapData
        If game IsNot Nothing Then Return game.Map
        Return Nothing
    End Function

    ''' <summary>The identified player; Nothing before a game is started.</summary>
    Public Function GetPlayer(id As Integer) As PlayerClass
        If game IsNot Nothing Then Return game.GetPlayer(id)
        Return Nothing
    End Function

    ''' <summary>The identified regime; Nothing before a game is started.</summary>
    Public Function GetRegime(id As Integer) As RegimeClass
        If game IsNot Nothing Then Return game.GetRegime(id)
        Return Nothing
    End Function

    ''' <summary>The identified unit type; Nothing before a game is started.</summary>
    Public Function GetIndividualType(id As Integer) As IndividualTypeClass
        If game IsNot Nothing Then Return game.GetIndividualType(id)
        Return Nothing
    End Function

    ''' <summary>The identified unit; Nothing before a game is started.</summary>
    Public Function GetUnit(id As Integer) As UnitClass
        If game IsNot Nothing Then Return game.GetUnit(id)
        Return Nothing
    End Function

    ''' <summary>All units on a hex; empty before a game is started.</summary>
    Public Function GetUnitsAt(column As Integer, row As Integer) As IReadOnlyList(Of UnitClass)
        If game IsNot Nothing Then Return game.GetUnitsAt(column, row)
        Return Array.Empty(Of UnitClass)()
    End Function

    ''' <summary>The controlling player; 0 before a game is started.</summary>
    Public Function GetControllingPlayerId(unit As UnitClass) As Integer
        If game IsNot Nothing Then Return game.GetControllingPlayerId(unit)
        Return 0
    End Function

    ''' <summary>Evaluates a move or attack without changing game state.</summary>
    Public Function PreviewOrder(order As UnitOrderClass) As OrderResultClass
        Return EvaluateOrder(order, False)
    End Function

    Private Function EvaluateOrder(order As UnitOrderClass, executing As Boolean) As OrderResultClass
        ' Shared by preview and execution, so both reject the same orders; the executing flag only
        ' changes how attacks use recon.
        If game Is Nothing Then Return Reject("Start a game before giving orders.")
        If game.GameOver Then Return Reject("The game is over.")
        If order Is Nothing Then Return Reject("Choose a move or attack.")

        Dim unit = GetUnit(order.UnitId)
        If unit Is Nothing OrElse unit.IsEmbarked OrElse unit.IsDestroyed Then Return Reject("That unit is unavailable.")
        ' An enemy unit the active player cannot see gets the same message as a missing one, so
        ' orders reveal nothing about hidden units.
        If GetControllingPlayerId(unit) <> game.CurrentPlayerId Then
            If Not IsVisibleToActivePlayer(unit, game.GetRecon(game.CurrentPlayerId)) Then _
                Return Reject("That unit is unavailable.")
            Return Reject("Only the active player's units can receive orders.")
        End If

        Dim individualType = GetIndividualType(unit.IndividualTypeId)
        If individualType Is Nothing Then Return Reject("That individual type is unavailable.")
        Select Case order.Kind
            Case OrderKind.Move : Return PreviewMove(unit, individualType, order.Destination, order.SingleStep)
            ' Transport orders are evaluated with apply False here, even when executing;
            ' ExecuteOrder then runs them again with apply True.
            Case OrderKind.Load, OrderKind.Unload : Return TransportOrder(unit, order, False)
            Case OrderKind.Attack : Return PreviewAttack(unit, order.Destination, executing)
            Case Else : Return Reject("Choose a move or attack.")
        End Select
    End Function

    ''' <summary>Spends AP for a movement or attack order.</summary>
    Public Function ExecuteOrder(order As UnitOrderClass) As OrderResultClass
        ' A fresh evaluation catches any state change since the client's preview, and its path and
        ' combat description then drive the execution.
        Dim preview = EvaluateOrder(order, True)
        ' The failure is wrapped again through Reject, so a failed execution reports zero AP
        ' figures.
        If Not preview.Succeeded Then Return Reject(preview.Message)

        Dim unit = GetUnit(order.UnitId)
        Select Case order.Kind
            Case OrderKind.Move : Return ExecuteMove(unit, preview)
            Case OrderKind.Load, OrderKind.Unload : Return TransportOrder(unit, order, True)
            Case OrderKind.Attack : Return ExecuteAttack(unit, preview.Combat)
            Case Else : Return Reject("Choose a move or attack.")
        End Select
    End Function

    Private Function ExecuteMove(unit As UnitClass, preview As OrderResultClass) As OrderResultClass
        Dim individualType = GetIndividualType(unit.IndividualTypeId)
        ' Movement proceeds step by step; enemy units on the map may intercept after every step.
        Dim interceptors = game.Units.Where(Function(candidate) Not candidate.IsEmbarked _
            AndAlso Not candidate.IsDestroyed _
            AndAlso GetControllingPlayerId(candidate) <> game.CurrentPlayerId).OrderBy(Function(candidate) candidate.Id).ToArray()
        ' The path starts with the start hex, so it holds more than one entry only once a real
        ' step has been taken.
        Dim happenings As New List(Of UiHappening)(preview.Path.Count - 1)
        Dim path As New List(Of Point)(preview.Path.Count) From {unit.Position}
        Dim livingAtStart = unit.LivingIndividualCount
        Dim apSpent = 0, interceptions = 0, blocked = False
        Dim viewer = ViewerId()
        Dim viewerRecon = game.GetRecon(viewer)
        ' Interceptors are fixed at the start of the order and sorted by id, so intercept fire
        ' resolves in a repeatable order. This set, shared across all steps, lets each interceptor
        ' fire at most once per move.
        Dim interceptorsThatFired As New HashSet(Of Integer)
        For stepForward = 1 To preview.Path.Count - 1
            Dim enteredFrom = unit.Position
            Dim destination = preview.Path(stepForward)
            ' A blocked edge, an enemy in the hex, or insufficient AP ends the order where it stands.
            Dim stepCost = MovementRulesClass.StepCost(game.Map, individualType, enteredFrom, destination, Nothing, unit.TurnStartAP)
            ' Each step is priced again against the true map, with no recon. Hidden terrain, or an
            ' enemy revealed on the way, can therefore end the move short of the previewed path.
            If Not stepCost.HasValue OrElse stepCost.Value > unit.ActionPoints OrElse _
               MovementRulesClass.ContainsEnemy(game, destination, game.CurrentPlayerId) Then
                blocked = True
                Exit For
            End If

            ' Whether the start hex is visible is measured before moving. A step is animated only
            ' when the viewer sees both ends, while a view refresh needs only one end.
            Dim mover = viewer = game.CurrentPlayerId OrElse viewerRecon.CanSeeUnits(enteredFrom.X, enteredFrom.Y)

            unit.MoveTo(destination)
            ' A forest-crushing unit flattens the forest it enters and collapses a bridge,
            ' which leaves alluvium behind.
            Dim crushed = individualType.CrushesForest AndAlso game.Map.CrushForest(destination)
            ' The bridge test runs after CrushForest, so it reads the destination's terrain after
            ' any crushing.
            Dim collapsed = individualType.CrushesForest _
                AndAlso game.Map.TerrainAt(destination.X, destination.Y) = TerrainKind.Bridge
            If collapsed Then _
                game.Map.SetScenarioTerrain(destination.X, destination.Y, TerrainKind.DestroyedBridge)
            unit.SpendAP(stepCost.Value)
            apSpent += stepCost.Value
            path.Add(destination)
            ' Recon is refreshed after every step, so the interception check and the visibility
            ' test below use the new position.
            game.RefreshRecon()
            Dim revealed = viewer = game.CurrentPlayerId OrElse viewerRecon.CanSeeUnits(destination.X, destination.Y)
            If mover AndAlso revealed Then _
                happenings.Add(New UiMoveStep(unit.Id, enteredFrom, destination, crushed, collapsed))
            ' A crushing or collapse the viewer could not watch still refreshes the view when the
            ' viewer can see that hex's terrain.
            If mover OrElse revealed _
                OrElse (collapsed OrElse crushed) AndAlso viewerRecon.IsTerrainVisible(destination.X, destination.Y) Then _
                happenings.Add(New UiReconChanged(BuildPlayerView(viewer)))

            ' Interceptions and captures are resolved after every step, and the loop stops once
            ' the game ends or the mover is destroyed.
            interceptions += ResolveInterceptions(unit, interceptors, interceptorsThatFired, happenings)
            ResolveFlagCaptures(happenings)
            If game.GameOver OrElse unit.IsDestroyed Then Exit For
        Next

        Dim message As String
        If unit.IsDestroyed Then
            message = $"{unit.Name} was destroyed by intercept fire after spending {apSpent} AP on movement."
            ' The elimination check runs only when the mover died and the game is not already
            ' over.
            If Not game.GameOver Then CheckForGameEnd()
        Else
            message = If(blocked, $"{unit.Name} could not complete the route and spent {apSpent} AP.",
                         $"{unit.Name} moved for {apSpent} AP.") &
                      $" {unit.ActionPoints} AP remain."
            If interceptions > 0 Then
                Dim volleys = If(interceptions = 1, "volley", "volleys")
                ' Losses compare living individuals before and after the move. For example, 6 at
                ' the start and 4 now reports 2 lost.
                Dim lost = livingAtStart - unit.LivingIndividualCount
                message &= $" Took {interceptions} intercept {volleys} and lost {lost}."
            End If
        End If
        If happenings.OfType(Of UiMoveStep).Any(Function(stepEvent) stepEvent.CollapsedBridge) Then
            message &= " The bridge collapsed."
        End If
        message = AppendGameOutcome(message)

        ' The result counts as succeeded whenever at least one step was taken, even if the route
        ' was cut short.
        Return New OrderResultClass(path.Count > 1, message, apSpent, unit.ActionPoints,
                                    path.AsReadOnly(), Nothing, happenings, False)
    End Function

    ''' <summary>Runs the intercepts triggered by a mover entering a hex, until one kills it.</summary>
    Private Function ResolveInterceptions(mover As UnitClass, interceptors As IReadOnlyList(Of UnitClass),
                                          fired As HashSet(Of Integer),
                                          happenings As ICollection(Of UiHappening)) As Integer
        Dim volleys = 0
        For Each candidate In interceptors
            ' Stops as soon as the mover dies, so later interceptors keep their AP and their
            ' chance to fire.
            If mover.IsDestroyed Then Exit For
            ' An interceptor fires only if it has not fired during this order, holds at least 50
            ' AP, has a shooter in range, and its own recon sees the mover's hex.
            If fired.Contains(candidate.Id) OrElse candidate.ActionPoints < 50 Then Continue For
            Dim distance = HexRulesClass.Distance(candidate.Position, mover.Position)
            If Not CombatRulesClass.HasShooterInRange(game, candidate, distance) _
                OrElse Not ReconRulesClass.CanSeeUnits(game, candidate, mover.Position) Then Continue For

            ' The attack is described against the mover alone, with no recon filter. If no shooter
            ' can attack, no AP is spent and the interceptor stays unmarked.
            Dim preview = CombatRulesClass.DescribeAttack(game, candidate, {mover}, mover.Position, distance, Nothing, False)
            If Not preview.HasAttackingShooter Then Continue For

            Dim viewer = ViewerId()
            Dim revealIndividuals = GetControllingPlayerId(candidate) = viewer OrElse _
                                   game.GetRecon(viewer).CanSeeUnits(candidate.Column, candidate.Row)
            ' The fired mark and the 50 AP cost are recorded before the attack resolves.
            fired.Add(candidate.Id)
            candidate.SpendAP(50)
            Dim result = CombatRulesClass.ResolveAttack(
                preview, combatRandom, happenings, True, revealIndividuals)
            ' Remove whatever a destroyed transport was carrying, as the main attack does.
            DestroyWreckedCargo()
            ' The view is refreshed only after a volley that caused casualties.
            If result.TargetCasualties > 0 Then
                game.RefreshRecon()
                happenings.Add(New UiReconChanged(BuildPlayerView(viewer)))
            End If
            volleys += 1
        Next
        Return volleys
    End Function

    ''' <summary>Takes one step of the computer player's turn; when it has nothing left to do, its turn ends.</summary>
    Private Function AdvanceComputerTurn() As OrderResultClass
        If commander Is Nothing Then commander = New ComputerCommander(Me, game.CurrentPlayerId)
        Return If(commander.TakeAction(), EndTurn())
    End Function

    ''' <summary>Ends the active player's turn, advances the table, and opens the next round.</summary>
    Public Function EndTurn() As OrderResultClass
        If game Is Nothing Then Return Reject("Start a game before ending a turn.")
        If game.GameOver Then Return Reject("The game is over.")

        ' Turns advance cyclically, and wrapping to index 0 starts a new round. With two players,
        ' ending the second player's turn in round 3 opens round 4.
        Dim nextIndex = (CurrentPlayerIndex() + 1) Mod game.Players.Count
        Dim nextPlayer = game.Players(nextIndex)
        Dim roundNumber = game.RoundNumber
        If nextIndex = 0 Then roundNumber += 1
        game.SetTurn(nextPlayer.Id, roundNumber)

        ' Only the incoming player's living units are refreshed: to the union recharge when there
        ' is one, otherwise to the type's maximum AP.
        For Each unit In game.Units
            If Not unit.IsDestroyed AndAlso game.GetControllingPlayerId(unit) = nextPlayer.Id Then _
                unit.RefreshAP(game.UnionRecharge(unit).GetValueOrDefault(GetIndividualType(unit.IndividualTypeId).MaximumAP))
        Next
        Return New OrderResultClass(True, $"{nextPlayer.Name} begins round {roundNumber}.",
                                    0, 0, Nothing, Nothing, Nothing, False)
    End Function

    Private Function PreviewMove(unit As UnitClass, individualType As IndividualTypeClass,
                                 destination As Point, singleStep As Boolean) As OrderResultClass
        If Not game.Map.Contains(destination) Then Return Reject("That hex is outside the map.")
        If destination = unit.Position Then Return Reject("Choose a different destination hex.")

        Dim recon = game.GetRecon(game.CurrentPlayerId)
        ' Only explored reality can reject a move. Unexplored hidden terrain fogs over
        ' and is checked en route; committing to the step reveals the truth.
        If Not individualType.Flies AndAlso recon.IsExplored(destination.X, destination.Y) Then
            ' Terrain is checked as the player knows it, and flying units skip every terrain rule.
            Dim terrain = game.Map.TerrainAt(destination.X, destination.Y, recon)
            If UnitArt.IsNaval(individualType.SpriteSetId) AndAlso terrain <> TerrainKind.Sea Then
                Return Reject("Ships sail on sea hexes.")
            End If
            If terrain = TerrainKind.Sea AndAlso Not UnitArt.IsNaval(individualType.SpriteSetId) Then _
                Return Reject("This unit cannot enter the sea.")
            If TerrainArt.IsRiver(terrain) AndAlso individualType.RequiresBridge Then _
                Return Reject("This vehicle needs an intact bridge.")
            If terrain = TerrainKind.Forest AndAlso individualType.ForestMoveAP <= 0 Then _
                Return Reject("This unit cannot enter forests.")
        End If

        ' An enemy hidden from the active player does not block the preview; ExecuteMove stops
        ' when it reaches that enemy.
        If recon.CanSeeUnits(destination.X, destination.Y) _
            AndAlso MovementRulesClass.ContainsEnemy(game, destination, game.CurrentPlayerId) _
            Then Return Reject("That hex contains an enemy unit.")

        Dim maneuver = 0
        Dim path As IReadOnlyList(Of Point)
        ' A single step is priced directly through StepCost. Otherwise the cached route search
        ' finds a path and writes its total cost into maneuver.
        If singleStep Then
            Dim stepCost = MovementRulesClass.StepCost(
                game.Map, individualType, unit.Position, destination, recon, unit.TurnStartAP)
            If Not stepCost.HasValue Then Return Reject("This unit cannot cross that edge.")
            maneuver = stepCost.Value
            path = New Point() {unit.Position, destination}
        Else
            If game.MoveRoutes Is Nothing OrElse game.MoveRoutes.Unit IsNot unit Then _
                game.MoveRoutes = New MovementRulesClass.RouteSearch(unit, False)
            path = game.MoveRoutes.FindRoute(game, individualType, destination, recon, maneuver)
            If path Is Nothing Then Return Reject("There is no passable route to this hex.")
        End If
        ' A negative remainder still returns the path and its cost, marked as failed, so the
        ' client can show how far short the unit falls.
        Dim remaining = unit.ActionPoints - maneuver
        ' Any unexplored hex on the path turns the cost into an estimate, shown with ~ or with
        ' 'About' in the message.
        Dim unexplored = path.Any(Function(cell) Not recon.IsExplored(cell.X, cell.Y))
        If remaining < 0 Then _
            Return New OrderResultClass(False,
                                        $"Move requires {If(unexplored, "~", "")}{maneuver} AP. {unit.ActionPoints} AP available.",
                                        maneuver, unit.ActionPoints, path, Nothing, Nothing, unexplored)

        Dim message = If(unexplored, $"Estimated cost {maneuver} AP. About {remaining} AP would remain.",
                         $"Move costs {maneuver} AP. {remaining} AP would remain.")
        ' The collapse warning appears only when the destination is explored and known to be a
        ' bridge.
        If individualType.CrushesForest AndAlso recon.IsExplored(destination.X, destination.Y) AndAlso
           game.Map.TerrainAt(destination.X, destination.Y, recon) = TerrainKind.Bridge Then _
            message &= " The bridge will collapse."
        Return New OrderResultClass(True, message, maneuver, remaining, path,
                                    Nothing, Nothing, unexplored)
    End Function

    Private Function PreviewAttack(attacker As UnitClass, targetHex As Point, executing As Boolean) As OrderResultClass
        If Not game.Map.Contains(targetHex) Then Return Reject("That hex is outside the map.")

        Dim distance = HexRulesClass.Distance(attacker.Position, targetHex)
        ' A unit may attack its own hex only if it has a shooter that can fire at range 0.
        If distance = 0 AndAlso Not CombatRulesClass.HasShooterInRange(game, attacker, 0) _
            Then Return Reject("A unit cannot attack its own hex.")

        ' Targets are the enemy units on the hex that the active player can see.
        Dim targets As New List(Of UnitClass)
        Dim recon = game.GetRecon(game.CurrentPlayerId)
        ' Only enemy units the active player can see on the hex become targets, and a target of
        ' unknown type rejects the whole attack.
        For Each target In game.GetUnitsAt(targetHex.X, targetHex.Y)
            If GetControllingPlayerId(target) <> game.CurrentPlayerId AndAlso
                IsVisibleToActivePlayer(target, recon) Then
                If GetIndividualType(target.IndividualTypeId) Is Nothing Then _
                    Return Reject("A target's individual type is unavailable.")
                targets.Add(target)
            End If
        Next
        If targets.Count = 0 Then Return Reject("Choose a hex with enemy units.")
        ' Range is checked before sight, and the failed result still quotes the 50 AP attack cost.
        If Not CombatRulesClass.HasShooterInRange(game, attacker, distance) _
            Then Return New OrderResultClass(
            False, $"No individual in {attacker.Name} can fire at range {distance}.",
            50, attacker.ActionPoints, Nothing, Nothing, Nothing, False)

        Dim unknown = False
        ' A preview passes the active player's recon, so terrain is judged as that player knows
        ' it. Execution passes Nothing, so the real map is used. The unknown flag may come back
        ' set when unsurveyed terrain could obstruct fire.
        Dim result = CombatRulesClass.DescribeAttack(
            game, attacker, targets, targetHex, distance,
            If(executing, Nothing, recon), unknown)
        If Not result.HasAttackingShooter Then
            ' A straight firing line interrupted by a concealing feature is distinguished
            ' from a path impassable for melee. The latter is a terrain fact, not concealment.
            Dim blocker As Point? = Nothing
            Dim status = ReconRulesClass.TraceSightLine(
                game.Map, attacker.Position, targetHex, recon, blocker, 1.0)
            Dim reason As String
            ' With a blocker, a Ridge status names a ridge and any other status a forest. With no
            ' blocker, an Unknown status means unsurveyed terrain; anything else is reported as a
            ' melee edge that cannot be crossed.
            If blocker.HasValue Then
                Dim kind = If(status = PlayerSightStatus.RidgeBlocked, "Ridge", "Forest")
                reason = $"{kind} at ({blocker.Value.X}, {blocker.Value.Y}) blocks the firing line."
            ElseIf status = PlayerSightStatus.UnknownTerrain Then
                reason = "The firing line crosses unsurveyed terrain and is blocked."
            Else
                reason = "The attackers cannot cross this hex edge for melee."
            End If
            Return New OrderResultClass(False, reason, 50, attacker.ActionPoints, Nothing, Nothing, Nothing, False)
        End If
        ' The AP check comes last, so an AP shortfall is still reported with the full combat
        ' description for display.
        If attacker.ActionPoints < 50 Then _
            Return New OrderResultClass(
            False, $"Attack requires {50} AP. {attacker.ActionPoints} AP available.",
            50, attacker.ActionPoints, Nothing, result, Nothing, unknown)

        Dim message = $"Range {result.Range}, forest hexes {result.ForestCount}, total attack {result.CumulativeEffectiveAttack:0.##}, average hit chance {result.HitProbability:P1}."
        If unknown Then message = "Unknown terrain may obstruct fire. " & message
        Return New OrderResultClass(
            True, message, 50, attacker.ActionPoints - 50, Nothing, result, Nothing, unknown)
    End Function

    ''' <summary>
    ''' Steps run in this order: resolve the attack with the shared random generator, clear wrecked
    ''' cargo, charge 50 AP, refresh recon, settle flag captures, then test for elimination if
    ''' either side was destroyed.
    ''' </summary>
    Private Function ExecuteAttack(attacker As UnitClass, preview As CombatResultClass) As OrderResultClass
        Dim happenings As New List(Of UiHappening)
        Dim viewer = ViewerId()
        ' Individual details are revealed when the viewer owns or can see the attacker.
        Dim revealIndividuals = GetControllingPlayerId(attacker) = viewer _
                                OrElse game.GetRecon(viewer).CanSeeUnits(attacker.Column, attacker.Row)
        Dim result = CombatRulesClass.ResolveAttack(preview, combatRandom, happenings,
            False, revealIndividuals)
        ' A destroyed transport loses whatever sits in its hold.
        DestroyWreckedCargo()
        attacker.SpendAP(50)
        game.RefreshRecon()
        ResolveFlagCaptures(happenings)
        Dim message = $"{result.AttackerName} lost {result.AttackerCasualties}. {result.TargetName} lost {result.TargetCasualties}. {attacker.ActionPoints} AP remain."
        If Not game.GameOver AndAlso (result.AttackerDestroyed OrElse result.TargetDestroyed) _
            Then CheckForGameEnd()
        message = AppendGameOutcome(message)
        Return New OrderResultClass(True, message, 50, attacker.ActionPoints, Nothing, result, happenings,
                                    False)
    End Function

    ''' <summary>Transfers contested flags to any enemy land force that has entered their hex.</summary>
    Private Sub ResolveFlagCaptures(happenings As ICollection(Of UiHappening))
        Dim captures As New List(Of (Hex As Point, RegimeId As Integer))
        ' ResolveVictoryFlags fills the captures list. When it returns False, no event of any kind
        ' is added.
        If Not game.ResolveVictoryFlags(captures) Then Return

        ' The display refresh is sent only for actual transfers. Its detailed information
        ' identifies which flags changed and whose color now carries each of them.
        Dim views = GetFlagViews(game)
        happenings.Add(New UiVictoryFlagsChanged(views))

        ' Each captured flag is announced with its captor's color and the terrain the viewer knows.
        For Each capture In captures
            ' Each capture is matched to its freshly built flag view by position.
            Dim flag = views.First(Function(f) f.Position = capture.Hex)
            Dim captor = GetRegime(capture.RegimeId)
            Dim view = game.GetRecon(ViewerId())
            ' Terrain the viewer has not explored is reported as Field.
            Dim terrain = If(view.IsExplored(capture.Hex.X, capture.Hex.Y),
                            game.Map.TerrainAt(capture.Hex.X, capture.Hex.Y, view), TerrainKind.Plains)
            happenings.Add(New UiFlagCaptured(
                flag, If(captor Is Nothing, Color.Silver, captor.Color), terrain))
        Next

        ' Finally the viewer's whole view is refreshed.
        happenings.Add(New UiReconChanged(BuildPlayerView(ViewerId())))
    End Sub

    ''' <summary>Appends the game's outcome, if any, to an order message.</summary>
    Private Function AppendGameOutcome(message As String) As String
        ' A flag victory is checked before a draw or an elimination win, so it takes precedence in
        ' the message.
        If game.WinningFlagRegimeId <> 0 Then _
            Return message &
                $" {GetRegime(game.WinningFlagRegimeId).Name} holds {game.VictoryScore(GetRegime(game.WinningFlagRegimeId))} of {game.TotalFlags} flags and wins."
        If game.IsDraw Then Return message & " Both sides eliminated. The game is a draw."
        If game.GameOver Then Return message & $" {GetPlayer(game.WinningPlayerId).Name} wins."
        Return message
    End Function

    Private Sub CheckForGameEnd()
        ' Keeps the first living unit's controller and returns as soon as a different one appears;
        ' units of players 1, 1 and 2 end the check with no result. No living units means a draw,
        ' and a single controller wins.
        Dim survivingPlayer = 0
        For Each unit In game.Units
            If unit.IsDestroyed Then Continue For
            Dim playerId = GetControllingPlayerId(unit)
            If survivingPlayer = 0 Then
                survivingPlayer = playerId
            ElseIf playerId <> survivingPlayer Then
                Return
            End If
        Next
        ' Mutual destruction is also final; both players then receive a draw report.
        If survivingPlayer = 0 Then
            game.DeclareDraw()
            Return
        End If
        game.DeclareWinner(survivingPlayer)
    End Sub

    ''' <summary>
    ''' Every rejection reports 0 AP cost, 0 remaining AP, and no path, combat or events.
    ''' </summary>
    Private Shared Function Reject(message As String) As OrderResultClass
        Return New OrderResultClass(False, message, 0, 0, Nothing, Nothing, Nothing, False)
    End Function

    ''' <summary>The human's front door to this rules engine.</summary>
    Private NotInheritable Class PlayerSession
        Implements IPlayerGameSession

        Private ReadOnly engine As OperationalCityGameEngine

        Sub New(engine As OperationalCityGameEngine)
            Me.engine = engine
        End Sub

        Function RequestStandardUnitTypes() As IReadOnlyList(Of UnitTypeStats) _
            Implements IPlayerGameSession.RequestStandardUnitTypes
            ' Builds fresh standard type stats, with the argument 100, on every call,
            ' independently of the running game.
            Return FirstScenarioClass.CreateStandardUnitTypes(100).Values.ToArray()
        End Function

        Function RequestRecruitmentOffers(regimeId As Integer) As IReadOnlyList(Of BaseRecruit) _
            Implements IPlayerGameSession.RequestRecruitmentOffers
            ' The passed id goes straight into the faction-keyed menu table.
            Return OperationalCityGameEngine.RecruitmentOffers(regimeId)
        End Function

        Sub IPlayerGameSession_StartNewGame() Implements IPlayerGameSession.StartNewGame
            engine.StartNewGame()
        End Sub

        Sub StartCampaignMission(level As Integer) Implements IPlayerGameSession.StartCampaignMission
            engine.StartNewGame(GuardCampaignScenario.ForLevel(level))
        End Sub

        Function PreviewCampaignMission(level As Integer) As ProceduralPreview _
            Implements IPlayerGameSession.PreviewCampaignMission
            ' Builds a campaign map for display only; the game is not activated.
            Return New PreparedGame(GuardCampaignScenario.ForLevel(level).CreateGameData())
        End Function

        Sub IPlayerGameSession_StartSimpleGame(Optional hippoOpponents As Boolean = False) _
            Implements IPlayerGameSession.StartSimpleGame
            engine.StartNewGame(New SimpleStartScenarioClass(hippoOpponents))
        End Sub

        Function IPlayerGameSession_RequestPlayerView() As PlayerView _
            Implements IPlayerGameSession.RequestPlayerView
            ' Built from ViewerId, so the human receives their own view even during a computer
            ' turn.
            Return If(engine.game Is Nothing, Nothing, engine.BuildPlayerView(engine.ViewerId()))
        End Function

        ReadOnly Property IsComputerTurn() As Boolean _
            Implements IPlayerGameSession.IsComputerTurn
            Get
                Return engine.IsComputerTurn
            End Get
        End Property

        Function PrepareProceduralGame(settings As ProceduralScenarioSettings, seed As Integer) _
            As ProceduralPreview Implements IPlayerGameSession.PrepareProceduralGame
            ' Generates the game data now; it stays inside the preview until StartProceduralGame
            ' takes it.
            Return New PreparedGame(New ProceduralScenarioClass(settings, seed).CreateGameData())
        End Function

        Sub StartProceduralGame(preview As ProceduralPreview) Implements IPlayerGameSession.StartProceduralGame
            ' The preview must be a PreparedGame; a second start throws, because TakeGame leaves
            ' the preview empty.
            engine.ActivateGame(DirectCast(preview, PreparedGame).TakeGame())
        End Sub

        Function IPlayerGameSession_RequestSightPreview(unitId As Integer, target As Point) _
            As PlayerSightPreview Implements IPlayerGameSession.RequestSightPreview
            ' Sight previews are refused during computer turns.
            Return If(IsComputerTurn, Nothing, engine.GetSightPreview(unitId, target))
        End Function

        Function RequestOrderPreview(order As UnitOrderClass) As PlayerOrderPreview _
            Implements IPlayerGameSession.RequestOrderPreview
            ' No preview runs during a computer turn.
            If IsComputerTurn Then _
                Return New PlayerOrderPreview(False, "AI turn.", 0, 0, Nothing, False, Nothing, False)
            Dim result = engine.PreviewOrder(order)
            Dim combat = result.Combat
            Dim attack As PlayerAttackPreview = Nothing
            If combat IsNot Nothing Then _
                attack = New PlayerAttackPreview(combat.TargetName, combat.TargetIndividualCount, combat.TargetPosition,
                    combat.Range, combat.ForestCount, combat.HitProbability, combat.TargetCanRespond, combat.CumulativeEffectiveAttack, combat.UphillFire)
            ' The arrow flag is True for any successful move or attack, and ShowRejectedArrow
            ' decides for failed ones. Loads, unloads and null orders never show an arrow.
            Return New PlayerOrderPreview(
                result.Succeeded, result.Message, result.APCost, result.RemainingAP, attack,
                result.IsEstimated, result.Path, If(order Is Nothing, False,
                If(order.Kind = OrderKind.Move OrElse order.Kind = OrderKind.Attack,
                    If(result.Succeeded, True, engine.ShowRejectedArrow(order)), False)))
        End Function

        Function RequestRecruitment(baseCell As Point, typeId As Integer) As PlayerActionResult _
            Implements IPlayerGameSession.Recruit
            ' Recruitment and turn ends are both refused during a computer turn, with the same
            ' message.
            Return If(IsComputerTurn, New PlayerActionResult(False, "AI turn.", Nothing),
                PresentAction(engine.Recruit(baseCell, typeId)))
        End Function

        Function SubmitOrder(order As UnitOrderClass) As PlayerActionResult _
            Implements IPlayerGameSession.SubmitOrder
            Return If(IsComputerTurn, New PlayerActionResult(False, "AI turn.", Nothing),
                PresentAction(engine.ExecuteOrder(order)))
        End Function

        Function AdvanceComputerTurn() As PlayerActionResult _
            Implements IPlayerGameSession.AdvanceComputerTurn
            Return If(IsComputerTurn, PresentAction(engine.AdvanceComputerTurn()),
                New PlayerActionResult(False, "Not the AI's turn.", Nothing))
        End Function

        Function IPlayerGameSession_EndTurn() As PlayerActionResult _
            Implements IPlayerGameSession.EndTurn
            Return If(IsComputerTurn, New PlayerActionResult(False, "AI turn.", Nothing),
                PresentAction(engine.EndTurn()))
        End Function

        Private Shared Function PresentAction(result As OrderResultClass) As PlayerActionResult
            Return New PlayerActionResult(result.Succeeded, result.Message, result.UiHappenings)
        End Function

    End Class

    ''' <summary>
    ''' Exposes a prepared game's map for preview and hands the game over exactly once; after
    ''' TakeGame, the map accessors have no game to read.
    ''' </summary>
    Private NotInheritable Class PreparedGame
        Inherits ProceduralPreview

        Private ready As GameDataClass

        Sub New(ready As GameDataClass)
            MyBase.New(New Size(ready.Map.Width, ready.Map.Height), CampOf(ready, 1), CampOf(ready, 2),
                       GetFlagViews(ready), ready.FlagsToWin)
            Me.ready = ready
        End Sub

        ' The base of the given regime, where its side starts.
        Private Shared Function CampOf(ready As GameDataClass, regimeId As Integer) As Point
            Return ready.VictoryFlags.Where(Function(f) f.IsBase AndAlso f.OwnerRegimeId = regimeId).
                Select(Function(f) f.Position).FirstOrDefault()
        End Function

        Public Overrides Function RoadMask(x As Integer, y As Integer) As Integer
            Return ready.Map.RoadMask(x, y)
        End Function

        Public Overrides Function ElevationAt(x As Integer, y As Integer) As Integer
            Return ready.Map.GroundElevationAt(x, y)
        End Function

        Public Overrides Function TerrainAt(x As Integer, y As Integer) As TerrainKind
            Return ready.Map.TerrainAt(x, y)
        End Function

        Function TakeGame() As GameDataClass
            If ready Is Nothing Then Throw New InvalidOperationException("This scenario has already started.")
            Dim g = ready
            ready = Nothing
            Return g
        End Function
    End Class
End Class
