' Holds one player's view of a running game and the checked settings for a generated scenario.
' PlayerView owns the visible map, a list of unit views and the victory flags. ApplyHappening
' either replaces the flags or the whole map and unit list, or finds one unit by id and moves it
' or marks soldiers lost in place. PlayerUnitView finds its leader and counts living soldiers when
' it is built, and ApplyLosses keeps that count in step. ProceduralScenarioSettings checks its
' arguments against shared limit functions, where the island count bounds bases and bases bound
' villages, so callers should choose values in that order.
Imports System.Drawing

''' <summary>
''' One player's snapshot. Callers only read it, but ApplyHappening changes it: flags, map and
''' unit list are swapped for new ones, while moves and losses change the existing unit objects.
''' </summary>
Public NotInheritable Class PlayerView

	Public ReadOnly Property VictoryFlags As IReadOnlyList(Of VictoryFlagView)
		Get
			Return flags
		End Get
	End Property
	''' <summary>
	''' Falls back to an empty array in the constructor so the sums below can run on a view
	''' built without flags.
	''' </summary>
	Private flags As IReadOnlyList(Of VictoryFlagView)

	Public ReadOnly Property Credits As Integer

	Public ReadOnly Property Income As Integer
		Get
			' Sums the Value of the flags whose PlayerId is the current player, worked out on
			' every read so it follows flag changes. Example: flags worth 2, 3 and 1 owned by
			' players 1, 1 and 2 give player 1 an income of 5.
			Return Aggregate f In flags Where f.PlayerId = CurrentPlayerId Select f.Value Into Sum()
		End Get
	End Property

	Public ReadOnly Property TotalFlags As Integer
		Get
			' Sums flag values, not flag count, so three flags worth 2, 3 and 1 give 6.
			Return Aggregate f In flags Select f.Value Into Sum()
		End Get
	End Property

	''' <summary>
	''' Set once in the constructor. When no value is passed it takes TotalFlags at that moment
	''' and does not follow later flag changes.
	''' </summary>
	Public ReadOnly Property FlagsToWin As Integer

	Public ReadOnly Property Victory As VictoryView

	Public ReadOnly Property Map As PlayerMapView
		Get
			Return currentMap
		End Get
	End Property
	Private currentMap As PlayerMapView

	Public ReadOnly Property Units As IReadOnlyList(Of PlayerUnitView)
		Get
			Return visibleUnits
		End Get
	End Property
	Private visibleUnits As IReadOnlyList(Of PlayerUnitView)

	Public ReadOnly Property CurrentPlayerId As Integer

	Public ReadOnly Property CurrentRegimeId As Integer

	Public ReadOnly Property CurrentFactionId As Integer

	Public ReadOnly Property CurrentPlayerName As String

	Public ReadOnly Property RoundNumber As Integer

	Public ReadOnly Property Phase As DayPhase

	Public ReadOnly Property TurnInRound As Integer

	Public ReadOnly Property TurnsPerRound As Integer

	Public ReadOnly Property GameOver As Boolean

	Public ReadOnly Property WinningPlayerName As String

	Public ReadOnly Property IsDraw As Boolean

	''' <summary>
	''' Missing ids fall back in a chain: regime id to player id, then faction id to regime id.
	''' A missing phase comes from DayCycle.PhaseForRound for the round, with Noon passed in.
	''' </summary>
	Public Sub New(map As PlayerMapView, units As IEnumerable(Of PlayerUnitView), playerId As Integer, playerName As String, round As Integer, gameOver As Boolean, winnerName As String, isDraw As Boolean,
				   Optional victoryFlags As IReadOnlyList(Of VictoryFlagView) = Nothing,
				   Optional victory As VictoryView = Nothing,
				   Optional turnInRound As Integer = 1,
				   Optional turnsPerRound As Integer = 1,
				   Optional flagsToWin As Integer? = Nothing,
				   Optional credits As Integer = 0,
				   Optional currentRegimeId As Integer? = Nothing,
				   Optional currentFactionId As Integer? = Nothing,
				   Optional phase As DayPhase? = Nothing)
		Me.currentMap = map
		' Copies the sequence into a new list, so later changes to the caller's collection do
		' not reach this view. The unit objects themselves are shared with the caller, not
		' copied.
		Me.visibleUnits = New List(Of PlayerUnitView)(units).AsReadOnly
		Me._CurrentPlayerId = playerId
		Me._CurrentRegimeId = If(currentRegimeId, playerId)
		' Reads CurrentRegimeId, so this must stay after the line above that sets it.
		Me._CurrentFactionId = If(currentFactionId, Me.CurrentRegimeId)
		Me._CurrentPlayerName = playerName
		Me._RoundNumber = round
		Me._Phase = If(phase, DayCycle.PhaseForRound(round, DayPhase.Noon))
		Me._TurnInRound = turnInRound
		Me._TurnsPerRound = turnsPerRound
		Me._GameOver = gameOver
		Me._WinningPlayerName = winnerName
		Me._IsDraw = isDraw
		Me.flags = If(victoryFlags, Array.Empty(Of VictoryFlagView)())
		Me._Credits = credits
		' Must come after flags is set, because TotalFlags sums that list.
		Me._FlagsToWin = If(flagsToWin, TotalFlags)
		Me._Victory = victory
	End Sub

	Public Function GetHexVisibility(column As Integer, row As Integer) As PlayerHexVisibility
		Return currentMap.GetHexVisibility(column, row)
	End Function

	''' <summary>
	''' Linear search that returns the first unit with a matching id, destroyed units included,
	''' or Nothing when none matches.
	''' </summary>
	Public Function GetUnit(id As Integer) As PlayerUnitView
		For Each unit In Units
			If unit.Id = id Then
				Return unit
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Leaves out destroyed units. Builds a new list on every call, so an empty hex gives an
	''' empty list, not Nothing.
	''' </summary>
	Public Function GetUnitsAt(column As Integer, row As Integer) As IReadOnlyList(Of PlayerUnitView)
		Dim result As New List(Of PlayerUnitView)
		For Each unit In Units
			If (Not unit.IsDestroyed() AndAlso unit.Column = column AndAlso unit.Row = row) Then
				result.Add(unit)
			End If
		Next
		Return result.AsReadOnly
	End Function

	''' <summary>
	''' Flag and recon happenings replace state and return at once. Every other happening is
	''' matched to a unit by UnitId and silently ignored when that unit is not in the current
	''' list.
	''' </summary>
	Public Sub ApplyHappening(happening As UiHappening)
		Dim victoryFlagsChanged = TryCast(happening, UiVictoryFlagsChanged)
		If (victoryFlagsChanged IsNot Nothing) Then
			flags = victoryFlagsChanged.Flags
			Return
		End If

		Dim reconChanged = TryCast(happening, UiReconChanged)
		If (reconChanged IsNot Nothing) Then
			currentMap = reconChanged.Snapshot.Map
			' Each unit is copied, individuals included, so later moves and losses applied
			' here do not change the snapshot carried by the happening.
			Dim newUnits As New List(Of PlayerUnitView)(reconChanged.Snapshot.Units.Count)
			For Each unit In reconChanged.Snapshot.Units
				newUnits.Add(unit.Copy)
			Next
			visibleUnits = newUnits.AsReadOnly
			Return
		End If

		Dim unitView = GetUnit(happening.UnitId)
		If (unitView Is Nothing) Then Return

		Dim moveStep = TryCast(happening, UiMoveStep)
		' Only the position changes. Action points and other stats stay as they were.
		If (moveStep IsNot Nothing) Then unitView.MoveTo(moveStep.ToHex)

		Dim individualsLost = TryCast(happening, UiIndividualsLost)
		If (individualsLost IsNot Nothing) Then unitView.ApplyLosses(individualsLost.IndividualIds)
	End Sub

End Class

''' <summary>
''' A unit as one player sees it. Only its position and its soldiers' destroyed flags change
''' after it is built.
''' </summary>
Public NotInheritable Class PlayerUnitView

	Public ReadOnly Property Id As Integer

	Public ReadOnly Property Name As String

	Public ReadOnly Property PlayerId As Integer

	Public ReadOnly Property RegimeName As String

	Public ReadOnly Property RegimeColor As Color

	Public ReadOnly Property FacesLeft As Boolean

	Public ReadOnly Property Individuals As IReadOnlyList(Of PlayerIndividualView)

	Public ReadOnly Property Leader As PlayerIndividualView

	Public ReadOnly Property Figures As IReadOnlyList(Of PlayerIndividualView)
		Get
			' When the leader has a mount, every individual with a MountId is removed, and the
			' individual whose Id equals the leader's MountId is replaced by the leader.
			' Example: leader A riding id 7, with B (id 7) and C, gives figures A and C. If A
			' is destroyed the result is B and C, and the rider no longer appears.
			Return If(Leader Is Nothing OrElse Not Leader.MountId.HasValue, Individuals,
			 Individuals.Where(Function(f) Not f.MountId.HasValue).Select(Function(f) If(Leader.IsDestroyed OrElse Not Leader.MountId.Value = f.Id, f, Leader)).ToArray)
		End Get
	End Property

	Public ReadOnly Property ActionPoints As Integer

	Public ReadOnly Property RechargeAP As Integer?

	Public ReadOnly Property IsCargoShip As Boolean

	Public ReadOnly Property CanCarry As Boolean
		Get
			Return IsTruck OrElse IsCargoShip
		End Get
	End Property

	Public ReadOnly Property IsTruck As Boolean

	Public ReadOnly Property CargoName As String

	Public ReadOnly Property CargoSpriteSet As Integer?

	Public ReadOnly Property CargoCount As Integer

	Public ReadOnly Property Flies As Boolean

	Public ReadOnly Property MaximumAP As Integer

	Public ReadOnly Property AttacksPerIndividual As Integer

	Public ReadOnly Property AttackValue As Integer

	Public ReadOnly Property Hitpoints As Integer

	Public ReadOnly Property MinimumAttackRange As Integer

	Public ReadOnly Property MaximumAttackRange As Integer

	Public ReadOnly Property Position As Point
		Get
			Return currentPosition
		End Get
	End Property
	''' <summary>
	''' X is the column and Y is the row, as Column and Row read them.
	''' </summary>
	Private currentPosition As Point

	Public ReadOnly Property Column As Integer
		Get
			Return currentPosition.X
		End Get
	End Property

	Public ReadOnly Property Row As Integer
		Get
			Return currentPosition.Y
		End Get
	End Property

	Public ReadOnly Property LivingIndividualCount As Integer
		Get
			Return livingCount
		End Get
	End Property
	''' <summary>
	''' Counted in the constructor and lowered only by ApplyLosses. A unit built with no living
	''' individuals, or none at all, counts as destroyed at once.
	''' </summary>
	Private livingCount As Integer

	Public ReadOnly Property IsDestroyed As Boolean
		Get
			Return livingCount = 0
		End Get
	End Property

	Public Sub New(id As Integer, name As String, position As Point, actionPoints As Integer, playerId As Integer, regimeName As String, maximumAP As Integer, attackValue As Integer, hitpoints As Integer, minimumAttackRange As Integer, maximumAttackRange As Integer, individuals As IEnumerable(Of PlayerIndividualView), regimeColor As Color, facesLeft As Boolean)
		' Passes the same defaults the optional parameters of the full constructor would use.
		Me.New(id, name, position, actionPoints, playerId, regimeName, maximumAP, attackValue, hitpoints, minimumAttackRange, maximumAttackRange, individuals, regimeColor, facesLeft, 1, Nothing, False, False, Nothing, 0, False, Nothing)
	End Sub

	Public Sub New(id As Integer, name As String, position As Point, actionPoints As Integer, playerId As Integer, regimeName As String, maximumAP As Integer, attackValue As Integer, hitpoints As Integer, minimumAttackRange As Integer, maximumAttackRange As Integer, individuals As IEnumerable(Of PlayerIndividualView),
				   Optional regimeColor As Color = Nothing,
				   Optional facesLeft As Boolean = False,
				   Optional attacksPerIndividual As Integer = 1,
				   Optional rechargeAP As Integer? = Nothing,
				   Optional flies As Boolean = False,
				   Optional isTruck As Boolean = False,
				   Optional cargoName As String = Nothing,
				   Optional cargoCount As Integer = 0,
				   Optional isCargoShip As Boolean = False,
				   Optional cargoSpriteSet As Integer? = Nothing)
		Me._Id = id
		Me._Name = name
		Me.currentPosition = position
		Me._ActionPoints = actionPoints
		Me._PlayerId = playerId
		Me._RegimeName = regimeName
		' A default (empty) Color means no colour was given, and it becomes Silver. An
		' explicitly built transparent colour is not empty and is kept.
		Me._RegimeColor = If(regimeColor.IsEmpty, Color.Silver, regimeColor)
		Me._FacesLeft = facesLeft
		Me._RechargeAP = rechargeAP
		Me._Flies = flies
		Me._IsCargoShip = isCargoShip
		Me._IsTruck = isTruck
		Me._CargoSpriteSet = cargoSpriteSet
		Me._CargoName = cargoName
		Me._CargoCount = cargoCount
		Me._MaximumAP = maximumAP
		Me._AttackValue = attackValue
		Me._AttacksPerIndividual = attacksPerIndividual
		Me._Hitpoints = hitpoints
		Me._MinimumAttackRange = minimumAttackRange
		Me._MaximumAttackRange = maximumAttackRange
		Me._Individuals = New List(Of PlayerIndividualView)(individuals).AsReadOnly

		For Each figure In Me.Individuals
			' If more than one individual is marked as leader, the last one in the list
			' becomes Leader.
			If (figure.IsLeader) Then _Leader = figure
			If (Not figure.IsDestroyed) Then livingCount += 1
		Next
	End Sub

	Friend Sub MoveTo(destination As Point)
		Me.currentPosition = destination
	End Sub

	''' <summary>
	''' Copies individuals one by one, so destroying a soldier in the copy leaves the original's
	''' destroyed flag alone.
	''' </summary>
	Friend Function Copy() As PlayerUnitView
		Dim newIndividuals As New List(Of PlayerIndividualView)(Individuals.Count)
		For Each individual In Individuals
			newIndividuals.Add(individual.Copy)
		Next
		Return New PlayerUnitView(Me.Id, Me.Name, Me.Position, Me.ActionPoints, Me.PlayerId, Me.RegimeName, Me.MaximumAP, Me.AttackValue, Me.Hitpoints, Me.MinimumAttackRange, Me.MaximumAttackRange, newIndividuals, Me.RegimeColor, Me.FacesLeft, Me.AttacksPerIndividual, Me.RechargeAP, Me.Flies, Me.IsTruck, Me.CargoName, Me.CargoCount, Me.IsCargoShip, Me.CargoSpriteSet)
	End Function

	Friend Sub ApplyLosses(ids As IReadOnlyList(Of Integer))
		' The set removes repeated ids. Ids that belong to no individual here are ignored, and
		' already destroyed individuals are skipped, so the living count drops at most once
		' per soldier.
		Dim idSet As New HashSet(Of Integer)(ids)
		For Each individual In Individuals
			If Not individual.IsDestroyed AndAlso idSet.Contains(individual.Id) Then
				individual.Destroy()
				livingCount -= 1
			End If
		Next
	End Sub

