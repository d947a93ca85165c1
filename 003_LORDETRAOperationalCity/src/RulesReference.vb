' Supplies the content of the rules reference and the screen that hosts it. Read returns a list of
' entries for a topic: written rules text for gameplay topics, unit summaries built from engine
' statistics and recruitment offers, or engine and sound inventories for the asset topics.
' UnitAbility adds a note chosen by sprite set to each unit summary. RulesScreenClass wraps a
' RulesWindow and turns key presses and wheel movement into page turns. While the usage page is
' shown, it refreshes that page's snapshot about once per second through UpdateMemoryPage.
Imports System.Drawing
Imports LORDETRA.Core

Friend Module RulesReference

    ''' <summary>
    ''' Eleven display titles for the reference's topics, held in a shared read-only array.
    ''' </summary>
    Friend ReadOnly Titles() As String =
        {"Playing a turn", "Combat", "Recon & visibility", "Unit types",
         "Landscapes", "Buildings & flags",
         "Graphics files", "Graphics memory", "Sound effects", "Music", "RAM & GPU usage"}

    ''' <summary>
    ''' Builds a new list on each call. Gameplay topics fill it in Add order, while the usage,
    ''' artwork and sound topics return engine lists directly and skip it. A topic with no case,
    ''' or a sound topic when ui.Sounds is Nothing, yields the empty list.
    ''' </summary>
    Friend Function Read(topic As RulesTopic, ui As OperationalCityUserInterfaceEngine) As List(Of LORDETRA.Core.AssetEntry)
        Dim result As New List(Of LORDETRA.Core.AssetEntry)
        Select Case topic

            ' Every entry here passes empty third and fifth arguments and Nothing as the
            ' fourth, so only the title and body text vary.
            Case RulesTopic.Playing
                result.Add(New LORDETRA.Core.AssetEntry("Win the scenario",
                    "Hold at least 80% of the flag points in a procedural game. The field sketch shows the exact target. Eliminating the opposing force also wins. If both forces are wiped out, the game is a draw.", "", Nothing, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Start a turn",
                    "Each side plays once per round. Living units normally refresh to 100 action points (AP). Collect one credit for each flag point you hold. Both sides share the same time of day.", "", Nothing, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Give an order",
                    "Click a friendly unit, then right-click a destination to move or a spotted enemy hex to attack. Green arrows show a route, gold marks an attack and red marks an unavailable order. The AP bar previews the cost.", "", Nothing, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Move and stack",
                    "Movement takes the cheapest known route. Friendly units can share a hex or pass through one another. Unknown ground is estimated as level plains. An unexpected enemy, blocked edge or higher cost can stop an order early. Only completed steps cost AP.", "", Nothing, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Select and inspect",
                    "Click a figure, its AP badge or its roster card. Click bare ground in a stack to cycle its units. Inspect an empty hex for terrain and elevation. Hover from a selected friendly unit in Inspect to trace its sightline.", "", Nothing, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Keyboard orders",
                    "Numpad 5 or Page Up selects the next available unit. Page Down selects the previous one. Numpad 7/9, 4/6 and 1/3 move one hex. Numpad 0 cycles legal targets. Enter attacks the highlighted hex.", "", Nothing, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Pass the turn",
                    "Press Esc on the battlefield or click End turn. On the handoff screen, press a key or click Begin turn. Esc closes Rules and dismisses the combat panel or the flag capture popup.", "", Nothing, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Map controls",
                    "Pan with WASD, arrow keys or a mouse drag. Top-row 1 resets zoom, 2–4 zoom out and 5–6 zoom in. F1–F3 select render resolution. Plus and minus adjust pan speed.", "", Nothing, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Clockwork Union power grid",
                    "Riveters and Coil Guns recharge to 100 AP within two hexes of a friendly Dynamo or owned base, or 50 AP elsewhere. The position at the start of their turn decides. Dynamos always recharge fully. Select a machine to see its projected recharge.", "", Nothing, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Sea transport",
                    "Select a cargo ship beside a friendly land unit and press L, then choose which unit boards. One whole formation fits. Sail alongside the destination and press L, then click a shore hex or use its numpad direction. Loading and unloading each cost the ship 25 AP. Passengers retain their AP, cannot fight or spot aboard, and are lost if the transport sinks.", "", Nothing, ""))

            ' Entries have the same shape as the turn topic. They are listed in the order the
            ' text describes the steps, from declaring an attack to reading the report.
            Case RulesTopic.Combat
                result.Add(New LORDETRA.Core.AssetEntry("Declare an attack",
                    "An attack costs 50 AP for the whole unit. Choose a spotted enemy stack within weapon range. A clear firing line and a valid weapon reach are required. Each eligible individual attacks.", "", Nothing, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Resolve each strike",
                    "Each strike picks a random enemy individual in the target hex. Multiply effective attack and defensive HP by separate random fractions and round each to the nearest integer. A strictly higher attack roll kills the target. Ties go to the defender.", "", Nothing, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Return fire",
                    "Eligible defenders that detect the attacker and can reach it fire back for free. Both volleys resolve simultaneously. Several hits on one individual cause one loss. A unit survives while at least one member lives.", "", Nothing, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Terrain and leaders",
                    "Each forest hex on a rifle's firing line halves its attack, including the target hex and excluding the shooter's hex. Melee keeps full attack in forest. A garrison doubles defensive HP. Named leaders have 20 extra base HP.", "", Nothing, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Intercept a mover",
                    "After each step, an enemy unit with detection, a valid attack and 50 AP can intercept once during that movement order. Only the interceptor fires. Surviving movers continue, including after a retreating step.", "", Nothing, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Read the combat report",
                    "Watch the marked hexes while the bottom panel shows both formations, individual strikes, rolls, terrain modifiers and losses. Scroll to review the rolls. After the replay, click anywhere to dismiss the report.", "", Nothing, ""))

            ' Four text-only entries. The numbers quoted in their text are written out here
            ' and are not read from unit statistics.
            Case RulesTopic.Recon
                result.Add(New LORDETRA.Core.AssetEntry("Spot the hex and its occupants",
                    "Each unit type starts with 9 recon points. Subtract one per hex of distance. On a clear line, 0 remaining reveals terrain, 3 spots units in the open and 7 spots units in forest. Your side shares its best sighting.", "", Nothing, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Elevation and canopy",
                    "Sight runs from one step above the observer's ground to one above the target's. Intervening ground or a two-step forest canopy blocks a line that touches it. Along a shared hex edge, either clear side lets sight through.", "", Nothing, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Night",
                    "Campaign Level 1 starts in the morning. Skirmishes start at noon. The phase advances each round. Evening, midnight and deep night cap Guard sight at one hex and animal and Union sight at three. Concealment and line of sight still apply inside that radius.", "", Nothing, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Read the fog",
                    "The procedural setup can switch fog of war off for both sides. With fog on, black hexes are unexplored. Dimmed hexes show remembered terrain. A question mark marks visible terrain where unit detection is insufficient. Objectives and their owners remain visible.", "", Nothing, ""))

            ' Unit entries are generated rather than written: one per standard unit type, each
            ' combining statistics, an optional recruitment line and an ability note.
            Case RulesTopic.Units
                ' Offer lists 1 and 2 are fetched once before the loop. Lists 3 and 4 are
                ' requested inside it, and only for unit types the first two lists lack.
                Dim villageType As IReadOnlyList(Of BaseRecruit) = ui.RequestRecruitmentOffers(1)
                Dim baseType As IReadOnlyList(Of BaseRecruit) = ui.RequestRecruitmentOffers(2)
                For Each stats As UnitTypeStats In ui.RequestStandardUnitTypes()
                    ' The first offer whose sprite set matches the unit type wins. Lists are
                    ' searched in the order 1, 2, 3, 4, labelled City Guard, Wild Pack, Hippo
                    ' Riders and Clockwork Union.
                    Dim offer = villageType.FirstOrDefault(Function(o) o.SpriteSet = stats.SpriteSetId)
                    Dim recruiter As String = "City Guard"
                    If offer Is Nothing Then
                        offer = baseType.FirstOrDefault(Function(o) o.SpriteSet = stats.SpriteSetId)
                        ' The label becomes empty when neither early list matches, and the
                        ' later lookups overwrite it only on a match. With no match at all,
                        ' the recruit sentence is not added, so an empty label is never shown.
                        recruiter = If(offer Is Nothing, "", "Wild Pack")
                    End If
                    If offer Is Nothing Then
                        offer = ui.RequestRecruitmentOffers(3).FirstOrDefault(Function(o) o.SpriteSet = stats.SpriteSetId)
                        If offer IsNot Nothing Then recruiter = "Hippo Riders"
                    End If
                    If offer Is Nothing Then
                        offer = ui.RequestRecruitmentOffers(4).FirstOrDefault(Function(o) o.SpriteSet = stats.SpriteSetId)
                        If offer IsNot Nothing Then recruiter = "Clockwork Union"
                    End If

                    ' Two attacks of 40 give "2 x 40", while a single attack shows just the
                    ' value.
                    Dim attackText = If(stats.AttacksPerIndividual > 1,
                        $"{stats.AttacksPerIndividual} x {stats.AttackValue}", stats.AttackValue.ToString())
                    ' Equal bounds collapse to one number: 1 and 1 give "1", while 1 and 3
                    ' give "1–3".
                    Dim rangeText = If(stats.MinimumAttackRange = stats.MaximumAttackRange,
                        stats.MaximumAttackRange.ToString(), $"{stats.MinimumAttackRange}–{stats.MaximumAttackRange}")
                    ' A zero attack value replaces the whole weapon clause, so range and
                    ' attack count are not shown for unarmed types.
                    Dim weaponText = If(stats.AttackValue = 0, "Unarmed", $"{attackText} ATK, range {rangeText}")
                    ' A forest cost of 0 or less is shown as impassable.
                    Dim forestText = If(stats.ForestMoveAP > 0, $"{stats.ForestMoveAP} AP", "impassable")
                    Dim summary = $"{stats.Hitpoints} HP  /  {weaponText}. Plains {stats.PlainsMoveAP} AP, forest {forestText}. Night sight {stats.NightSightRange}."
                    ' Naval sets replace the land summary entirely. The plains cost is reused
                    ' as the cost per sea hex, and the forest clause is dropped.
                    If UnitArt.IsNaval(stats.SpriteSetId) Then
                        summary = $"{stats.Hitpoints} HP  /  {weaponText}. Sea {stats.PlainsMoveAP} AP per hex. Night sight {stats.NightSightRange}."
                    End If
                    ' An offer of 3 for 150 from list 1 appends " City Guard recruits 3 for
                    ' 150 credits."
                    If offer IsNot Nothing Then summary &= $" {recruiter} recruits {offer.Count} for {offer.Price} credits."
                    ' The ability note is joined with a space even when it is empty. The
                    ' fourth argument is the sprite set id plus a fixed offset.
                    result.Add(New LORDETRA.Core.AssetEntry(stats.Name, summary & " " & UnitAbility(stats.SpriteSetId), "", 76 + stats.SpriteSetId, ""))
                Next
                ' A fixed entry added after the loop, so it always comes after every generated
                ' unit entry.
                result.Add(New LORDETRA.Core.AssetEntry("Charlizi rider",
                    "Char, Lizi and Arlie each ride one specific hippo. Each has 70 HP and an 80 ATK rifle with range 1–3. Losing her mount kills her. If she falls first, the hippo fights on. Recruited pairs arrive without a leader.",
                    "", 89, ""))

            ' The fourth argument comes from the terrain art helpers for most entries, a fixed
            ' number for crushed forest, and Nothing for slopes and unknown ground.
            Case RulesTopic.Landscapes
                result.Add(New LORDETRA.Core.AssetEntry("Plains", "Open land. Pay the unit's plains movement cost. Units require 3 remaining recon points to spot.", "", LORDETRA.Terrain.TerrainArt.TileSprite(0, LORDETRA.Terrain.TerrainKind.Plains), ""))
                result.Add(New LORDETRA.Core.AssetEntry("Beach", "Level-zero land beside the sea. It uses plains movement, sight and combat costs.", "", LORDETRA.Terrain.TerrainArt.TileSprite(0, LORDETRA.Terrain.TerrainKind.Beach), ""))
                result.Add(New LORDETRA.Core.AssetEntry("Forest", "Trees conceal units and obstruct sight. Entry cost depends on the unit. Trucks cannot enter. All targets in forest, including infantry and hippos, benefit from half-strength incoming rifle fire. Each additional forest hex on the firing line halves it again.", "", LORDETRA.Terrain.TerrainArt.PlantSprite(LORDETRA.Terrain.PlantKind.Tree, 0), ""))
                result.Add(New LORDETRA.Core.AssetEntry("Crushed forest", "A Monstrosaurus permanently flattens a standing forest on entry. The resulting ground uses plains movement, visibility and combat rules.", "", 195, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Sea", "All sea and river channels lie at level zero. Ground units cannot enter the sea. Ships sail on sea hexes. Condors cross for 10 AP per step. Spotting uses open-ground concealment.", "", LORDETRA.Terrain.TerrainArt.TileSprite(0, LORDETRA.Terrain.TerrainKind.Sea), ""))
                result.Add(New LORDETRA.Core.AssetEntry("Roads and settlements", "Roads, villages and bases cost 60% of plains movement. Infantry pays 24 AP and a truck pays 3 AP on a road. Land and flying units may enter a settlement.", "", LORDETRA.Terrain.TerrainArt.RouteSprite(LORDETRA.Terrain.TerrainKind.Road, 0, 18), ""))
                result.Add(New LORDETRA.Core.AssetEntry("Rivers and fords", "A ground unit needs its entire starting AP to enter a river. Leaving costs another full turn, even onto a road. A Riveter on backup power spends all 50 AP. Trucks, Dynamos and Coil Guns need a bridge. Condors fly across for 10 AP.", "", LORDETRA.Terrain.TerrainArt.RouteSprite(LORDETRA.Terrain.TerrainKind.River, 9, 0), ""))
                result.Add(New LORDETRA.Core.AssetEntry("Bridges", "An intact bridge uses the road price. A Monstrosaurus breaks the deck as it enters. The ruins then count as river for everyone on the ground.", "", LORDETRA.Terrain.TerrainArt.RouteSprite(LORDETRA.Terrain.TerrainKind.Bridge, 9, 18), ""))
                result.Add(New LORDETRA.Core.AssetEntry("Slopes and cliffs", "Choose the mountain amount in procedural setup. Auto gives half the maps highlands. A two-level edge is always a cliff. Ordinary ground units pay 10 extra AP uphill on a slope. Going downhill costs the normal entry price. A cliff blocks ground movement in both directions. Condors fly over it. Ranged fire against a target two or more levels higher has half attack strength. Downhill fire has full strength.", "", Nothing, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Unknown ground", "Unexplored terrain is shown in black. Route previews estimate its cost until the moving unit discovers the actual surface and edges.", "", Nothing, ""))

            ' Four fixed entries. The point values and garrison rules they describe are text
            ' only and are not computed here.
            Case RulesTopic.Buildings
                result.Add(New LORDETRA.Core.AssetEntry("Field flag", "An open objective worth one point. A lone side captures it on entry, even while passing through. Interception resolves first. Empty or contested flags keep their owner.", "", Nothing, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Village", "A one-point objective. Land and flying units can capture and garrison a village or base. All garrisoned individuals receive double defensive HP.", "", 120, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Supply base", "A three-point objective with the same garrison cover as a village. The owner can recruit here. Taking a base transfers all three points immediately and changes the income from the next handoff.", "", 114, ""))
                result.Add(New LORDETRA.Core.AssetEntry("Recruitment", "Select Recruit and choose a base you control. Pay the listed credits for the whole formation. Recruits arrive at full AP. Ships launch on adjacent sea at coastal bases. Land recruits deploy inside the base.", "", 119, ""))

            Case RulesTopic.Usage
                ' Returned as is, so the list built above is discarded.
                Return ui.MemoryUsage()
            Case RulesTopic.Files, RulesTopic.Memory
                ' Both artwork topics share one call. The flag is True for the memory topic
                ' and False for the files topic.
                Return ui.ArtworkInventory(topic = RulesTopic.Memory)
            Case RulesTopic.Effects, RulesTopic.Music
                ' The flag is True for Music and False for Effects. Without a sound engine the
                ' case falls through to the empty list.
                If ui.Sounds IsNot Nothing Then Return ui.Sounds.Inventory(topic = RulesTopic.Music)
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Returns a note chosen by sprite set id, with empty text for any id that has no entry.
    ''' </summary>
    Private Function UnitAbility(id As Integer) As String
        ' Cargo ships are checked before the general naval test, so a set that passes both
        ' gets the transport note.
        If UnitArt.IsCargoShip(id) Then
            Return "One land unit aboard. Load and unload from an adjacent shore."
        ElseIf UnitArt.IsNaval(id) Then
            Return "Combat vessel. Recruited at coastal bases."
        Else
            ' Land units are matched by id. Ids 13, 14 and 15 return empty text, the same as
            ' unlisted ids.
            Select Case id
                Case 17 : Return "Garrisons settlements. Fully charged in the grid, 50 AP in isolation. Foreman Nine leads the first crew."
                Case 18 : Return "Mobile power station with a two-hex radius. Can garrison. Miss Hertz leads the first generator crew."
                Case 19 : Return "Requires a spotted target and an open firing line. Cannot enter forest or fire at adjacent attackers. Runs at half recharge off-grid."
                Case 0 : Return "Rifles can fire across several hexes. Can garrison."
                Case 16 : Return "Throws one boulder for 50 AP. Pays 80 AP on ordinary ground and 48 AP on roads and bridges. Can garrison settlements."
                Case 12 : Return "Melee only. Can capture and garrison villages and bases. In Simple Start 2 the yellow Hippo Riders take the eastern beach."
                Case 2 : Return "Fast flag runner on open ground. Carries one friendly unit of up to four individuals. Press L to choose a passenger on the same hex. Loading and unloading cost 25 truck AP each. Cargo cannot act or spot and is lost if the truck is destroyed."
                Case 1 : Return "Bites across a passable adjacent edge, including in forest. Can garrison."
                Case 3 : Return "Flies over sea and cliffs. Attacks adjacent hexes and can garrison."
                Case 11 : Return "Strikes twice, crushes forest and collapses bridges on entry. Pays no uphill surcharge. Can garrison settlements."
                Case 13, 14, 15 : Return ""
                Case Else : Return ""
            End Select
        End If
    End Function

End Module

Friend NotInheritable Class RulesScreenClass
    Inherits ScreenClass

    ''' <summary>
    ''' The hosted window. Page turns, closing and usage snapshots all go through it.
    ''' </summary>
    Private ReadOnly manual As RulesWindow
    ''' <summary>
    ''' Measures time since the last usage refresh. It runs only while the usage page is
    ''' showing.
    ''' </summary>
    Private ReadOnly clock As New Stopwatch()

    ''' <summary>
    ''' Returns whether the usage page is showing, and while it is, refreshes that page's
    ''' snapshot at most about once per second.
    ''' </summary>
    Friend Function UpdateMemoryPage() As Boolean
        If Not manual.ShowsUsage Then
            ' Leaving the usage page stops and zeroes the timer, so after returning the next
            ' refresh waits a full second.
            clock.Reset() : Return False
        End If
        ' Stopwatch.Start has no effect on a running timer. The first call starts it, and a
        ' later call at 1000 ms or more refreshes the snapshot and restarts the timer from
        ' zero.
        If clock.ElapsedMilliseconds >= 1000 Then
            manual.RefreshSnapshot() : clock.Restart()
        Else
            clock.Start()
        End If
        Return True
    End Function

    Friend Sub New(ui As OperationalCityUserInterfaceEngine, returnTo As ScreenClass)
        MyBase.New(Color.FromArgb(14, 24, 29))
        manual = New RulesWindow(ui, returnTo)
        AddWindow(manual)
    End Sub

    Protected Overrides Sub HandleKey(input As InputEvent)
        ' Only key-down events act. Auto-repeated presses still turn pages, because only
        ' Escape checks IsRepeat.
        If input.Kind <> InputEventKind.KeyPressed Then Return
        Select Case input.Key
            ' End and Home are matched with an empty branch, so they do nothing on this
            ' screen.
            Case InputKey.End, InputKey.Home
            Case InputKey.Escape
                ' Auto-repeat is ignored, so holding Escape closes the reference only once.
                If Not input.IsRepeat Then manual.Close()
            ' Three keys each map to next and previous, so the arrow keys and paging keys
            ' behave alike.
            Case InputKey.PageDown, InputKey.Right, InputKey.Down
                manual.TurnPage(1)
            Case InputKey.PageUp, InputKey.Left, InputKey.Up
                manual.TurnPage(-1)
        End Select
    End Sub

    ''' <summary>
    ''' Only the wheel's direction counts. Any positive delta turns back one page and any
    ''' negative delta turns forward one, so a delta of 240 turns a single page just as 120
    ''' does.
    ''' </summary>
    Friend Sub Wheel(delta As Integer)
        If delta <> 0 Then manual.TurnPage(-Math.Sign(delta))
    End Sub

End Class
