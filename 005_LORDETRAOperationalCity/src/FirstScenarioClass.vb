' Builds the opening battle between the City Guard and the Wild Pack, and provides the shared
' helpers that other scenarios reuse to build unit types and units. CreateGameData lays out
' terrain, base flags and village flags on a seeded map. It then passes the unit positions to
' CreateEncounter, which creates the players, the regimes, the type table from
' CreateStandardUnitTypes and each unit through CreateUnit. One running individual id is passed by
' reference through every CreateUnit call, so member ids never repeat within a game. Finally every
' player's recon remembers all terrain lying more than six hexes from one lookout point.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports LORDETRA.Core
Imports LORDETRA.Terrain

Public NotInheritable Class FirstScenarioClass
  Inherits BaseScenarioClass

#Region "Public fields"

  ''' <summary>
  ''' Seed passed to HexMapData; the guard campaign opening scenario passes the same literal value.
  ''' </summary>
  Public Const MapSeed As Integer = 20261120

#End Region ' Public fields

#Region "Private constants"

  ''' <summary>
  ''' Each regime below is owned by the player with the same number: regime 1 by player 1 and regime
  ''' 2 by player 2.
  ''' </summary>
  Private Const InfantryPlayer As Integer = 1
  Private Const DogPlayer As Integer = 2

  Private Const InfantryRegime As Integer = 1
  Private Const DogRegime As Integer = 2

#End Region ' Private constants

#Region "Creation of standard game data"

  Public Overrides Function CreateGameData() As GameDataClass
    Dim mapData As New HexMapData(MapSeed, New Point(25, 12), True, True)
    Dim infantryPositions = {
      New Point(23, 10), New Point(22, 12), New Point(23, 15)
    }
    Dim dogPositions = {
      New Point(26, 10), New Point(27, 12), New Point(26, 14),
      New Point(27, 16)
    }
    Dim flags As New List(Of VictoryFlagClass)
    ' The loop variable goes into the first (x) argument, so this turns tiles (24,11), (25,11) and
    ' (26,11) into forest.
    For y = 24 To 26 Step +1
      mapData.SetScenarioTerrain(y, 11, TerrainKind.Forest)
    Next
    ' Must run after the forest above is placed, or those tiles would not be considered; it runs
    ' before the base tiles below are forced to plain, so they end up plain whatever it does.
    OpenForestPassages(mapData)
    ' Clears the tiles (19,14) and (31,16) that carry the two House flags added below.
    mapData.SetScenarioTerrain(19, 14, TerrainKind.Plains)
    mapData.SetScenarioTerrain(31, 16, TerrainKind.Plains)
    ' Ordinary flags at (21,11) and (19,12) for player 1 and at (29,11) and (32,10) for player 2.
    flags.Add(New VictoryFlagClass(21, 11, InfantryPlayer, False))
    flags.Add(New VictoryFlagClass(19, 12, InfantryPlayer, False))
    flags.Add(New VictoryFlagClass(29, 11, DogPlayer, False))
    flags.Add(New VictoryFlagClass(32, 10, DogPlayer, False))
    flags.Add(New VictoryFlagClass(19, 14, InfantryPlayer, FlagSite.Village,
                                   CType(0, VillageIdentity), "City Guard Base"))
    flags.Add(New VictoryFlagClass(31, 16, DogPlayer, FlagSite.Village,
                                   CType(0, VillageIdentity), "Wild Pack Base"))

    ' The first point is (14,21). The loop pairs each location with villageIds by index, so
    ' villageIds must have at least as many entries as this array.
    Dim villageFlagLocations = {
        New Point(14, 21), New Point(25, 19), New Point(35, 22),
        New Point(19, 33), New Point(30, 35), New Point(25, 27)
      }
    Dim villageIds() As VillageIdentity = {
        VillageIdentity.Kanaki, VillageIdentity.Pigtown,
        VillageIdentity.Palmville, VillageIdentity.Desadora,
        VillageIdentity.Esmeralda, VillageIdentity.Popovs
      }
    For villageIndex = 0 To villageFlagLocations.Length - 1
      Dim flagLocation = villageFlagLocations(villageIndex)
      mapData.SetScenarioTerrain(flagLocation.X, flagLocation.Y, TerrainKind.Plains)
      ' Village flags get owner 0, which matches neither player id. Each village tile was set to
      ' plain on the line before.
      flags.Add(New VictoryFlagClass(flagLocation.X, flagLocation.Y, 0, FlagSite.Village,
                                     villageIds(villageIndex), Nothing))
    Next

    ' Passes the truck at (20,12), the condor at (30,8), 100 AP, named leaders, the monstrosaurus
    ' at (32,14) and 9 flags to win, out of the 12 flags built above.
    Dim gameData = CreateEncounter(mapData, infantryPositions, dogPositions,
                                   New Point(20, 12), New Point(30, 8), 100, flags, True,
                                   New Point(32, 14), 9)

    Dim monstrosaurusLookout = New Point(26, 32)
    For y = 0 To mapData.Height - 1 Step +1
      For x = 0 To mapData.Width - 1 Step +1
        Dim squaredLocation = New Point(x, y)
        ' Only hexes more than 6 steps from (26,32) are remembered by each player; the area around
        ' the lookout starts unexplored for everyone.
        If (HexRulesClass.Distance(monstrosaurusLookout, squaredLocation) > 6) Then
          For Each pl In gameData.Players
            gameData.GetRecon(pl.Id).RememberTerrain(x, y)
          Next
        End If
      Next
    Next
    Return gameData
  End Function

  ''' <summary>
  ''' Turns parts of the forest back into plain along wavy lines. Each forest tile's row and column
  ''' are shifted by a sine-based offset. The tile is cleared when the shifted row modulo 13 or the
  ''' shifted column modulo 17 is below 2.
  ''' </summary>
  Private Shared Sub OpenForestPassages(ByVal map As HexMapData)
    For y = 0 To map.Height - 1 Step +1
      For x = 0 To map.Width - 1 Step +1
        If (map.TerrainAt(x, y) = TerrainKind.Forest) Then
          ' The offset stays within -3..3, and CInt rounds to the nearest integer.
          Dim ny As Integer = y + CInt(2 * Math.Sin(x * 0.19) + Math.Sin(x * 0.31))
          Dim nx As Integer = x + CInt(2 * Math.Sin(y * 0.23) + Math.Sin(y * 0.12))
          ' Adding the modulus before Mod keeps shifted values as low as -3 non-negative, because
          ' VB's Mod returns negative results for negative operands. Example: at (0,0) both
          ' offsets are 0, and (0+13) Mod 13 = 0, so the tile is cleared.
          If (((ny + 13) Mod 13) < 2) OrElse (((nx + 17) Mod
            17) < 2) Then
            map.SetScenarioTerrain(x, y, TerrainKind.Plains)
          End If
        End If
      Next
    Next
  End Sub

  ''' <summary>
  ''' Type ids 1–10 are land units and 11–18 are ships. They must stay distinct because they are the
  ''' dictionary keys in CreateStandardUnitTypes.
  ''' </summary>
  Friend Const InfantryType As Integer = 1
  Friend Const DogType As Integer = 2
  Friend Const TruckType As Integer = 3
  Friend Const CondorType As Integer = 4
  Friend Const MonstrosaurusType As Integer = 5
  Friend Const HippoType As Integer = 6
  Friend Const MegaRockyType As Integer = 7
  Friend Const RiveterType As Integer = 8
  Friend Const DynamoType As Integer = 9
  Friend Const CoilGunType As Integer = 10

  Friend Const LandingCraftType As Integer = 11
  Friend Const PatrolCutterType As Integer = 12
  Friend Const RaftTurtleType As Integer = 13
  Friend Const ReptiloidOrcaType As Integer = 14
  Friend Const ReedBargeType As Integer = 15
  Friend Const TuskRamType As Integer = 16
  Friend Const GearFerryType As Integer = 17
  Friend Const ArcMonitorType As Integer = 18

  ''' <summary>
  ''' Member counts per unit, not counting an optional leader.
  ''' </summary>
  Private Const InfantryPerUnit As Integer = 3
  Private Const DogsPerUnit As Integer = 5

  ''' <summary>
  ''' Builds a new table of all 18 types keyed by Id, and passes maximumAP into each one.
  ''' ToDictionary and Add throw on a repeated Id.
  ''' </summary>
  Friend Shared Function CreateStandardUnitTypes(Optional ByVal maximumAP As Integer = 100) _
    As Dictionary(Of Integer, IndividualTypeClass)
    Dim infantryBase = New IndividualTypeClass(InfantryType, "Infantry", 50, 80, 1, 3, maximumAP, 40, 80, 0, True, 9,
                                               False, False, 1, False, False, 1, False)
    Dim dogBase = New IndividualTypeClass(DogType, "Lizardous dog", 70, 30, 1, 1, maximumAP, 25, 30, 1, False, 9, True,
                                          False, 1, False, False, 3, False)
    Dim truck = New IndividualTypeClass(TruckType, "Truck", 80, 0, 0, 0, maximumAP, 5, 0, 2, False, 9, False, False, 1,
                                        False, False, 1, True)
    ' Reads AttackValue from dogBase, so dogBase must be built before the condor.
    Dim condor = New IndividualTypeClass(CondorType, "Monstrous condor", 40, (dogBase.AttackValue * 2), 1, 1, maximumAP,
                                         10, 10, 3, False, 9, True, True, 1, False, False, 3, False)
    Dim monstrosaurus = New IndividualTypeClass(MonstrosaurusType, "The Monstrosaurus", 400, 100, 0, 1, maximumAP, 50,
                                                50, 11, False, 9, True, False, 2, True, True, 3, False)
    Dim hippo = New IndividualTypeClass(HippoType, "Heavy Hippo", 250, 100, 1, 1, maximumAP, 50, 75,
                                        12, False, 9, True, False, 1, False, False, 3, False)
    Dim megaRocky = New IndividualTypeClass(MegaRockyType, "Mega-Rocky", 400, 200, 1, 6, maximumAP, 80, 80,
                                            16, False, 9, False, False, 1, False, True, 3, False)
    Dim riveter = New IndividualTypeClass(RiveterType, "Riveter", 75, 65, 1, 2, maximumAP, 30, 55, GearFerryType, True,
                                          9, False, False, 1, False, False, 3, False)
    Dim dynamo = New IndividualTypeClass(DynamoType, "Dynamo", 110, 35, 1, 1, maximumAP, 30, 50, ArcMonitorType, False,
                                         9, True, False, 1, False, False, 3, True)
    Dim coilGun = New IndividualTypeClass(CoilGunType, "Coil Gun", 95, 155, 2, 5, maximumAP, 45, 0, 19, False, 9,
                                          False, False, 1, False, False, 3, True)
    Dim result = {infantryBase, dogBase, truck, condor, monstrosaurus, hippo, megaRocky, riveter, dynamo, coilGun}.ToDictionary(
      Function(kind) kind.Id)
    ' Ship types:
    result.Add(LandingCraftType,
               New IndividualTypeClass(LandingCraftType, "Landing Craft", 110, 0, 0, 0, maximumAP, 20, 0, 22, False, 9,
                                       False, False, 1, False, False, 1, False))
    result.Add(PatrolCutterType,
               New IndividualTypeClass(PatrolCutterType, "Patrol Cutter", 135, 105, 1, 3, maximumAP, 20, 0, 23, False,
                                       9, False, False, 1, False, False, 1, False))
    result.Add(RaftTurtleType,
               New IndividualTypeClass(RaftTurtleType, "Raft Turtle", 160, 0, 0, 0, maximumAP, 25, 0, 24, False, 9,
                                       False, False, 1, False, False, 3, False))
    result.Add(ReptiloidOrcaType,
               New IndividualTypeClass(ReptiloidOrcaType, "Reptiloid Orca", 190, 165, 1, 1, maximumAP, 15,
                                       0, 25, False, 9, True, False, 1, False, False, 3, False))
    result.Add(ReedBargeType,
               New IndividualTypeClass(ReedBargeType, "Reed Barge", 145, 0, 0, 0, maximumAP, 25, 0, 26, False, 9, False,
                                       False, 1, False, False, 3, False))
    result.Add(TuskRamType,
               New IndividualTypeClass(TuskRamType, "Tusk Ram", 230, 180, 1, 1, maximumAP, 20, 0, 27, False, 9, True,
                                       False, 1, False, False, 3, False))
    result.Add(GearFerryType,
               New IndividualTypeClass(GearFerryType, "Gear Ferry", 130, 0, 0, 0, maximumAP, 20, 0, 28, False, 9, False,
                                       False, 1, False, False, 3, False))
    result.Add(ArcMonitorType,
               New IndividualTypeClass(ArcMonitorType, "Arc Monitor", 160, 140, 1, 4, maximumAP, 25, 0, 29, False, 9,
                                       False, False, 1, False, False, 3, False))
    Return result
  End Function

  ''' <summary>
  ''' Indexed by unit position when namedLeaders is set, so they must be at least as long as the
  ''' infantry and dog position arrays. FirstScenario passes exactly 3 and 4.
  ''' </summary>
  Private Shared ReadOnly GuardLeaders() As String = {"Max", "Bob", "Karim"}
  Private Shared ReadOnly PackLeaders() As String = {"Tarzan", "Brutus", "Cronos", "Rex"}

  ''' <summary>
  ''' Unit ids follow a fixed scheme: infantry from 1, dogs or hippos from 4, extras 8 and 9, truck
  ''' 10, condor 11 and monstrosaurus 12. Ids stay distinct only while there are at most three
  ''' infantry positions.
  ''' </summary>
  Friend Shared Function CreateEncounter(ByVal map As HexMapData, ByVal infantryPositions() As Point,
                                         ByVal dogPositions() As Point, ByVal truckPosition As Point?,
                                         ByVal condorPosition As Point, Optional ByVal maximumAP As Integer = 100,
                                         Optional ByVal flags As IEnumerable(Of VictoryFlagClass) = Nothing,
                                         Optional ByVal namedLeaders As Boolean = False,
                                         Optional ByVal monstrosaurusPosition As Point? = Nothing,
                                         Optional ByVal flagsToWin As Integer? = Nothing,
                                         Optional ByVal hippoOpponents As Boolean = False) As GameDataClass
    Dim players() As PlayerClass = {
      New PlayerClass(InfantryPlayer, "Player 1"),
      New PlayerClass(DogPlayer, "Player 2")
    }
    Dim regimes() As RegimeClass = {
      New RegimeClass(InfantryRegime, "City Guard", InfantryPlayer, Color.FromArgb(115, 201, 247), Nothing),
      New RegimeClass(DogRegime, "Wild Pack", DogPlayer, Color.FromArgb(255, 143, 112), Nothing)
    }
    Dim unitTypes = CreateStandardUnitTypes(maximumAP)
    If hippoOpponents Then
      ' Replaces the Wild Pack with regime 3, still owned by player 2; the hippo branch assigns
      ' its units to regime 3.
      regimes(1) = New RegimeClass(3, "Hippo Riders", DogPlayer, UnitArt.HippoColor, Nothing)
    End If
    ' Passed ByRef to every CreateUnit call, so each call continues numbering where the previous
    ' one stopped.
    Dim nextIndividualId = 1
    Dim units As New List(Of UnitClass)
    For infantryIndex = 0 To infantryPositions.Length - 1
      ' Guard leaders get portraits 80 and up; dog leaders continue from 83, which is 80 plus the
      ' number of guard leaders.
      units.Add(CreateUnit(InfantryRegime + infantryIndex,
                           $"Infantry {infantryIndex + 1}", InfantryRegime, unitTypes(InfantryType),
                           infantryPositions(infantryIndex), InfantryPerUnit, nextIndividualId,
                           If(namedLeaders, GuardLeaders(infantryIndex), Nothing),
                           80 + infantryIndex))
    Next
    If hippoOpponents Then
      ' The condor position becomes one more hippo. Because only three leader names exist, at most
      ' two dog positions are allowed here.
      Dim hippoPositions = dogPositions.Concat({condorPosition}).ToArray()
      Dim leaderNames = {"Char", "Lizi", "Arlie"}
      For hippoIndex = 0 To hippoPositions.Length - 1
        units.Add(CreateUnit(4 + hippoIndex, $"Heavy Hippo {hippoIndex + 1}", 3, unitTypes(HippoType),
                             hippoPositions(hippoIndex), 2, nextIndividualId, leaderNames(hippoIndex),
                             89 + hippoIndex))
      Next
      ' Adds a fourth infantry unit at (2,7) and a Mega-Rocky at (18,8) with fixed positions.
      units.Add(CreateUnit(8, "Infantry 4", InfantryRegime, unitTypes(InfantryType), New Point(2, 7), 3,
                           nextIndividualId))
      units.Add(CreateUnit(9, "Mega-Rocky 1", 3, unitTypes(MegaRockyType), New Point(18, 8), 1,
                           nextIndividualId))
    Else
      For dogIndex = 0 To dogPositions.Length - 1
        units.Add(CreateUnit(4 + dogIndex, $"Lizardous dog {dogIndex + 1}", DogRegime,
                             unitTypes(DogType), dogPositions(dogIndex), DogsPerUnit, nextIndividualId,
                             If(namedLeaders, PackLeaders(dogIndex), Nothing),
                             80 + GuardLeaders.Length + dogIndex))
      Next
      ' The truck belongs to the guard regime and exists only outside the hippo branch.
      If truckPosition.HasValue Then
        units.Add(CreateUnit(10, "Truck 1", InfantryRegime, unitTypes(TruckType), truckPosition.Value, 1,
                             nextIndividualId))
      End If
      units.Add(CreateUnit(11, "Monstrous condor 1", DogRegime, unitTypes(CondorType),
                           condorPosition, 2, nextIndividualId))
    End If
    If monstrosaurusPosition.HasValue Then
      Dim monstrosaurusType = unitTypes(FirstScenarioClass.MonstrosaurusType)
      ' The monstrosaurus gets regime 3 in the hippo branch and regime 2 otherwise.
      units.Add(CreateUnit(12, monstrosaurusType.Name, If(hippoOpponents, 3, DogRegime), monstrosaurusType,
                           monstrosaurusPosition.Value, 1, nextIndividualId))
    End If
    Return New GameDataClass(map, players, regimes, unitTypes.Values, units, InfantryPlayer, flags, flagsToWin)
  End Function

  ''' <summary>
  ''' Creates `size` members with consecutive ids, then adds a leader if a name is given, and
  ''' advances nextIndividualId past each id it uses. Example: with size 3 and a counter of 1, the
  ''' members get 1–3, the leader gets 4 and the counter ends at 5.
  ''' </summary>
  Friend Shared Function CreateUnit(ByVal id As Integer, ByVal name As String, ByVal regimeId As Integer,
                                    ByVal individualType As IndividualTypeClass, ByVal position As Point,
                                    ByVal size As Integer, ByRef nextIndividualId As Integer,
                                    Optional ByVal leaderName As String = Nothing,
                                    Optional ByVal leaderPortrait As Integer = 0) As UnitClass
    Dim team As New List(Of IndividualClass)(size)
    For memberIndex = 1 To size Step +1
      team.Add(New IndividualClass(nextIndividualId, $"{name} member {memberIndex}", Nothing, False, Nothing, Nothing))
      nextIndividualId += 1
    Next
    If (leaderName IsNot Nothing) Then
      If (individualType.Id = HippoType) Then
        ' A hippo leader refers to team(0).Id, so a hippo unit with a leader needs size of at
        ' least 1.
        team.Add(New IndividualClass(nextIndividualId, leaderName, 1, True, leaderPortrait, team(0).Id))
      Else
        team.Add(New IndividualClass(nextIndividualId, leaderName, Nothing, True, leaderPortrait, Nothing))
      End If
      nextIndividualId += 1
    End If
    ' The unit starts with its type's MaximumAP.
    Return New UnitClass(id, name, regimeId, individualType.Id, position.X, position.Y, individualType.MaximumAP, team)
  End Function

#End Region ' Creation of standard game data

End Class