End Class

''' <summary>
''' One soldier in a unit. Its destroyed flag is the only state that changes after construction.
''' </summary>
Public NotInheritable Class PlayerIndividualView

	Public ReadOnly Property Id As Integer

	Public ReadOnly Property SpriteSetId As Integer

	Public ReadOnly Property Name As String

	Public ReadOnly Property IsLeader As Boolean

	Public ReadOnly Property Hitpoints As Integer

	Public ReadOnly Property PortraitId As Integer?

	Public ReadOnly Property MountId As Integer?

	Public ReadOnly Property IsDestroyed As Boolean
		Get
			Return destroyed
		End Get
	End Property
	Private destroyed As Boolean

	Public Sub New(id As Integer, spriteSetId As Integer, isDestroyed As Boolean, Optional name As String = Nothing, Optional isLeader As Boolean = False, Optional hitpoints As Integer = 0, Optional portraitId As Integer? = Nothing, Optional mountId As Integer? = Nothing)
		Me._Id = id
		Me._SpriteSetId = spriteSetId
		Me.destroyed = isDestroyed
		Me._Name = name
		Me._IsLeader = isLeader
		Me._Hitpoints = hitpoints
		Me._PortraitId = portraitId
		Me._MountId = mountId
	End Sub

	Friend Function Copy() As PlayerIndividualView
		Return New PlayerIndividualView(Me.Id, Me.SpriteSetId, Me.IsDestroyed, Me.Name, Me.IsLeader, Me.Hitpoints, Me.PortraitId, Me.MountId)
	End Function

	Friend Sub Destroy()
		destroyed = True
	End Sub

End Class

''' <summary>
''' Scenario generation settings. They cannot be changed after construction, and every limit
''' check runs in the final constructor.
''' </summary>
Public NotInheritable Class ProceduralScenarioSettings

	Public ReadOnly West As GameFaction
	Public ReadOnly East As GameFaction
	Public ReadOnly MapSize As Size
	Public ReadOnly ForestPercent As Integer
	Public ReadOnly SeaPercent As Integer
	Public ReadOnly Bases As Integer
	Public ReadOnly Villages As Integer
	Public ReadOnly Mountains As MountainAmount

	''' <summary>
	''' Upper bound for maxElevation.
	''' </summary>
	Public Const HighestAllowedLevel As Integer = 9

	Public ReadOnly MaxElevation As Integer
	Public ReadOnly Islands As Integer
	Public ReadOnly ComputerOpponent As Boolean
	Public ReadOnly FogOfWar As Boolean

	Public Const MaxForest As Integer = 50
	Public Const MaxSea As Integer = 90
	Public Const MaxIslands As Integer = 20
	Public Const MaxBases As Integer = 6
	Public Const MaxVillages As Integer = 10

	Public Sub New(west As GameFaction, east As GameFaction, mapSize As Size, forestPercent As Integer, seaPercent As Integer, bases As Integer, villages As Integer)
		' The shorter constructors chain with defaults: Auto mountains, elevation 2, no
		' computer opponent, 1 island and fog of war on.
		Me.New(west, east, mapSize, forestPercent, seaPercent, bases, villages, MountainAmount.Auto)
	End Sub

	Public Sub New(west As GameFaction, east As GameFaction, mapSize As Size, forestPercent As Integer, seaPercent As Integer, bases As Integer, villages As Integer, mountains As MountainAmount)
		Me.New(west, east, mapSize, forestPercent, seaPercent, bases, villages, mountains, 2)
	End Sub

	Public Sub New(west As GameFaction, east As GameFaction, mapSize As Size, forestPercent As Integer, seaPercent As Integer, bases As Integer, villages As Integer, mountains As MountainAmount, maxElevation As Integer)
		Me.New(west, east, mapSize, forestPercent, seaPercent, bases, villages, mountains, maxElevation, False, 1)
	End Sub

	Public Sub New(west As GameFaction, east As GameFaction, mapSize As Size, forestPercent As Integer, seaPercent As Integer, bases As Integer, villages As Integer, mountains As MountainAmount, maxElevation As Integer, computerOpponent As Boolean, Optional islands As Integer = 1)
		Me.New(west, east, mapSize, forestPercent, seaPercent, bases, villages, mountains, maxElevation, computerOpponent, islands, True)
	End Sub

	Public Sub New(west As GameFaction, east As GameFaction, mapSize As Size, forestPercent As Integer, seaPercent As Integer, bases As Integer, villages As Integer, mountains As MountainAmount, maxElevation As Integer, computerOpponent As Boolean, islands As Integer, fogOfWar As Boolean)
		Me.FogOfWar = fogOfWar
		' The island limit depends on mapSize and seaPercent, which are checked further down.
		If (islands < 1 OrElse islands > IslandLimit(mapSize, seaPercent)) Then Throw New ArgumentOutOfRangeException(NameOf(islands))
		Me.Islands = islands
		Me.ComputerOpponent = computerOpponent
		If (maxElevation < 0 OrElse maxElevation > HighestAllowedLevel) Then Throw New ArgumentOutOfRangeException(NameOf(maxElevation))
		Me.MaxElevation = maxElevation
		If (Not [Enum].IsDefined(GetType(MountainAmount), mountains)) Then Throw New ArgumentOutOfRangeException(NameOf(mountains))
		Me.Mountains = mountains
		If (Not [Enum].IsDefined(GetType(GameFaction), west) OrElse Not [Enum].IsDefined(GetType(GameFaction), east)) Then Throw New ArgumentOutOfRangeException(NameOf(west))
		' Width must be 8 to 64 and height 6 to 40.
		If (mapSize.Width < 8 OrElse mapSize.Width > 64 OrElse mapSize.Height < 6 OrElse mapSize.Height > 40) Then Throw New ArgumentOutOfRangeException(NameOf(mapSize))
		If (forestPercent < 0 OrElse forestPercent > MaxForest) Then Throw New ArgumentOutOfRangeException(NameOf(forestPercent))
		If (seaPercent < 0 OrElse seaPercent > MaxSea) Then Throw New ArgumentOutOfRangeException(NameOf(seaPercent))
		' Uses the island count checked above, since each extra island lowers the base limit.
		If (bases < 0 OrElse bases > BaseLimit(mapSize, seaPercent, islands)) Then Throw New ArgumentOutOfRangeException(NameOf(bases))
		' Uses the base count checked above, because bases reduce the room left for villages.
		If (villages < 0 OrElse villages > VillageLimit(mapSize, seaPercent, bases)) Then Throw New ArgumentOutOfRangeException(NameOf(villages))
		Me.West = west
		Me.East = east
		Me.MapSize = mapSize
		Me.ForestPercent = forestPercent
		Me.SeaPercent = seaPercent
		Me.Bases = bases
		Me.Villages = villages
	End Sub

	Public Shared Function IslandLimit(size As Size, seaPercent As Integer) As Integer
		' Cap the max number of islands based on the size. At this point we only know the expected dimensions and sea percent
		' so we can't actually tell how many islands will be generated.

		Dim land = LandCount(size, seaPercent)
		' Raises the island count from 2 while at least one orientation, as given or with
		' width and height swapped, still has a band layout. It stops at the first count that
		' fits neither way. With 4 land cells or fewer the loop does not run and the limit
		' stays 1.
		Dim result = 1
		For n = 2 To Math.Min(MaxIslands, land - 3)
			If (IslandBands(size, n, land) = 0 AndAlso IslandBands(New Size(size.Height, size.Width), n, land) = 0) Then Exit For
			result = n
		Next
		Return result
	End Function

	Public Shared Function LandCount(size As Size, seaPercent As Integer) As Integer
		Dim total = size.Width * size.Height
		' VB's / gives a Double, and CInt rounds halves to even. Example: 10x9 at 15% sea is
		' 13.5, which rounds to 14 sea cells, leaving 76 land.
		Return total - CInt(total * seaPercent / 100)
	End Function

	''' <summary>
	''' Tries 1 up to min(count, height) rows of islands. Each row holds ceil(count/rows)
	''' islands, separated by gap rows and gap columns. A layout fits if each island gets at
	''' least 2 cells and the space left can hold all the land. The layout whose island cell is
	''' closest to square wins, and 0 means none fits. Example: 20x12, 4 islands, land 100
	''' scores 0.95 for 1 row, 0.55 for 2, 0.99 for 3 and 2.13 for 4, so the result is 2.
	''' </summary>
	Public Shared Function IslandBands(size As Size, count As Integer, land As Integer) As Integer
		Dim best = 0
		Dim bestScore As Double = Double.MaxValue
		For bands = 1 To Math.Min(count, size.Height)
			Dim width = (count + bands - 1) \ bands
			Dim wilderness = Math.Max(1, bands - 1)
			Dim margins = width - 1 + If(bands > 2, 1, 0)
			Dim land2 = size.Width - margins
			Dim height = size.Height - wilderness

			' The first three tests use integer division. The score below uses floating
			' division.
			If (land2 >= width AndAlso height >= bands AndAlso land2 \ width * (height \ bands) >= 2 AndAlso land2 * height >= land) Then
				Dim score = Math.Abs(Math.Log(land2 / width / (height / bands)))
				If (score < bestScore) Then
					best = bands
					bestScore = score
				End If
			End If
		Next
		Return best
	End Function

	Public Shared Function BaseLimit(size As Size) As Integer
		' Limit for a map with no sea and one island.
		Return BaseLimit(size, 0, 1)
	End Function

	Public Shared Function BaseLimit(size As Size, seaPercent As Integer, islands As Integer) As Integer
		Dim land = LandCount(size, seaPercent)
		' Takes the smallest of MaxBases, area\16 and 2 + (land - islands - 4)\4, where the
		' last never goes below 2. Example: 10x8, no sea, 1 island gives min(6, 5, 2 + 75\4 =
		' 20) = 5.
		Return Math.Min(Math.Min(MaxBases, size.Width * size.Height \ 16), 2 + Math.Max(0, land - islands - 4) \ 4)
	End Function

	Public Shared Function VillageLimit(size As Size) As Integer
		' Limit for a map with no sea and no bases.
		Return VillageLimit(size, 0, 0)
	End Function

	Public Shared Function VillageLimit(size As Size, seaPercent As Integer, bases As Integer) As Integer
		' The first two bases reserve no land, so 0 bases give 0, 2 give 0, 3 give 1 and 5
		' give 3. A single base still counts 1.
		Dim baseSpacing = If(bases >= 2, bases - 2, bases)
		' Example: 10x8, no sea, 5 bases gives min(10, 80\9 = 8, 80 - 4 - 6 = 70) = 8.
		Return Math.Min(Math.Min(MaxVillages, size.Width * size.Height \ 9), Math.Max(0, LandCount(size, seaPercent) - 4 - 2 * baseSpacing))
	End Function

	Public Shared Function SideColor(player As Integer) As Color
		' Player 1 gets one colour and every other player number gets the second, so there are
		' only two side colours.
		Select Case (player)
			Case 1 : Return Color.FromArgb(115, 201, 247)
			Case Else : Return Color.FromArgb(255, 153, 113)
		End Select
	End Function

	Public Shared Function FactionName(faction As GameFaction) As String
		' Display names for the defined factions. Any other value throws, which matches the
		' enum check in the constructor.
		Select Case (faction)
			Case GameFaction.CityGuard : Return "City Guard"
			Case GameFaction.WildPack : Return "Wild Pack"
			Case GameFaction.HippoRiders : Return "Hippo Riders"
			Case GameFaction.ClockworkUnion : Return "Clockwork Union"
			Case Else : Throw New ArgumentOutOfRangeException(NameOf(faction))
		End Select
	End Function

End Class
