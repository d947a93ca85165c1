' Lets the player pick two factions and seven map settings, shows a sketch of the map those
' choices produce, and passes that same previewed scenario to the engine on Start. The screen only
' hosts the window and returns to the menu on Escape. Each setting change runs Generate, which
' reclamps the dependent settings, rebuilds the scenario from the current seed and updates which
' arrows are enabled; Refresh draws a new seed first. Drawing maps a fixed 1000 by 620 design
' layout onto the window through the scale and origin that LayoutSubParts sets.
Imports System.Drawing
Imports LORDETRA.Core

''' <summary>The procedural generator's lobby.</summary>
Friend NotInheritable Class ProceduralSetupScreen : Inherits ScreenClass
    Private ReadOnly ui As OperationalCityUserInterfaceEngine
    Private ReadOnly menu As ScreenClass
    Public Sub New(ui As OperationalCityUserInterfaceEngine, menu As ScreenClass)
        MyBase.New(Color.FromArgb(18, 34, 42))
        Me.ui = ui : Me.menu = menu
        AddWindow(New ProceduralSetupWindow(ui, menu))
    End Sub
    Protected Overrides Sub HandleKey(input As InputEvent)
        ' Only a fresh Escape press counts; held-key repeats and any other event kind are
        ' ignored, so one press goes back to the menu once.
        If input.Kind = InputEventKind.KeyPressed AndAlso Not input.IsRepeat AndAlso input.Key = InputKey.Escape Then ui.RequestScreen(menu)
    End Sub
End Class

''' <summary>
''' Owns all setup state: previous and following at index 0 and 1 step the two factions, and
''' index n+2 steps values(n).
''' </summary>
Friend NotInheritable Class ProceduralSetupWindow : Inherits WindowClass
    Private ReadOnly ui As OperationalCityUserInterfaceEngine
    Private ReadOnly menu As ScreenClass
    Private ReadOnly factions() As GameFaction = {GameFaction.CityGuard, GameFaction.WildPack}
    ''' <summary>
    ''' Current setting per row in labels order: values(0) indexes sizes (4 gives 32x20), rows 1
    ''' and 2 are percentages, row 5 is cast to MountainAmount and row 6 counts islands.
    ''' </summary>
    Private ReadOnly values() As Integer = {4, 30, 30, 2, 5, 0, 1}
    ''' <summary>
    ''' Upper bound per row; Generate overwrites entries 3, 4 and 6 from the current map, so
    ''' only the others stay fixed.
    ''' </summary>
    Private ReadOnly limits() As Integer = {sizes.Length - 1, 50, 90, 6, 10, 4, 1}
    ''' <summary>
    ''' Nine pairs of arrow buttons: two for the factions and seven for the settings rows.
    ''' </summary>
    Private ReadOnly previous(8) As SetupButton, following(8) As SetupButton
    Private ReadOnly back As New SetupButton("Back"), refresh As New SetupButton("Refresh"), start As New SetupButton("Start", True)
    ''' <summary>
    ''' Runs from construction and drives the idle animation of the faction figures.
    ''' </summary>
    Private ReadOnly clock As Stopwatch = Stopwatch.StartNew()
    ' Only the requested elevation band.
    Private ReadOnly heightSlider As New ElevationSlider
    Private ReadOnly opponent As New SetupButton("Human"), fogToggle As New SetupButton("Fog of war   On")
    Private fogOfWar As Boolean = True
    Private computerOpponent As Boolean
    ''' <summary>
    ''' scenario and sketch describe the last Generate call; seed stays fixed across setting
    ''' changes, so edits regenerate from the same seed and only Refresh picks another.
    ''' </summary>
    Private scenario As ProceduralPreview, sketch As ScenarioMapSketch, seed As Integer
    ''' <summary>
    ''' Design-to-window mapping written by LayoutSubParts and read by Box.
    ''' </summary>
    Private scale As Single, origin As Point
    ''' <summary>
    ''' Seven presets from 8x6 to 64x40; values(0) indexes this array and limits(0) is its last
    ''' index.
    ''' </summary>
    Private Shared ReadOnly sizes() As Size = {New Size(8, 6), New Size(12, 8), New Size(16, 10), New Size(20, 12), New Size(32, 20), New Size(48, 30), New Size(64, 40)}
    Private Shared ReadOnly labels() As String = {"Map size", "Forest (% of land)", "Sea (% of map)", "Supply bases", "Villages", "Mountains", "Islands"}
    ''' <summary>
    ''' Number of GameFaction members, used as the ring size when cycling a faction.
    ''' </summary>
    Private Shared ReadOnly factionCount As Integer = [Enum].GetValues(GetType(GameFaction)).Length
    Private Shared ReadOnly seeds As New Random
    Private Shared ReadOnly paper As Color = Color.FromArgb(242, 230, 202), ink As Color = Color.FromArgb(37, 55, 57), panel As Color = Color.FromArgb(36, 56, 65), muted As Color = Color.FromArgb(169, 192, 190)
    Public Sub New(ui As OperationalCityUserInterfaceEngine, menu As ScreenClass)
        Me.ui = ui : Me.menu = menu
        For index = 0 To previous.Length - 1
            previous(index) = New SetupButton(If(index < 2, "<", "-")) : following(index) = New SetupButton(If(index < 2, ">", "+"))
            AddSubPart(previous(index)) : AddSubPart(following(index))
        Next
        AddSubPart(back) : AddSubPart(refresh) : AddSubPart(start) : AddSubPart(heightSlider) : AddSubPart(opponent) : AddSubPart(fogToggle)
        Reroll()
    End Sub
    ''' <summary>
    ''' Step per arrow press for each row; forest and sea move in 5% steps, the rest by one.
    ''' </summary>
    Private Shared ReadOnly increments() As Integer = {1, 5, 5, 1, 1, 1, 1}
    Private Sub Reroll()
        ' Xor 1 flips the lowest bit when Random repeats the current seed, so Refresh always
        ' yields a different seed.
        Dim newSeed = seeds.Next() : If newSeed = seed Then newSeed = newSeed Xor 1
        seed = newSeed : Generate()
    End Sub
    ''' <summary>
    ''' Islands are clamped first because the base limit depends on them, and bases before
    ''' villages because the village limit takes the clamped base count; another order would
    ''' check against stale counts.
    ''' </summary>
    Private Sub Generate()
        Dim mapSize = sizes(values(0))
        ' Bases and villages are capped by the land the chosen sea amount leaves available.
        limits(6) = ProceduralScenarioSettings.IslandLimit(mapSize, values(2))
        ' Islands are kept at one or more even when the computed limit is below one, while
        ' bases and villages may fall to zero.
        values(6) = Math.Max(1, Math.Min(values(6), limits(6))) : limits(3) = ProceduralScenarioSettings.BaseLimit(mapSize, values(2), values(6)) : values(3) = Math.Min(values(3), limits(3))
        limits(4) = ProceduralScenarioSettings.VillageLimit(mapSize, values(2), values(3)) : values(4) = Math.Min(values(4), limits(4))
        ' Start passes this same scenario object to LaunchProceduralGame, so the sketch and
        ' the launched game come from one generation.
        Dim settings = New ProceduralScenarioSettings(factions(0), factions(1), mapSize, values(1), values(2), values(3), values(4), CType(values(5), MountainAmount), heightSlider.Value, computerOpponent, values(6), fogOfWar)
        scenario = ui.PrepareProceduralGame(settings, seed) : sketch = New ScenarioMapSketch(scenario)
        ' Arrow i+2 belongs to values(i): minus is disabled at the floor (1 for islands, 0
        ' otherwise) and plus at the current limit, so sea at 90 disables its plus.
        For index = 0 To values.Length - 1
            previous(index + 2).Enabled = values(index) > If(index = 6, 1, 0) : following(index + 2).Enabled = values(index) < limits(index)
        Next
    End Sub
    ''' <summary>
    ''' Ids are compared with each sub-part's Id; an id that matches no named control is
    ''' searched among the arrow pairs.
    ''' </summary>
    Protected Overrides Sub OnButtonActivated(id As Integer)
        Select Case id
            ' Fog and opponent only change settings, so the map regenerates from the unchanged
            ' seed.
            Case fogToggle.Id : fogOfWar = Not fogOfWar : fogToggle.Caption = If(fogOfWar, "Fog of war   On", "Fog of war   Off") : Generate()
            Case opponent.Id : computerOpponent = Not computerOpponent : opponent.Caption = If(computerOpponent, "AI", "Human") : Generate()
            ' The slider id regenerates with the slider's current Value as the elevation cap.
            Case heightSlider.Id : Generate()
            Case back.Id : ui.RequestScreen(menu)
            Case start.Id : ui.LaunchProceduralGame(scenario)
            Case refresh.Id : Reroll()
            Case Else
                For index = 0 To previous.Length - 1
                    If id = previous(index).Id OrElse id = following(index).Id Then
                        Dim direction = If(id = previous(index).Id, -1, 1)
                        ' Faction values are treated as 1 to factionCount on a ring; adding
                        ' factionCount before Mod keeps the left operand non-negative, since
                        ' VB's Mod takes the sign of the dividend. With four factions,
                        ' stepping back from 1 gives 1 + ((0 - 1 + 4) Mod 4) = 4. Setting rows
                        ' add one increment, and Generate then reclamps islands, bases and
                        ' villages.
                        If index < 2 Then factions(index) = CType(1 + ((CInt(factions(index)) - 1 + direction + factionCount) Mod factionCount), GameFaction) Else values(index - 2) += direction * increments(index - 2)
                        ' Exit Sub stops the search once the pressed arrow is handled.
                        Generate() : Exit Sub
                    End If
                Next
        End Select
    End Sub
    ''' <summary>
    ''' Maps a rectangle in the 1000x620 design space to window pixels, keeping width and height
    ''' at least one pixel so thin rules still draw at small scales.
    ''' </summary>
    Private Function Box(x As Double, y As Double, w As Double, h As Double) As Rectangle
        Return New Rectangle(origin.X + CInt(x * scale), origin.Y + CInt(y * scale), Math.Max(1, CInt(w * scale)), Math.Max(1, CInt(h * scale)))
    End Function
    Protected Overrides Sub LayoutSubParts()
        ' The smaller axis ratio keeps the whole design in view, and origin centres the
        ' leftover space: a 1500x620 window gives scale min(1.5, 1.0) = 1.0 and origin (250,
        ' 0).
        scale = Math.Min(Bounds.Width / 1000.0F, Bounds.Height / 620.0F) : origin = New Point((Bounds.Width - CInt(1000 * scale)) \ 2, (Bounds.Height - CInt(620 * scale)) \ 2)
        For side = 0 To 1
            ' Faction columns start at x 22 and 506, and their arrows sit at the column's
            ' right end.
            Dim x = 22 + side * 484 : previous(side).Bounds = Box(x + 365, 125, 38, 36) : following(side).Bounds = Box(x + 410, 125, 38, 36)
        Next
        For index = 0 To labels.Length - 1
            ' Rows are 33 units apart from y 251, the same spacing BuildDrawCommands uses for
            ' the labels, so each arrow pair lines up with its row.
            Dim y = 251 + index * 33 : previous(index + 2).Bounds = Box(218, y, 35, 29) : following(index + 2).Bounds = Box(353, y, 35, 29)
        Next
        ' The slider subtracts WindowLeft as well as its own left from pointer X, so it needs
        ' the window's left edge here.
        heightSlider.Bounds = Box(212, 490, 146, 32) : heightSlider.WindowLeft = Bounds.X : opponent.Bounds = Box(870, 89, 84, 28) : fogToggle.Bounds = Box(154, 554, 190, 44)
        back.Bounds = Box(22, 554, 110, 44) : refresh.Bounds = Box(838, 219, 120, 36) : start.Bounds = Box(808, 554, 170, 44)
    End Sub
    Private Sub Write(batch As DrawingBatch, value As String, x As Integer, y As Integer, fontSize As Single, textColor As Color, Optional family As String = "Segoe UI")
        ' Font size scales with the layout so text keeps its proportion to the boxes.
        batch.DrawText(value, Box(x, y, 1, 1).Location, family, fontSize * scale, textColor)
    End Sub
    Public Overrides Sub BuildDrawCommands(batch As DrawingBatch)
        Write(batch, "Procedural New Game", 22, 10, 36, paper, "Georgia") : batch.FillRectangle(Box(22, 67, 956, 1), Color.FromArgb(85, 111, 113))
        For side = 0 To 1
            DrawFaction(batch, side)
        Next
        batch.FillRectangle(Box(22, 210, 380, 325), panel) : Write(batch, "Map settings", 40, 219, 24, paper, "Georgia")
        For index = 0 To labels.Length - 1
            Dim y = 251 + index * 33, value = values(index).ToString()
            ' The size row shows the generated scenario's dimensions instead of the preset.
            If index = 0 Then value = String.Format("{0}x{1}", scenario.MapSize.Width, scenario.MapSize.Height)
            If index = 1 OrElse index = 2 Then value &= "%"
            If index = 5 Then value = CType(values(index), MountainAmount).ToString()
            ' The value starts 5 design units further left per character, a rough right
            ' alignment for the monospaced font: a three-character value starts at 287.
            batch.FillRectangle(Box(40, y - 8, 346, 1), Color.FromArgb(63, 84, 89)) : Write(batch, labels(index), 40, y + 4, 16, Color.WhiteSmoke) : Write(batch, value, 302 - value.Length * 5, y + 5, 16, paper, "Consolas")
        Next
        ' The shown elevation follows the live knob value, so it changes during a drag before
        ' the map is regenerated.
        batch.FillRectangle(Box(40, 482, 346, 1), Color.FromArgb(63, 84, 89)) : Write(batch, "Highest elevation", 40, 494, 16, Color.WhiteSmoke) : Write(batch, heightSlider.Value.ToString(), 372, 494, 16, paper, "Consolas")
        batch.FillRectangle(Box(416, 210, 562, 325), paper) : Write(batch, "Field sketch", 434, 220, 24, ink, "Georgia") : sketch.Draw(batch, Box(431, 264, 532, 211), scale)
        ' The cliff legend appears only when the sketch contains cliffs.
        If sketch.HasCliffs Then batch.FillRectangle(Box(600, 483, 14, 4), Color.FromArgb(102, 77, 56)) : Write(batch, "Cliff", 620, 474, 13, ink)
        For index = 0 To 2
            Dim kinds() As Terrain.TerrainKind = {Terrain.TerrainKind.Sea, Terrain.TerrainKind.River, Terrain.TerrainKind.Road}
            Dim kind = kinds(index)
            batch.FillRectangle(Box(695 + index * 88, 483, 13, 5), ScenarioMapSketch.TerrainInk(kind)) : Write(batch, kind.ToString(), 714 + index * 88, 474, 13, ink)
        Next
        DrawLegend(batch, 436, "Base", True) : DrawLegend(batch, 512, "Village", False) : batch.FillRectangle(Box(609, 508, 10, 10), ScenarioMapSketch.TerrainInk(Terrain.TerrainKind.Forest)) : Write(batch, "Forest", 627, 501, 15, ink)
        ' A FlagsToWin of zero means the scenario is won by elimination.
        Write(batch, If(scenario.FlagsToWin = 0, "Elimination victory", $"{scenario.FlagsToWin} flag points to win (80%)"), 723, 501, 15, ink) : batch.FillRectangle(Box(22, 544, 956, 1), Color.FromArgb(85, 111, 113))
        ' Sub-parts draw last, over the panels.
        MyBase.BuildDrawCommands(batch)
    End Sub
    Private Sub DrawFaction(batch As DrawingBatch, side As Integer)
        Dim x = 22 + side * 484, tint = ProceduralScenarioSettings.SideColor(side + 1) : batch.FillRectangle(Box(x, 83, 472, 112), panel) : batch.FillRectangle(Box(x, 83, 4, 112), tint) : batch.FillRectangle(Box(x + 10, 89, 101, 100), Color.FromArgb(26, 43, 49))
        Dim representative As Integer
        Select Case factions(side)
            Case GameFaction.CityGuard : representative = 4
            Case GameFaction.WildPack : representative = 7
            Case GameFaction.HippoRiders : representative = 13
            Case GameFaction.ClockworkUnion : representative = 20
        End Select
        ' The per-side 0.63 s offset keeps the two figures out of step; this time drives both
        ' the frame index at six frames per second and a bob of up to 2 design units from the
        ' absolute sine.
        Dim time = clock.Elapsed.TotalSeconds + side * 0.63
        Dim facing = side = 1
        ' Any of the four moderators may appear on either side. The clock animates them
        ' from their native right-facing art, mirrored for the east side.
        ' The generic unarmed native art rather than any faction livery.
        Dim state = UnitSpriteAnimation.Idle, frames = Math.Max(1, ui.GetAnimationFrameCount(UnitArt.GetSpriteId(representative, state, 0), 4)), frame = CInt(Math.Floor(time * 6)) Mod frames
        ' frames is kept at one or more so the frame Mod cannot divide by zero; facing is True
        ' for side 1, which selects the mirrored art.
        batch.FillRectangle(Box(x + 36, 176, 50, 3), Color.FromArgb(15, 27, 31)) : batch.DrawSprite(UnitArt.GetFacingSpriteId(representative, state, frame, facing), Box(x + 9, 87 - 2 * Math.Abs(Math.Sin(time * 4)), 103, 103))
        ' The camp axis with the larger spread picks the labels: camps at (2, 3) and (4, 15)
        ' differ more in Y, giving NORTH for player 1 and SOUTH for player 2.
        Dim direction = If(Math.Abs(scenario.WestCamp.Y - scenario.EastCamp.Y) > Math.Abs(scenario.WestCamp.X - scenario.EastCamp.X), If(side = 0, "NORTH", "SOUTH"), If(side = 0, "WEST", "EAST"))
        Write(batch, $"PLAYER {side + 1}   /   {direction}", x + 129, 102, 13, tint, "Consolas")
        If side = 1 Then Write(batch, "Opponent", x + 285, 94, 14, muted)
        Write(batch, ProceduralScenarioSettings.FactionName(factions(side)), x + 126, 127, 27, paper, "Georgia")
        ' Only the Tom faction gets this extra rule line.
        If factions(side) = GameFaction.ClockworkUnion Then Write(batch, "Keep the Dynamo within 2 hexes.", x + 129, 168, 13, muted)
    End Sub
    Private Sub DrawLegend(batch As DrawingBatch, x As Integer, caption As String, isBase As Boolean)
        ' The marker is 10 design units scaled but never under 4 pixels, so it stays legible
        ' on small windows.
        ScenarioMapSketch.DrawSite(batch, Box(x + 5, 513, 1, 1).Location, Math.Max(4, CInt(10 * scale)), isBase)
        Write(batch, caption, x + 16, 501, 15, ink)
    End Sub
    ' The movable cap. When released the controller commits it to scenario
    ' generation; while dragging it only moves its own knob so placement is
    ' not recomputed with every mouse-move sample.
    ''' <summary>A setup slider whose knob position is the elevation cap.</summary>
    Private NotInheritable Class ElevationSlider : Inherits SubPartClass
        ''' <summary>
        ''' Value is the live knob position from 0 to 9 and committed holds the last released
        ''' value; both start at 2.
        ''' </summary>
        Friend Value As Integer = 2, WindowLeft As Integer
        Private committed As Integer = 2
        Public Sub New()
            MyBase.New(True)
        End Sub
        ''' <summary>
        ''' Returns True only for a release that moves the cap to a new value; moves and
        ''' unchanged releases still update the knob but return False.
        ''' </summary>
        Public Overrides Function HandlePointer(input As InputEvent) As Boolean
            ' The track leaves pad pixels at each end; X is made relative to the window and
            ' slider, clamped to 0..1 and scaled to 0..9. With the slider at left 100 in a
            ' window at 0, height 20 (pad 4) and width 100, pointer X 130 gives 26/92 ≈ 0.28,
            ' times 9 ≈ 2.5, so Value 3.
            Dim pad = Math.Max(1, Bounds.Height \ 5), ratio = CDbl(input.Position.X - WindowLeft - Bounds.Left - pad) / Math.Max(1, Bounds.Width - 2 * pad) : Value = CInt(Math.Max(0, Math.Min(1, ratio)) * 9)
            If input.Kind <> InputEventKind.MouseReleased OrElse Value = committed Then Return False
            committed = Value : Return True
        End Function
        ''' <summary>
        ''' An abandoned interaction snaps the knob back to the last committed value.
        ''' </summary>
        Public Overrides Sub ClearInteraction()
            MyBase.ClearInteraction() : Value = committed
        End Sub
        Public Overrides Sub BuildDrawCommands(batch As DrawingBatch, bounds As Rectangle)
            ' The knob sits Value/9 along the same padded track that HandlePointer measures,
            ' so the drawn and pointed positions agree.
            Dim pad = Math.Max(1, bounds.Height \ 5), knobY = bounds.Y + bounds.Height \ 2, knobX = bounds.X + pad + CInt(Value * Math.Max(1, bounds.Width - 2 * pad) / 9)
            batch.FillRectangle(New Rectangle(bounds.X + pad, knobY - 1, Math.Max(1, bounds.Width - 2 * pad), 3), muted) : batch.FillRectangle(New Rectangle(bounds.X + pad, knobY - 1, knobX - bounds.X - pad + 1, 3), Color.Wheat)
            ' Ten ticks mark the values 0 to 9.
            For index = 0 To 9 : batch.FillRectangle(New Rectangle(bounds.X + pad + CInt(index * Math.Max(1, bounds.Width - 2 * pad) / 9), knobY + 2, 1, pad), muted) : Next
            ' The knob is an ink outline with a lighter face while hovered or pressed.
            batch.FillRectangle(New Rectangle(knobX - pad, knobY - 2 * pad, 2 * pad + 1, 4 * pad), ink) : batch.FillRectangle(New Rectangle(knobX - pad + 1, knobY - 2 * pad + 1, 2 * pad - 1, 4 * pad - 2), If(IsHovered OrElse IsPressed, Color.FloralWhite, Color.Wheat))
        End Sub
    End Class
    Private NotInheritable Class SetupButton : Inherits ButtonSubPartClass
        Private ReadOnly primary As Boolean
        Public Sub New(caption As String, Optional primary As Boolean = False)
            MyBase.New(caption) : Me.primary = primary
        End Sub
        Public Overrides Sub BuildDrawCommands(batch As DrawingBatch, bounds As Rectangle)
            ' Later checks override earlier ones: disabled beats pressed, and pressed beats
            ' hovered.
            Dim fill = If(primary, Color.FromArgb(212, 168, 89), Color.FromArgb(56, 83, 91))
            If IsHovered Then fill = If(primary, Color.Wheat, Color.FromArgb(76, 110, 118))
            If IsPressed Then fill = Color.FromArgb(129, 151, 145)
            If Not Enabled Then fill = Color.FromArgb(46, 65, 71)
            ' Single-character arrow captions get a larger font; width estimates 0.56 of the
            ' font size per character to centre the caption.
            batch.FillRectangle(bounds, fill) : Dim fontSize = bounds.Height * If(Caption.Length = 1, 0.56F, 0.45F), width = Caption.Length * fontSize * 0.56
            ' Vertical placement assumes a line height of 1.35 times the font size.
            batch.DrawText(Caption, New Point(bounds.X + CInt((bounds.Width - width) / 2), bounds.Y + CInt((bounds.Height - fontSize * 1.35) / 2)), "Segoe UI", fontSize, If(Not Enabled, Color.FromArgb(97, 116, 119), If(primary, ProceduralSetupWindow.ink, Color.WhiteSmoke)))
        End Sub
    End Class
End Class
