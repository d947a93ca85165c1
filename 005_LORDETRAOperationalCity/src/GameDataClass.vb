' Holds the live state of one game and the steps that change it between turns: units, credits for
' each player, flag ownership, fog-of-war sight, the round counter and the result. The constructor
' copies its inputs into read-only lists, registers each flag that has a building, and pays the
' starting player. ResolveVictoryFlags transfers contested flags and may declare a winner.
' Commission and SetTurn change credits, and they refresh sight, which also discards the cached
' route search. Lookups by id scan their lists and return Nothing when no match is found.
Imports System.Drawing
Imports LORDETRA.OperationalCity.PlayerApi

''' <summary>Holds the complete game state.</summary>

Public NotInheritable Class GameDataClass

    ''' <summary>
    ''' Cached route search; RefreshRecon and SetTurn reset it to Nothing.
    ''' </summary>
    Friend Property MoveRoutes As MovementRulesClass.RouteSearch

    ''' <summary>
    ''' Stays Nothing unless at least one starting unit has a Duty; units added later by
    ''' Commission are not checked.
    ''' </summary>
    Friend ReadOnly Property Dialogue As CampaignDialogue

    Public Sub New(
        map As HexMapData,
        players As IEnumerable(Of PlayerClass),
        regimes As IEnumerable(Of RegimeClass),
        individualTypes As IEnumerable(Of IndividualTypeClass),
        units As IEnumerable(Of UnitClass),
        startingPlayerId As Integer,
        Optional flags As IEnumerable(Of VictoryFlagClass) = Nothing,
        Optional flagsToWin As Integer? = Nothing)
        ' Defaults to fog of war on and to a first round played in the morning.
        Me.New(map, players, regimes, individualTypes, units, startingPlayerId, flags, flagsToWin, True, DayPhase.Morning)
    End Sub

    ''' <param name="startingPhase">the time of day the first round is played in.</param>
    ''' <param name="fogOfWar">whether each player sees only what its units observe.</param>
    Public Sub New(
        map As HexMapData,
        players As IEnumerable(Of PlayerClass),
        regimes As IEnumerable(Of RegimeClass),
        individualTypes As IEnumerable(Of IndividualTypeClass),
        units As IEnumerable(Of UnitClass),
        startingPlayerId As Integer,
        flags As IEnumerable(Of VictoryFlagClass),
        flagsToWin As Integer?,
        fogOfWar As Boolean,
        Optional startingPhase As DayPhase = DayPhase.Morning)
        Me.startingPhase = startingPhase
        _FogOfWar = fogOfWar
        map.FinalizeScenarioTerrain()
        _Map = map
        _Players = New List(Of PlayerClass)(players).AsReadOnly()
        _Regimes = New List(Of RegimeClass)(regimes).AsReadOnly()
        _IndividualTypes = New List(Of IndividualTypeClass)(individualTypes).AsReadOnly()
        ' Kept as a mutable list so that Commission can add units; Units wraps this same list,
        ' so those additions show up there too.
        allUnits = New List(Of UnitClass)(units)
        _Units = allUnits.AsReadOnly()
        If allUnits.Any(Function(u) u.Duty IsNot Nothing) Then _Dialogue = New CampaignDialogue(Me)
        ' Each flag is rebuilt as a new object from its position, owner, site, village and
        ' base name, so owner changes made here do not reach the caller's flag objects. A
        ' missing list gives no flags.
        _VictoryFlags = If(flags, Array.Empty(Of VictoryFlagClass)()).Select(Function(flag) New VictoryFlagClass(flag.Position.X, flag.Position.Y, flag.OwnerRegimeId, flag.Site, flag.Village, flag.BaseName)).ToList().AsReadOnly()
        For Each building In VictoryFlags
            If building.HasBuilding Then
                ' Dictionary.Add throws if two flags with buildings share a position.
                buildings.Add(building.Position, building)
                map.PaveSettlement(building.Position)
            End If
        Next
        ' When flagsToWin is omitted, the winner must hold every flag's value; flags worth 1,
        ' 2 and 3 make the target 6.
        _TotalFlags = VictoryFlags.Sum(Function(flag) flag.Value)
        _FlagsToWin = If(flagsToWin, TotalFlags)
        activePlayerId = startingPlayerId
        For Each player In Me.Players
            ' Every player starts with 0 credits and with its own recon state for this map.
            treasury.Add(player.Id, 0)
            reconByPlayer.Add(player.Id, New PlayerReconState(map))
        Next
        ' The order matters: sight is built first, then flags already occupied at the start
        ' change hands and may end the game, and only then is the starting player paid, so
        ' that income counts those captures.
        RefreshRecon()
        ResolveVictoryFlags()
        ' Only the starting player is paid here; every later turn is paid in SetTurn.
        treasury(activePlayerId) += Income(activePlayerId)
    End Sub

    ''' <summary>
    ''' Returns Nothing both for an empty cell and for a building that is not a base.
    ''' </summary>
    Public Function BaseAt(cell As Point) As VictoryFlagClass
        Dim building = BuildingAt(cell)
        If building Is Nothing OrElse Not building.IsBase Then Return Nothing
        Return building
    End Function

    Public Function BuildingAt(cell As Point) As VictoryFlagClass
        Dim building As VictoryFlagClass = Nothing
        buildings.TryGetValue(cell, building)
        Return building
    End Function

    ''' <summary>
    ''' The dictionary indexer throws KeyNotFoundException for an id that was not among the
    ''' starting players.
    ''' </summary>
    Public Function Credits(playerId As Integer) As Integer
        Return treasury(playerId)
    End Function

    ''' <summary>
    ''' Charges the active player rather than the unit's regime, and does not compare the price
    ''' with the balance, so credits can drop below zero. Sight is rebuilt so the new unit
    ''' observes at once.
    ''' </summary>
    Friend Sub Commission(unit As UnitClass, price As Integer)
        allUnits.Add(unit)
        treasury(activePlayerId) -= price
        RefreshRecon()
    End Sub

    ''' <summary>Moves every contested flag to the regime standing on it alone, and records each transfer in <paramref name="transfers"/> so that a rollback can restore it.</summary>
    Friend Function ResolveVictoryFlags(Optional transfers As List(Of (position As Point, previousOwner As Integer)) = Nothing) As Boolean
        ' Once the game is over, or when there are no flags, it returns False and skips the
        ' winner check as well.
        If GameOver OrElse VictoryFlags.Count = 0 Then Return False
        Dim changed = False
        For Each flag In VictoryFlags
            Dim occupants = GetUnitsAt(flag.Position.X, flag.Position.Y)
            If occupants.Count = 0 Then Continue For
            Dim occupantRegimeId = occupants(0).RegimeId
            ' A flag changes hands only when every occupant belongs to one regime that does
            ' not already own it. For example, owner 2 with occupants all of regime 5 becomes
            ' 5, while occupants of regimes 5 and 6 leave it at 2.
            If flag.OwnerRegimeId = occupantRegimeId OrElse occupants.Any(Function(unit) unit.RegimeId <> occupantRegimeId) Then Continue For
            ' The previous owner is recorded before it is overwritten, so a caller can restore
            ' it.
            transfers?.Add((flag.Position, flag.OwnerRegimeId))
            flag.OwnerRegimeId = occupantRegimeId
            changed = True
        Next flag
        ' Regimes are checked in list order, and the first one to reach FlagsToWin wins even
        ' if a later one also does; the win goes to that regime's player.
        For Each regime In Regimes
            If VictoryScore(regime) < FlagsToWin Then Continue For
            flagWinner = regime.Id
            DeclareWinner(regime.PlayerId)
            Exit For
        Next regime
        ' The result reports only ownership changes, not whether a winner was declared.
        Return changed
    End Function

    Public ReadOnly Property Map As HexMapData

    Public ReadOnly Property Players As IReadOnlyList(Of PlayerClass)

    Public ReadOnly Property Regimes As IReadOnlyList(Of RegimeClass)

    Public ReadOnly Property IndividualTypes As IReadOnlyList(Of IndividualTypeClass)

    Public ReadOnly Property Units As IReadOnlyList(Of UnitClass)

    Public ReadOnly Property VictoryFlags As IReadOnlyList(Of VictoryFlagClass)

    ''' <summary>Whether each player sees only what its units observe.</summary>
    Public ReadOnly Property FogOfWar As Boolean

    ''' <summary>The number of flag value whose holding ends the game.</summary>
    Public ReadOnly Property FlagsToWin As Integer

    Private flagWinner As Integer

    ''' <summary>The id of the regime that has won by its flags, or 0 while none has.</summary>
    Public ReadOnly Property WinningFlagRegimeId As Integer
        Get
            Return flagWinner
        End Get
    End Property

    Public ReadOnly Property TotalFlags As Integer

    Public ReadOnly Property CurrentPlayerId As Integer
        Get
            Return activePlayerId
        End Get
    End Property

    ''' <summary>
    ''' Computed from the current round and the phase of the first round every time it is read.
    ''' </summary>
    Public ReadOnly Property Phase As DayPhase
        Get
            Return DayCycle.PhaseForRound(currentRound, startingPhase)
        End Get
    End Property

    Public ReadOnly Property RoundNumber As Integer
        Get
            Return currentRound
        End Get
    End Property

    Public ReadOnly Property GameOver As Boolean
        Get
            ' A winner id of 0 means no winner, so a player with id 0 can never register as
            ' the winner.
            Return drawn OrElse winnerId <> 0
        End Get
    End Property

    Public ReadOnly Property WinningPlayerId As Integer
        Get
            Return winnerId
        End Get
    End Property

    Public ReadOnly Property IsDraw As Boolean
        Get
            Return drawn
        End Get
    End Property

    ''' <summary>
    ''' Keyed by position and holding only flags that have a building; it is filled once in the
    ''' constructor.
    ''' </summary>
    Private ReadOnly buildings As New Dictionary(Of Point, VictoryFlagClass)

    ''' <summary>
    ''' Credits keyed by player id; an entry is created at 0 for each starting player.
    ''' </summary>
    Private ReadOnly treasury As New Dictionary(Of Integer, Integer)

    ''' <summary>Sums the value of every flag held by a regime of the player.</summary>
    Public Function Income(playerId As Integer) As Integer
        ' Unowned flags (owner 0) are skipped, and flags held by every regime of the player
        ' are counted; an owner id that matches no regime makes GetRegime return Nothing, and
        ' the call then throws.
        Return VictoryFlags.Where(Function(f) f.OwnerRegimeId <> 0 AndAlso GetRegime(f.OwnerRegimeId).PlayerId = playerId).Sum(Function(f) f.Value)
    End Function

    Friend Function VictoryScore(regime As RegimeClass) As Integer
        ' When any flag is a base, the score is the income of the regime's whole player;
        ' otherwise only flags owned by this regime count. For example, a player whose two
        ' regimes hold flags worth 2 and 3 scores 5 for each regime on a map with bases, but 2
        ' and 3 on a map without them.
        Return If(VictoryFlags.Any(Function(f) f.IsBase), Income(regime.PlayerId), VictoryFlags.Where(Function(f) f.OwnerRegimeId = regime.Id).Sum(Function(f) f.Value))
    End Function

    Private ReadOnly allUnits As List(Of UnitClass)

    ''' <summary>
    ''' Returns Nothing unless both the regime's faction and the unit's type match the values
    ''' checked below. Otherwise it returns the type's full MaximumAP when a base of the same
    ''' regime, or a living, unembarked same-regime unit of type 9, is within two hexes; in any
    ''' other case it returns half.
    ''' </summary>
    Friend Function UnionRecharge(unit As UnitClass) As Integer?
        If GetRegime(unit.RegimeId).FactionId <> 4 Then Return Nothing
        If unit.IndividualTypeId <> 8 AndAlso unit.IndividualTypeId <> 10 Then Return Nothing
        Dim fullAP = GetIndividualType(unit.IndividualTypeId).MaximumAP
        For Each flag In VictoryFlags
            If flag.IsBase AndAlso flag.OwnerRegimeId = unit.RegimeId AndAlso HexRulesClass.Distance(unit.Position, flag.Position) <= 2 Then Return fullAP
        Next
        For Each other In Units
            If Not other.IsEmbarked AndAlso other.RegimeId = unit.RegimeId AndAlso other.IndividualTypeId = 9 AndAlso Not other.IsDestroyed AndAlso HexRulesClass.Distance(unit.Position, other.Position) <= 2 Then Return fullAP
        Next
        ' Integer division rounds down, so a maximum of 7 AP gives 3.
        Return fullAP \ 2
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown player instead of throwing.
    ''' </summary>
    Public Function GetRecon(playerId As Integer) As PlayerReconState
        Dim recon As PlayerReconState = Nothing
        reconByPlayer.TryGetValue(playerId, recon)
        Return recon
    End Function

    ''' <summary>Reveals the whole map to every player without fog of war, and otherwise only what the units of each player can see.</summary>
    Friend Sub RefreshRecon()
        MoveRoutes = Nothing
        For Each recon In reconByPlayer.Values
            ' With fog of war, current sight is cleared and rebuilt from the units below;
            ' without it, every player sees the whole map and the unit loop is skipped.
            If FogOfWar Then
                recon.ClearCurrentSight()
            Else
                recon.RevealWholeMap()
            End If
        Next
        If FogOfWar Then
            For Each unit In Units
                ' A unit whose regime gives no known player yields Nothing here and is
                ' skipped; otherwise each observer type adds its recon points over its sight
                ' range, centred on the unit's position.
                Dim playerRecon = GetRecon(GetControllingPlayerId(unit))
                If playerRecon IsNot Nothing Then
                    For Each observer In ReconRulesClass.ObserverTypes(Me, unit)
                        playerRecon.Observe(unit.Position, observer.ReconPoints, ReconRulesClass.SightRange(Me, observer))
                    Next
                End If
            Next
        End If
    End Sub

    Public Function GetPlayer(id As Integer) As PlayerClass
        For Each player In Players
            If player.Id = id Then Return player
        Next
        Return Nothing
    End Function

    Public Function GetRegime(id As Integer) As RegimeClass
        For Each regime In Regimes
            If regime.Id = id Then Return regime
        Next
        Return Nothing
    End Function

    Public Function GetIndividualType(id As Integer) As IndividualTypeClass
        For Each individualType In IndividualTypes
            If individualType.Id = id Then Return individualType
        Next
        Return Nothing
    End Function

    Public Function GetUnit(id As Integer) As UnitClass
        For Each unit In Units
            If unit.Id = id Then Return unit
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns 0 for a null unit or an unknown regime; RefreshRecon passes that 0 to GetRecon,
    ''' which returns Nothing unless some player has id 0.
    ''' </summary>
    Public Function GetControllingPlayerId(unit As UnitClass) As Integer
        If unit Is Nothing Then Return 0
        Dim regime = GetRegime(unit.RegimeId)
        Return If(regime Is Nothing, 0, regime.PlayerId)
    End Function

    ''' <summary>
    ''' Builds a new list on every call and leaves out embarked and destroyed units.
    ''' </summary>
    Public Function GetUnitsAt(column As Integer, row As Integer) As IReadOnlyList(Of UnitClass)
        Dim result As New List(Of UnitClass)
        For Each unit In Units
            If Not unit.IsEmbarked AndAlso Not unit.IsDestroyed AndAlso unit.Column = column AndAlso unit.Row = row Then
                result.Add(unit)
            End If
        Next
        Return result.AsReadOnly()
    End Function

    Friend Sub SetTurn(playerId As Integer, round As Integer)
        ' The night state is taken before the round changes and compared after it, so sight is
        ' rebuilt only when day turns to night or night to day.
        Dim previous = DayCycle.IsNight(Phase)
        MoveRoutes = Nothing
        activePlayerId = playerId
        currentRound = round
        If previous <> DayCycle.IsNight(Phase) Then RefreshRecon()
        ' Pays the new active player its current income at the start of its turn, after any
        ' sight refresh.
        treasury(playerId) += Income(playerId)
    End Sub

    Friend Sub DeclareWinner(playerId As Integer)
        ' Does not check GameOver, so a later call replaces an earlier winner.
        winnerId = playerId
    End Sub

    Friend Sub DeclareDraw()
        drawn = True
    End Sub

    Private ReadOnly reconByPlayer As New Dictionary(Of Integer, PlayerReconState)
    Private ReadOnly startingPhase As DayPhase
    Private activePlayerId As Integer
    ''' <summary>
    ''' Rounds start at 1; SetTurn overwrites this value on each turn change.
    ''' </summary>
    Private currentRound As Integer = 1
    Private winnerId As Integer
    Private drawn As Boolean

End Class
