' Turns a story number into a playable scenario. ForLevel sends story 1 to the opening scenario
' and builds this class for stories 2 to 10, whose CreateGameData holds every hand-drawn layout.
' Each story case fills a grid of strings, a faction, a turn limit, and an optional enemy flag
' name and start phase. It places units through a shared helper that numbers and names them. After
' the case, one pass over the grid sets terrain, elevation, base flags and numbered villages on a
' hex map, and the players, regimes, units and flags are bundled into the game data.
Imports System.Drawing
Imports LORDETRA.Core
Imports LORDETRA.OperationalCity.PlayerApi
Imports LORDETRA.Terrain

''' <summary>
''' Stories 2-10 of the Guard Campaign.  Story 1 is handled by
''' <see cref="GuardCampaignOpeningScenario"/>.
'''
''' Each story is hand-drawn, rendered character-by-character.
'''
''' Terrain legend:
''' '.' field        'f' forest     '^' hill         '2' high hill
''' '~' sea          '-' road       '|' river        '=' bridge
''' 'g' village held by the player  'v' village held by the enemy
''' 'n' neutral village
''' 'H' player base flag            'E' enemy flag
''' </summary>
Friend NotInheritable Class GuardCampaignScenario
    Inherits BaseScenarioClass
    ''' <param name="level">1 .. 10.</param>
    Friend Shared Function ForLevel(level As Integer) As BaseScenarioClass
        ' Story 1 must be caught before the range check, because that check rejects anything under
        ' 2.
        If level = 1 Then Return New GuardCampaignOpeningScenario
        ' Any level outside 1 to 10, including 0 or negatives, throws here instead of reaching the
        ' constructor.
        If level < 2 OrElse level > 10 Then Throw New ArgumentOutOfRangeException("level")
        Return New GuardCampaignScenario(level)
    End Function

    ''' <summary>
    ''' Private, so ForLevel is the only caller and the stored level is always 2 to 10.
    ''' </summary>
    Private Sub New(level As Integer)
        Me.level = level
    End Sub
    Private ReadOnly level As Integer

    ''' <summary>
    ''' Builds a fresh game on each call: every local below is created anew, so a second call gives
    ''' an independent game with unit ids starting from 1 again.
    ''' </summary>
    Public Overrides Function CreateGameData() As GameDataClass
        Dim map As String()
        Dim faction As GameFaction
        Dim turnLimit As Integer
        Dim enemyFlagName As String = Nothing
        ' Afternoon unless a story overrides it; stories 7 to 10 set their own phase.
        Dim startPhase As DayPhase = DayPhase.Afternoon
        ' Unit types are looked up by kind number further down, so every kind passed to addUnit
        ' must be a key of this collection.
        Dim unitTypes = FirstScenarioClass.CreateStandardUnitTypes(100)
        Dim units As New List(Of UnitClass)
        Dim nextIndividualId As Integer = 1
        ' Counts the units made so far for each (side, kind) pair; that count drives both the
        ' numbered label and the special names.
        Dim unitCounts As New Dictionary(Of (Integer, Integer), Integer)
        ' Adds one unit and returns it, so a story can attach a Duty on the same line. Its
        ' arguments are side, kind, count, then column x and row y of the grid strings.
        Dim addUnit As Func(Of Integer, Integer, Integer, Integer, Integer, UnitClass) =
            Function(side As Integer, kind As Integer, count As Integer, x As Integer, y As Integer) As UnitClass
                Dim key = (side, kind)
                Dim made As Integer
                ' When the pair is new, TryGetValue leaves made at 0, so the first unit of a pair
                ' sees 0 and the stored count becomes 1.
                unitCounts.TryGetValue(key, made)
                unitCounts(key) = made + 1
                Dim unitName As String = Nothing
                Dim portrait As Integer
                ' The first three player units of kind 1 get names and portraits 80 to 82. For
                ' example, the third addUnit(1, 1, ...) call sees made = 2 and becomes Karim with
                ' portrait 82.
                If side = 1 AndAlso kind = 1 AndAlso made < 3 Then
                    unitName = (New String() {"Max", "Bob", "Karim"})(made)
                    portrait = 80 + made
                ElseIf kind = 6 AndAlso made = 0 Then
                    unitName = "Char"
                    portrait = 89
                End If
                ' The id is the list position plus one, so ids follow call order from 1. The label
                ' joins the type name with the per-pair number, so the second enemy kind-2 unit
                ' carries its type name and 2. Units without a special name pass Nothing and
                ' portrait 0.
                Dim unit As UnitClass = FirstScenarioClass.CreateUnit(units.Count + 1, String.Format("{0} {1}", unitTypes(kind).Name, made + 1), side, unitTypes(kind), New Point(x, y), count, nextIndividualId, unitName, portrait)
                units.Add(unit)
                Return unit
            End Function
        Dim factionName As String
        Dim players As PlayerClass()
        Dim regimes As RegimeClass()
        Dim mapData As HexMapData
        Dim flags As List(Of VictoryFlagClass)
        Dim villageCount As Integer
        Dim game As GameDataClass

        ' Each map string is one row (y) and each character one column (x), read with the legend
        ' above; unit coordinates use the same (column, row) order.
        Select Case level
            Case 2
                map = {"...ffff...ff.", "...fff.......", "......ff..-v.", ".....f----...", ".H---n...-...", "....fff..-v..", ".....ffff....", ".........ffff"}
                faction = GameFaction.WildPack
                turnLimit = 6
                ' The first player units stand on the H at column 1, row 4. The first unit added
                ' also supplies the map's start point further down.
                addUnit(1, 1, 3, 1, 4)
                addUnit(1, 1, 3, 2, 3)
                addUnit(1, 3, 1, 1, 4)
                ' Setting Duty on the returned unit gives this enemy a post, two spoken lines and
                ' further settings; enemy units added without a Duty get none here.
                addUnit(2, 2, 4, 11, 2).Duty = New CampaignDuty(New Point(11, 2), 2, "Snrrrf! My mailbag!", "Paws off!", Nothing, False, 0, Nothing)
                addUnit(2, 2, 4, 10, 5).Duty = New CampaignDuty(New Point(10, 5), 2, "Rrr... more letters.", "Grrr! Mine!", Nothing, False, 0, Nothing)
                addUnit(2, 2, 4, 8, 4).Duty = New CampaignDuty(New Point(8, 4), 2, "Sniff... the post road.", "Ruff! Ruff!", New Point(5, 4), False, 0, Nothing)
                addUnit(2, 4, 2, 11, 1).Duty = New CampaignDuty(New Point(8, 3), 3, "Kree! I watch the road.", "A parcel for me!", New Point(5, 4), True, 0, Nothing)
            Case 3
                map = {".ffff..|........", "..fff..|....^^^.", ".......|.fffv^^.", "...ff..|....--..", ".H--n--=------..", ".......|...-....", "..fff...|...v...", "....^^..|..fff..", "....^n^.|..ff...", ".ffff...|......."}
                faction = GameFaction.HippoRiders
                turnLimit = 6
                addUnit(1, 1, 3, 1, 4)
                addUnit(1, 1, 3, 2, 3)
                addUnit(1, 1, 3, 2, 6)
                addUnit(1, 3, 1, 1, 4)
                addUnit(2, 6, 1, 10, 4).Duty = New CampaignDuty(New Point(7, 4), 2, "Two coins to cross!", "Toll's gone up!", Nothing, False, 0, Nothing)
                addUnit(2, 6, 2, 12, 6).Duty = New CampaignDuty(New Point(8, 5), 3, "Hrrmph. The ford, too.", "SPLASH!", New Point(9, 7), False, 0, Nothing)
                addUnit(2, 6, 1, 12, 2).Duty = New CampaignDuty(New Point(9, 2), 3, "Watching the reeds.", "There! At the bank!", Nothing, False, 0, Nothing)
            Case 4
                map = {"...ffff.........fff", "..ffff.............", "....ff.^-v----.....", "......f-^22^fff....", ".......-^2^..fffE..", ".....---.^^.....-..", "..H--n---.^^...--..", "........--n----v...", "..ffff^^^^...fff...", "......^22^....ff...", "ffff...^^ffff......", "..................."}
                faction = GameFaction.ClockworkUnion
                turnLimit = 7
                ' Only stories with an E in the grid use this name; stories 2 and 3 have no E and
                ' leave it Nothing.
                enemyFlagName = "Switchyard"
                addUnit(1, 1, 3, 2, 6)
                addUnit(1, 1, 3, 3, 5)
                addUnit(1, 1, 3, 3, 7)
                addUnit(1, 3, 1, 2, 6)
                addUnit(2, 8, 3, 15, 7)
                addUnit(2, 8, 2, 11, 2).Duty = New CampaignDuty(New Point(9, 2), 3, "North spur secured.", "Contact on the spur!", Nothing, False, 0, Nothing)
                addUnit(2, 9, 1, 14, 6).Duty = New CampaignDuty(New Point(13, 6), 2, "Cable crew. Coming through.", "Live wire!", Nothing, False, 10, Nothing)
                addUnit(2, 10, 1, 13, 6).Duty = New CampaignDuty(New Point(12, 6), 2, "Square in my sights.", "Discharging!", Nothing, False, 0, New Point(15, 7))
            Case 5
                ' The grid is ringed by sea, and the H at column 9, row 6 is where the first
                ' player unit stands.
                map = {"~~~~~~~~~~~~~~~~~~~~~~~", "~~~~...~~~~~~~~....~~~~", "~~..ff..~~~~~~......~~~", "~~.fff...~~~~....ff.E~~", "~..n^^...~~~~.---fff..~", "~..^^.....~~~~.--^^...~", "~....----H~~~~~.-^^^..~", "~~..ff-..~~~~~.-v^^...~", "~~....g.~~~~~~.-.fff.~~", "~~~..ff..~~~~..n.....~~", "~~~~.....~~~~~......~~~", "~~~~....~~~~~~~..ff.~~~", "~~~~~..~~~~~~~~~..~~~~~", "~~~~~~~~~~~~~~~~~~~~~~~"}
                faction = GameFaction.WildPack
                turnLimit = 7
                enemyFlagName = "Fang Harbour"
                addUnit(1, 1, 3, 9, 6)
                addUnit(1, 1, 3, 8, 5)
                addUnit(1, 1, 3, 7, 7)
                addUnit(1, 11, 1, 10, 6)
                addUnit(1, 12, 1, 9, 7)
                addUnit(2, 2, 5, 20, 3)
                addUnit(2, 2, 5, 16, 7)
                addUnit(2, 4, 2, 20, 8)
                addUnit(2, 5, 1, 19, 9).Duty = New CampaignDuty(New Point(20, 3), 2, "Harbour MINE!", "Too close. STOMP!", Nothing, False, 0, Nothing)
                addUnit(2, 13, 1, 20, 2)
                addUnit(2, 14, 1, 20, 10).Duty = New CampaignDuty(New Point(11, 9), 4, "Little boat. Big splash.", "Down you go!", New Point(12, 4), True, 0, Nothing)
            Case 6
                map = {"~~~~~~~~~~~~~~~~~~~~~~~~~~~~", "~~~~...~~~~~~~~~~~~~~...~~~~", "~~.fff..~~~~~~~~~~~......~~~", "~.fff...~~~~~~~~~~...^^^..~~", "~...^^...~~~..~~~~...fff...~", "~...^2^..~~.n-.~~~~...vff..~", "~~..^^--H~~.-...~~~~.-^2^..~", "~~....-.~~~~-ff.~~~..-^^..~~", "~~~..n-.~~~.-^2^.~E----...~~", "~~.ff..~~~~.-^^..~~...-....~", "~~..ff.~~~~~--...~~~..-fff.~", "~~......~~~~.nf.~~~~~.-v...~", "~~~.....~~~~~...~~~~~.ff^.~~", "~~~....~~~~~~..~~~~~......~~", "~~~~..~~~~~~~~~~~~~~.....~~~", "~~~~~~~~~~~~~~~~~~~~~...~~~~", "~~~~~~~~~~~~~~~~~~~~~~~~~~~~"}
                faction = GameFaction.ClockworkUnion
                turnLimit = 10
                enemyFlagName = "East Light"
                addUnit(1, 1, 3, 8, 6)
                addUnit(1, 1, 3, 7, 7)
                addUnit(1, 1, 3, 7, 5)
                addUnit(1, 1, 3, 6, 6)
                addUnit(1, 11, 1, 9, 6)
                addUnit(1, 11, 1, 8, 7)
                addUnit(1, 12, 1, 10, 5)
                addUnit(2, 8, 3, 12, 6).Duty = New CampaignDuty(New Point(12, 5), 3, "Middle Light is ours.", "Landing party!", New Point(13, 11), False, 0, Nothing)
                addUnit(2, 8, 3, 18, 8).Duty = New CampaignDuty(New Point(18, 8), 1, "East Light. Still dark.", "Guard the lamp room!", Nothing, False, 0, Nothing)
                addUnit(2, 8, 3, 23, 11)
                addUnit(2, 9, 1, 20, 8)
                addUnit(2, 10, 1, 21, 8)
                addUnit(2, 17, 1, 18, 9)
                addUnit(2, 18, 1, 17, 7).Duty = New CampaignDuty(New Point(17, 7), 3, "East channel patrol.", "Range set. Fire!", New Point(18, 11), True, 0, Nothing)
            Case 7
                map = {"..ffff...|...^^^ff..", ".fff.....|..f^^^^..f", "...ff.-..|.fff..^^..", ".....n---=---v----..", "....-.....|....ff--.", "..H--.....|^^.ffff-E", "....-fff..|.^^^.fff-", ".....--...|....ff.-.", "......n--.|..f..--v.", "........--=----v--..", "ffff......|.ff^^....", ".ff^^^....|...^^ffff"}
                faction = GameFaction.WildPack
                turnLimit = 8
                enemyFlagName = "Splitbank Mill"
                startPhase = DayPhase.Evening
                addUnit(1, 1, 3, 2, 5)
                addUnit(1, 1, 3, 4, 4)
                addUnit(1, 1, 3, 4, 7)
                addUnit(1, 3, 1, 2, 5)
                addUnit(2, 2, 5, 13, 3).Duty = New CampaignDuty(New Point(13, 3), 2, "Sniff the north road!", "Not past my mill!", Nothing, False, 0, Nothing)
                addUnit(2, 2, 5, 15, 9)
                addUnit(2, 2, 5, 18, 8)
                addUnit(2, 2, 4, 19, 5)
                addUnit(2, 4, 2, 12, 4).Duty = New CampaignDuty(New Point(11, 3), 3, "Wheels on the road!", "Kree! The truck!", New Point(8, 8), True, 0, Nothing)
                addUnit(2, 5, 1, 13, 9).Duty = New CampaignDuty(New Point(10, 9), 2, "Wood goes CRACK.", "Make a bigger splash!", Nothing, False, 0, Nothing)
            Case 8
                map = {"ff.....^^^^^..ff.......", "...ff..^^22^^..fff..^^.", ".....ff.^^222^...^^^^..", ".....-----n---^2^^.f...", ".....-.ff.^^..-^2^^-v..", "....-..ff^^..-^^^^.-...", "..H--.ffff...-----.--E.", "....-f..^^.ffff.^^.^.-.", "....---n-^..ff.^22^^.-.", ".....ff..-..^^..^22^.-.", "......ff.--..^^^.^^^-v.", ".......ff..---v-----...", "...^^..f....ff....^^...", "...^^^..ffff...^^^^...."}
                faction = GameFaction.ClockworkUnion
                turnLimit = 9
                enemyFlagName = "Bell Foundry"
                startPhase = DayPhase.Morning
                addUnit(1, 1, 3, 2, 6)
                addUnit(1, 1, 3, 4, 4)
                addUnit(1, 1, 3, 5, 8)
                addUnit(1, 1, 3, 3, 7)
                addUnit(1, 3, 1, 2, 6)
                addUnit(2, 10, 1, 15, 3).Duty = New CampaignDuty(New Point(15, 3), 2, "North battery ready.", "Ring the high bell!", Nothing, False, 0, Nothing)
                addUnit(2, 10, 1, 16, 9).Duty = New CampaignDuty(New Point(16, 9), 2, "South battery ready.", "Ring the low bell!", Nothing, False, 0, Nothing)
                addUnit(2, 9, 1, 16, 4).Duty = New CampaignDuty(New Point(16, 4), 2, "Cable to the north gun.", "Mind that cable!", Nothing, False, 10, Nothing)
                addUnit(2, 9, 1, 17, 9).Duty = New CampaignDuty(New Point(17, 9), 2, "Both lamps are green.", "Full charge!", Nothing, False, 10, Nothing)
                addUnit(2, 8, 3, 12, 3)
                addUnit(2, 8, 3, 14, 11)
                addUnit(2, 8, 3, 18, 6)
                addUnit(2, 8, 2, 21, 6).Duty = New CampaignDuty(New Point(21, 6), 0, "Watch at the foundry door.", "Hold the casting floor!", Nothing, False, 0, Nothing)
            Case 9
                map = {"~~~~~~~~~~~~~~~~~~~~~~~~~", "~~....~~~~~~~~~~~....~~~~", "~.ff^^..~~~~~~~..^^ff.~~~", "~....f--.~~~~~.-v---^f..~", "~~..g--..~~~~~...ff--^^.~", "~~...---.H~~~~~...^^--v.~", "~.ff^^...~~~~~~~~~~.ff-.~", "~.ff....~~~..~~~~~~~..--.", "~~......~~.-..~~~~..ff--~", "~~.....~~..n-.~~~.^^-...~", "~..ff..~~~...~~.v---.-.~~", "~~....~~~~~~~~~~..f--E..~", "~~~...~~~~~~~~~~~.^^ff.~~", "~~~~~~~~~~~~~~~~~~...~~~~", "~~~~~~~~~~~~~~~~~~~~~~~~~"}
                faction = GameFaction.HippoRiders
                turnLimit = 9
                enemyFlagName = "Pearl Quay"
                ' Story 9 also lands a kind-1 player unit of count 2 across the water at column
                ' 12, row 9, a road cell beside the neutral village there.
                startPhase = DayPhase.Evening
                addUnit(1, 1, 3, 9, 5)
                addUnit(1, 1, 3, 8, 5)
                addUnit(1, 1, 3, 7, 4)
                addUnit(1, 1, 3, 7, 6)
                addUnit(1, 1, 2, 12, 9)
                addUnit(1, 11, 1, 10, 5)
                addUnit(1, 11, 1, 9, 6)
                addUnit(1, 12, 1, 10, 4)
                addUnit(1, 12, 1, 8, 7)
                addUnit(2, 16, 1, 14, 6).Duty = New CampaignDuty(New Point(14, 6), 3, "Wake in the narrows.", "Ram the landing craft!", New Point(15, 9), True, 0, Nothing)
                addUnit(2, 16, 1, 16, 8)
                addUnit(2, 15, 1, 15, 11)
                addUnit(2, 7, 1, 18, 10).Duty = New CampaignDuty(New Point(18, 10), 2, "Got a pebble for you.", "Big pebble!", Nothing, False, 0, Nothing)
                addUnit(2, 6, 2, 16, 3).Duty = New CampaignDuty(New Point(16, 3), 2, "I know these shallows.", "Up the beach!", Nothing, False, 0, Nothing)
                addUnit(2, 6, 2, 21, 11)
                addUnit(2, 6, 2, 22, 5)
            Case 10
                map = {"..fff.....^^|...^^222^^.ff...", "..ff.fff.^^.|...^^22^^ffff...", "..fff.^^^^..|...^^2^...-v....", "....ff..-n--|.....---^^.-ff..", "......----.-=------.^^--.....", "......-..ff.|..fff-^^2^.-....", ".....-..fff.|..ff.--^^^.-....", "....--..^^^.|.^^..v----.-....", "...g--..^^...|.^^^...ff----..", ".....---.ff.~~~.^^22^^..f.-..", ".......--.f.~~~~~.^22^..f.-..", "......---H~~~~~~~~.^^^ff---E.", "....fff..~~~~~~~~~~..----f-..", "..ff....~~~~~~~~~~.-v.ff-v...", "..fff.~~~~~~~~~~~~....^^^^...", "....~~~~~~~~~~~~~~~~..^^ff...", ".~~~~~~~~~~~~~~~~~~~~~~..fff."}
                faction = GameFaction.ClockworkUnion
                turnLimit = 12
                enemyFlagName = "Crown Gate"
                startPhase = DayPhase.Dawn
                addUnit(1, 1, 3, 9, 11)
                addUnit(1, 1, 3, 7, 10)
                addUnit(1, 1, 3, 5, 6)
                addUnit(1, 1, 3, 6, 4)
                addUnit(1, 1, 3, 8, 11)
                addUnit(1, 3, 1, 4, 7)
                addUnit(1, 11, 1, 10, 11)
                addUnit(1, 11, 1, 9, 12)
                addUnit(1, 12, 1, 11, 12)
                addUnit(1, 12, 1, 10, 13)
                addUnit(2, 18, 1, 16, 11).Duty = New CampaignDuty(New Point(16, 11), 3, "Iron picket on station.", "Contact in the inlet!", New Point(16, 14), True, 0, Nothing)
                addUnit(2, 18, 1, 18, 15)
                addUnit(2, 10, 1, 15, 4).Duty = New CampaignDuty(New Point(15, 4), 2, "Bridge sights set.", "Close the north road!", Nothing, False, 0, Nothing)
                addUnit(2, 10, 1, 19, 10).Duty = New CampaignDuty(New Point(19, 10), 2, "Tide table checked.", "Fire on the quay!", Nothing, False, 0, Nothing)
                addUnit(2, 10, 1, 26, 10).Duty = New CampaignDuty(New Point(26, 10), 2, "Crown Gate stands.", "Hold the gate!", Nothing, False, 0, Nothing)
                addUnit(2, 9, 1, 16, 4).Duty = New CampaignDuty(New Point(16, 4), 2, "North circuit live.", "Power to the bridge!", Nothing, False, 10, Nothing)
                addUnit(2, 9, 1, 20, 10).Duty = New CampaignDuty(New Point(20, 10), 2, "Quay circuit live.", "Ground that wire!", Nothing, False, 10, Nothing)
                addUnit(2, 8, 3, 14, 4)
                addUnit(2, 8, 3, 18, 7)
                addUnit(2, 8, 3, 20, 13)
                addUnit(2, 8, 3, 24, 2)
                addUnit(2, 8, 3, 27, 11).Duty = New CampaignDuty(New Point(27, 11), 1, "The clock strikes ten.", "Last guard at the gate!", Nothing, False, 0, Nothing)
            Case Else
                Throw New ArgumentOutOfRangeException("level")
        End Select

        ' The enemy side takes its display name and colour from the procedural settings for the
        ' story's faction, so a faction reads the same way in every story that uses it.
        factionName = ProceduralScenarioSettings.FactionName(faction)
        players = {New PlayerClass(1, "Guard Nation"), New PlayerClass(2, factionName, True)}
        ' Regime 1 is the player, in sky blue with no faction; regime 2 carries the faction as an
        ' integer.
        regimes = {New RegimeClass(1, "Guard Nation", 1, Color.SkyBlue, Nothing), New RegimeClass(2, factionName, 2, ProceduralScenarioSettings.SideColor(2), CInt(faction))}
        ' Width comes from the first row and height from the row count. The level is added to the
        ' first value, so each story passes a different one. The first unit added is a player unit
        ' in every story, and it supplies the start point.
        mapData = New HexMapData(20261120 + level, units(0).Position, map(0).Length, map.Length)
        flags = New List(Of VictoryFlagClass)
        villageCount = 0
        ' Every row is read up to the first row's width, so no row may be shorter than the first.
        For row As Integer = 0 To map.Length - 1
            For col As Integer = 0 To mapData.Width - 1
                Dim ch As Char = map(row)(col)
                ' Sea cells are skipped entirely and keep whatever terrain the new map starts
                ' with, so they never get flags, villages or elevation.
                If ch <> "~"c Then
                    ' Every other cell is first made Field or Forest, and the cases below only
                    ' overwrite it. Hills, flags and villages therefore stay Field; for example,
                    ' '2' becomes Field at elevation 2.
                    mapData.SetScenarioTerrain(col, row, If(ch = "f"c, TerrainKind.Forest, TerrainKind.Plains))
                    Select Case ch
                        Case "2"c, "^"c
                            mapData.SetScenarioElevation(col, row, If(ch = "^"c, 1, 2))
                        Case "-"c
                            mapData.SetScenarioTerrain(col, row, TerrainKind.Road)
                        Case "|"c
                            mapData.SetScenarioTerrain(col, row, TerrainKind.River)
                        Case "="c
                            mapData.SetScenarioTerrain(col, row, TerrainKind.Bridge)
                        Case "E"c, "H"c
                            Dim isHome As Boolean = ch = "H"c
                            ' H always gives a player-owned base named Guard Nation Base; E gives
                            ' an enemy base with the story's flag name.
                            flags.Add(New VictoryFlagClass(col, row, If(isHome, 1, 2), FlagSite.SupplyBase, VillageIdentity.Unnamed, If(isHome, "Guard Nation Base", enemyFlagName)))
                        Case "g"c, "n"c, "v"c
                            ' Villages are numbered 1, 2, 3 in scan order, row by row and then
                            ' left to right. In story 2, the v at (11, 2) is village 1, the n at
                            ' (5, 4) is village 2 and the v at (10, 5) is village 3.
                            villageCount += 1
                            ' An enemy village gets owner 2, a player village owner 1 and a
                            ' neutral village owner 0.
                            Dim owner As Integer = If(ch = "v"c, 2, If(ch = "g"c, 1, 0))
                            flags.Add(New VictoryFlagClass(col, row, owner, FlagSite.Village, CType(villageCount, VillageIdentity), Nothing))
                    End Select
                End If
            Next
        Next
        ' Runs once, after every elevation from the grid has been written.
        mapData.SetDefaultSlopes()
        ' The turn limit and start phase come from the story case, and the units go in the order
        ' they were added, which matches their ids.
        game = New GameDataClass(mapData, players, regimes, unitTypes.Values, units, 1, flags, turnLimit, True, startPhase)
        ' Runs only after the game exists, because each player's recon is reached through it; both
        ' players have the surveyed map remembered.
        For Each player As PlayerClass In players
            game.GetRecon(player.Id).RememberSurveyedMap()
        Next
        Return game
    End Function

End Class
