' Builds the gameplay panel as draw commands in a DrawingBatch. The top strip holds the selected
' unit's action-point meter, the victory flags and the credit balance. Below it, a block shows
' either the selected hex or the selected unit, followed by rows of turn, hex, order and result
' text. Callers set the public properties before each BuildDrawCommands call; it reads them and
' passes the same bounds and scale to every helper. Helpers place items in fixed panel units that
' PanelRect and DrawLine multiply by PanelScale, so the panel resizes as one. DrawPortrait and
' DrawNamedPortrait are Friend Shared and use no panel state.
Imports System.Drawing
Imports LORDETRA.Core
Imports LORDETRA.Terrain

Friend NotInheritable Class GameplayPanelPart
    Inherits SubPartClass

    ''' <summary>
    ''' MeterTrack also serves as the divider colour and the sprite backdrop. PanelColor also cuts
    ''' the tick marks into the AP meter and blanks the cargo inset.
    ''' </summary>
    Private Shared ReadOnly PanelColor As Color = Color.FromArgb(19, 34, 46)
    Private Shared ReadOnly BorderColor As Color = Color.FromArgb(77, 115, 130)
    Private Shared ReadOnly TurnColor As Color = Color.FromArgb(243, 206, 142)
    Private Shared ReadOnly DetailColor As Color = Color.FromArgb(226, 236, 238)
    Private Shared ReadOnly ResultColor As Color = Color.FromArgb(170, 196, 207)
    Private Shared ReadOnly MeterTrack As Color = Color.FromArgb(48, 66, 77)
    Private Shared ReadOnly ReadyColor As Color = Color.FromArgb(115, 229, 181)
    Private Shared ReadOnly SpendColor As Color = Color.FromArgb(244, 192, 100)

    Public Property TurnText As String
    Public Property SkySeconds As Double
    Public Property HexText As String
    Public Property OrderText As String
    Public Property ResultText As String
    Public Property PanelScale As Single
    ''' <summary>
    ''' Added to the y of the sky strip and of the four text rows, so those rows move down together.
    ''' </summary>
    Public Property RosterExtraHeight As Integer
    Public Property Data As PlayerView
    Public Property SelectedUnitId As Integer
    ''' <summary>
    ''' When this has a value, the hex details replace the unit details in the left block, but the
    ''' AP meter still follows SelectedUnitId.
    ''' </summary>
    Public Property SelectedHex As Point?
    Public Property Preview As PlayerOrderPreview

    ''' <summary>
    ''' Shared x, in panel units, of the sky strip and the hex text row.
    ''' </summary>
    Friend Const RosterLeft As Integer = 449

    Public Sub New()
        MyBase.New(True)
    End Sub

    Public Overrides Sub BuildDrawCommands(batch As DrawingBatch, outputBounds As Rectangle)
        Dim scale As Single = PanelScale
        ' A zero or negative scale draws nothing at all, not even the background.
        If scale <= 0.0F Then Return

        batch.FillRectangle(outputBounds, PanelColor)
        batch.FillRectangle(New Rectangle(outputBounds.X, outputBounds.Y, outputBounds.Width, 1), BorderColor)
        ' Without Data, only the background, the top border, the divider and the text rows are
        ' drawn.
        If Data IsNot Nothing Then
            DrawActionPoints(batch, outputBounds, scale)
            DrawFlags(batch, outputBounds, scale)
            If SelectedHex.HasValue Then
                DrawSelectedHex(batch, outputBounds, scale, SelectedHex.Value)
            Else
                DrawSelectedUnit(batch, outputBounds, scale)
            End If
        End If
        ' The divider is drawn after the top-strip blocks and stays one pixel tall at every scale.
        batch.FillRectangle(New Rectangle(outputBounds.X, outputBounds.Y + CInt(51.0F * scale), outputBounds.Width, 1), MeterTrack)
        If Data IsNot Nothing Then
            ' The sky strip is 56 units wide from RosterLeft, so it ends at 505; the turn text
            ' placed at 511 starts just past it.
            DaylightArt.DrawSky(batch, PanelRect(outputBounds, scale, RosterLeft, 144 + Me.RosterExtraHeight, 56, 20), Data.Phase, SkySeconds, -1.0)
        End If

        ' DrawLine skips null or empty text, so an unset row leaves a gap.
        DrawLine(batch, outputBounds, scale, 144 + Me.RosterExtraHeight, TurnText, 15, TurnColor, 511)
        DrawLine(batch, outputBounds, scale, 166 + Me.RosterExtraHeight, HexText, 13, ResultColor, RosterLeft)
        DrawLine(batch, outputBounds, scale, 191 + Me.RosterExtraHeight, OrderText, 14, DetailColor)
        DrawLine(batch, outputBounds, scale, 212 + Me.RosterExtraHeight, ResultText, 13, ResultColor)
    End Sub

    Private Sub DrawSelectedUnit(batch As DrawingBatch, bounds As Rectangle, scale As Single)
        Dim unit = Data.GetUnit(SelectedUnitId)
        Dim portraitRect = PanelRect(bounds, scale, 12, 58, 128, 128)
        If unit Is Nothing Then
            ' With no unit found, only this placeholder is drawn; there is no portrait or stats.
            DrawLine(batch, bounds, scale, 108, "Select a unit or hex", 17, ResultColor, 26)
            Return
        End If
        ' Inflating by one pixel and filling first leaves a one-pixel regime-coloured frame around
        ' the portrait.
        batch.FillRectangle(Rectangle.Inflate(portraitRect, 1, 1), unit.RegimeColor)
        DrawPortrait(batch, portraitRect, unit)
        DrawLine(batch, bounds, scale, 57, unit.RegimeName.ToUpperInvariant(), 12, unit.RegimeColor, 154)
        DrawLine(batch, bounds, scale, 72, unit.Name, 22, Color.FloralWhite, 153)
        ' A range of 2 to 5 reads "2–5", and a range of 3 to 3 reads "3".
        Dim rangeText As String = If(unit.MinimumAttackRange = unit.MaximumAttackRange, unit.MaximumAttackRange.ToString(), $"{unit.MinimumAttackRange}–{unit.MaximumAttackRange}")
        ' A mounted leader replaces the span with the minimum range alone.
        If unit.Leader IsNot Nothing AndAlso unit.Leader.MountId.HasValue Then rangeText = unit.MinimumAttackRange.ToString()
        ' Stat columns start at x 154, 226, 298 and 369.
        DrawStat(batch, bounds, scale, 154, "ALIVE", $"{unit.LivingIndividualCount}/{unit.Individuals.Count}", 20)
        If unit.AttackValue > 0 Then
            ' Two attacks of 15 read "2×15" and get the smaller 16 font so the longer text fits
            ' the column.
            Dim attack As String = If(unit.AttacksPerIndividual = 1, unit.AttackValue.ToString(), $"{unit.AttacksPerIndividual}×{unit.AttackValue}")
            DrawStat(batch, bounds, scale, 226, "ATTACK", attack, If(unit.AttacksPerIndividual = 1, 20, 16))
        Else
            DrawStat(batch, bounds, scale, 226, "WEAPON", "Unarmed", 15)
        End If
        If unit.CanCarry Then
            ' Cargo ships show a bare count; other carriers show the count out of 4.
            DrawStat(batch, bounds, scale, 298, "ABOARD", If(unit.IsCargoShip, unit.CargoCount.ToString(), $"{unit.CargoCount}/4"), 20)
        Else
            DrawStat(batch, bounds, scale, 298, "RANGE", If(unit.AttackValue > 0, rangeText, "-"), 20)
        End If
        DrawStat(batch, bounds, scale, 369, "BASE HP", unit.Hitpoints.ToString(), 20)
        Dim leader As PlayerIndividualView = unit.Leader
        If unit.CanCarry Then
            If unit.CargoSpriteSet.HasValue Then
                ' The inset lies inside the portrait's lower-right corner and is drawn after it,
                ' so it covers that part of the portrait.
                Dim cargoRect = PanelRect(bounds, scale, 80, 121, 57, 57)
                batch.FillRectangle(Rectangle.Inflate(cargoRect, 1, 1), TurnColor)
                batch.FillRectangle(cargoRect, PanelColor)
                batch.DrawSprite(76 + unit.CargoSpriteSet.Value, cargoRect)
            End If
            DrawLine(batch, bounds, scale, 148, If(unit.CargoName Is Nothing, "Cargo hold empty", $"Aboard   {unit.CargoName}"), 14, TurnColor, 154)
        ElseIf leader IsNot Nothing Then
            ' A surviving leader shows its HP; a mounted one also gets the fixed rifle text.
            Dim leaderState As String = If(leader.IsDestroyed, "fallen", $"{leader.Hitpoints} HP")
            If leader.MountId.HasValue AndAlso Not leader.IsDestroyed Then leaderState &= "   Rifle 80 / 3 hex"
            DrawLine(batch, bounds, scale, 148, $"Leader   {leader.Name}   ·   {leaderState}", 14, If(leader.IsDestroyed, ResultColor, TurnColor), 154)
        End If
        Dim groundElevation = Data.Map.GroundElevationAt(unit.Column, unit.Row)
        Dim stackSize = Data.GetUnitsAt(unit.Column, unit.Row).Count
        ' The format "+0;-0;0" gives "+3" for 3, "-2" for -2 and "0" for 0; an unknown ground
        ' elevation shows "?".
        Dim positionText = $"({unit.Column}, {unit.Row})    Ground {If(groundElevation.HasValue, groundElevation.GetValueOrDefault().ToString("+0;-0;0"), "?")}"
        ' Entrenchment is shown when a flag with a building stands on the unit's own position.
        If Data.VictoryFlags.Any(Function(f) f.HasBuilding AndAlso f.Position = unit.Position) Then positionText &= "    Entrenched: 2× HP"
        If stackSize > 1 Then positionText &= $"    Stack ×{stackSize}"
        DrawLine(batch, bounds, scale, 169, positionText, 12, ResultColor, 154)
        ' Vertical rule at x 436 that separates this block from the roster column at RosterLeft.
        batch.FillRectangle(PanelRect(bounds, scale, 436, 60, 1, 123), MeterTrack)
    End Sub

    ' One unit's portrait in `target`: its leader, else the first
    ' surviving individual's own sprite.  `captionWidth`, when larger
    ' than the picture, widens the name caption beneath it.
    Friend Shared Sub DrawPortrait(batch As DrawingBatch, target As Rectangle, unit As PlayerUnitView, Optional captionWidth As Integer = 0)
        Dim leader = unit.Leader
        ' The leader portrait is used only while the leader is alive and has a portrait id;
        ' otherwise the loop below picks the first surviving individual.
        If leader IsNot Nothing AndAlso Not leader.IsDestroyed AndAlso leader.PortraitId.HasValue Then
            DrawNamedPortrait(batch, target, leader.PortraitId.Value, leader.Name, captionWidth)
        Else
            For Each individual In unit.Individuals
                If Not individual.IsDestroyed Then
                    ' Only sprite set ids 0 to 29 are drawn. The first surviving individual still
                    ' ends the loop, so if its id is outside that range, no sprite is drawn.
                    If individual.SpriteSetId >= 0 AndAlso individual.SpriteSetId < 30 Then
                        batch.DrawSprite(76 + individual.SpriteSetId, target)
                    End If
                    Exit For
                End If
            Next
        End If
    End Sub

    Friend Shared Sub DrawNamedPortrait(batch As DrawingBatch, target As Rectangle, portraitId As Integer, name As String, Optional captionWidth As Integer = 0)
        batch.DrawSprite(portraitId, target)
        If Not String.IsNullOrEmpty(name) Then
            Dim wide As Boolean = target.Width >= 64
            Dim barWidth As Integer = Math.Max(target.Width, captionWidth)
            ' The font is sized so the whole name fits the bar, and the
            ' bar's height follows the font.
            Dim fontSize As Single = CSng(Math.Max(1.0, Math.Min(If(wide, 17.0, 11.0), (barWidth - 2) / (0.62 * name.Length))))
            Dim barHeight As Integer = Math.Max(1, CInt(Math.Ceiling(fontSize * 1.35)))
            ' A caption wider than the picture is centred under it; for example, a 64-wide target
            ' with captionWidth 100 starts the bar 18 pixels to the left.
            Dim caption As New Rectangle(
                target.Left - (barWidth - target.Width) \ 2,
                target.Bottom - barHeight, barWidth,
                barHeight)
            ' The clip keeps a long name from painting outside the bar.
            batch.PushClip(caption)
            batch.FillRectangle(caption, Color.FromArgb(229, 15, 26, 34))
            ' Wide pictures indent the name by 4 pixels; this offset is not scaled.
            batch.DrawText(name, New Point(caption.X + If(wide, 4, 0), caption.Y), "Segoe UI", fontSize, Color.White)
            batch.PopClip()
        End If
    End Sub

    Private Sub DrawSelectedHex(batch As DrawingBatch, bounds As Rectangle, scale As Single, cell As Point)
        Dim hex = Data.Map
        Dim visibility = hex.GetHexVisibility(cell.X, cell.Y)
        Dim terrain = hex.TerrainAt(cell.X, cell.Y)
        Dim spriteRect = PanelRect(bounds, scale, 14, 61, 122, 122)
        batch.FillRectangle(spriteRect, MeterTrack)
        Dim flag = Data.VictoryFlags.FirstOrDefault(Function(f) f.Position = cell)
        ' An unexplored hex shows only a large "?" instead of terrain art.
        If visibility = PlayerHexVisibility.Unexplored Then
            DrawLine(batch, bounds, scale, 91, "?", 42, ResultColor, 62)
        Else
            ' The tile is inset by 6 scaled pixels on each side inside the backdrop.
            batch.DrawSprite(TerrainArt.TileSprite(0, terrain), Rectangle.Inflate(spriteRect, -CInt(6.0F * scale), -CInt(6.0F * scale)))
            If flag IsNot Nothing AndAlso flag.HasBuilding Then
                Dim buildingRect = PanelRect(bounds, scale, 26, 65, 95, 119)
                ' The building is drawn in two layers, the False variant first and then the True
                ' variant over it, in one shared rectangle.
                batch.DrawSprite(HexMapView.BuildingArt(flag, False), buildingRect)
                batch.DrawSprite(HexMapView.BuildingArt(flag, True), buildingRect)
            End If
            If terrain = TerrainKind.Forest Then batch.DrawSprite(TerrainArt.PlantSprite(PlantKind.Tree, 0), PanelRect(bounds, scale, 48, 81, 54, 76))
        End If
        DrawLine(batch, bounds, scale, 57, $"SELECTED HEX   ({cell.X}, {cell.Y})", 12, TurnColor, 154)
        DrawLine(batch, bounds, scale, 73, If(visibility = PlayerHexVisibility.Unexplored, "Unexplored", TerrainArt.DisplayName(terrain)), 23, DetailColor, 153)
        Dim elevation = hex.GroundElevationAt(cell.X, cell.Y)
        ' The elevation row appears only when the ground elevation is known.
        If elevation.HasValue Then
            Dim knownSlopes = 0
            Dim cliffs = 0
            ' Each of the six hex edges is checked; edges that are neither slope nor cliff are not
            ' counted.
            For edge = 0 To 5
                Select Case hex.EdgeAt(cell.X, cell.Y, edge)
                    Case TerrainEdgeKind.Slope : knownSlopes += 1
                    Case TerrainEdgeKind.Cliff : cliffs += 1
                End Select
            Next
            DrawLine(batch, bounds, scale, 108, $"Elevation {elevation.Value:+0;-0;0}     Known slopes {knownSlopes}     Cliffs {cliffs}", 14, DetailColor, 154)
        End If
        Dim visibilityText As String
        Select Case visibility
            Case PlayerHexVisibility.UnitsVisible
                visibilityText = "In sight · Units detectable"
            Case PlayerHexVisibility.TerrainVisible
                visibilityText = "In sight · Terrain only"
            Case PlayerHexVisibility.Explored
                visibilityText = "Fog of war · Last surveyed terrain"
            ' This covers Unexplored and any other visibility value.
            Case Else
                visibilityText = "Terrain unknown"
        End Select
        DrawLine(batch, bounds, scale, 134, visibilityText, 14, ResultColor, 154)
        If flag IsNot Nothing Then DrawLine(batch, bounds, scale, 159, $"{flag.Caption}   {flag.RegimeName}", 15, flag.Color, 154)
    End Sub

    ''' <summary>
    ''' Draws one stat column at x: a rule at y 107, the label at 111 and the value at 124.
    ''' </summary>
    Private Shared Sub DrawStat(batch As DrawingBatch, bounds As Rectangle, scale As Single, x As Integer, label As String, value As String, Optional valueSize As Integer = 20)
        batch.FillRectangle(PanelRect(bounds, scale, x, 107, 64, 1), BorderColor)
        DrawLine(batch, bounds, scale, 111, label, 11, ResultColor, x)
        DrawLine(batch, bounds, scale, 124, value, valueSize, DetailColor, x)
    End Sub

    Private Sub DrawActionPoints(batch As DrawingBatch, bounds As Rectangle, scale As Single)
        Dim activeUnit = Data.GetUnit(SelectedUnitId)
        ' With no unit selected, both AP values are 0, the big number shows "—", and the meter
        ' keeps only its track and ticks.
        Dim ap As Integer = If(activeUnit Is Nothing, 0, activeUnit.ActionPoints)
        Dim maxAP As Integer = If(activeUnit Is Nothing, 0, activeUnit.MaximumAP)
        Dim ink As Color = If(ap = 0, OrderPreviewOverlay.BlockedColor, ReadyColor)

        DrawLine(batch, bounds, scale, 3, "AP LEFT", 12, ResultColor, 12)
        Dim hasRecharge = activeUnit IsNot Nothing AndAlso activeUnit.RechargeAP.HasValue
        ' The recharge amount is shown in SpendColor when it is below the unit's maximum AP.
        If hasRecharge Then DrawLine(batch, bounds, scale, 3, $"Recharge {activeUnit.RechargeAP.Value} AP", 12, If(activeUnit.RechargeAP.Value < maxAP, SpendColor, ReadyColor), 119)
        DrawLine(batch, bounds, scale, 16, If(activeUnit Is Nothing, "—", $"{ap}/{maxAP}"), 25, If(activeUnit Is Nothing, ResultColor, ink), 12)

        Dim meterBounds = PanelRect(bounds, scale, 119, 25, 108, 12)
        batch.FillRectangle(meterBounds, MeterTrack)
        If maxAP > 0 Then
            ' At scale 1 the meter is 108 wide. With 60 of 100 AP, fill is CInt(64.8) = 65. Min
            ' clamps the fill when AP exceeds the maximum.
            Dim fillWidth = Math.Min(meterBounds.Width, CInt(meterBounds.Width * (ap / maxAP)))
            Dim spendWidth = fillWidth
            If Preview IsNot Nothing AndAlso Preview.Succeeded Then
                ' With a preview leaving 20 AP, spend is 22. Then pixels 0 to 22 show what remains
                ' in ink, and pixels 22 to 65 show the order's cost in SpendColor.
                spendWidth = Math.Min(fillWidth, CInt(meterBounds.Width * (Preview.RemainingAP / maxAP)))
                ' A "~" marks an estimated cost with a non-empty path. The label moves left to x
                ' 64 when the recharge text already occupies x 119.
                DrawLine(batch, bounds, scale, 4, $"−{If(Preview.IsEstimated AndAlso Preview.Path.Count > 0, "~", "")}{Preview.APCost} AP", 12, SpendColor, If(hasRecharge, 64, 119))
            End If
            If spendWidth > 0 Then batch.FillRectangle(New Rectangle(meterBounds.X, meterBounds.Y, spendWidth, meterBounds.Height), ink)
            If fillWidth > spendWidth Then batch.FillRectangle(New Rectangle(meterBounds.X + spendWidth, meterBounds.Y, fillWidth - spendWidth, meterBounds.Height), SpendColor)
        End If
        ' Nine ticks at each tenth are drawn last, so they cut through both fills. Integer
        ' division places them at 10, 21, 32 and so on for a width of 108.
        For i = 1 To 9
            batch.FillRectangle(New Rectangle(meterBounds.X + i * meterBounds.Width \ 10, meterBounds.Y, 1, meterBounds.Height), PanelColor)
        Next
    End Sub

    Private Sub DrawFlags(batch As DrawingBatch, bounds As Rectangle, scale As Single)
        Dim flags = Data.VictoryFlags
        ' With no flags, this whole block, including credits and income, is skipped.
        If flags.Count = 0 Then Return

        Dim ownedFlags As Integer = 0
        Dim flagColor As Color = DetailColor
        ' The owned figure sums each owned flag's Value, not the number of flags. The big number
        ' takes the colour of the last owned flag in the list, or DetailColor if none is owned.
        For Each flag In flags
            If flag.PlayerId = Data.CurrentPlayerId Then
                ownedFlags += flag.Value
                flagColor = flag.Color
            End If
        Next

        batch.FillRectangle(PanelRect(bounds, scale, 243, 7, 1, 36), BorderColor)
        DrawLine(batch, bounds, scale, 3, "YOUR FLAGS", 12, ResultColor, 258)
        DrawLine(batch, bounds, scale, 1, $"{Data.FlagsToWin} TO WIN", 11, DetailColor, 337)
        DrawLine(batch, bounds, scale, 16, $"{ownedFlags}/{Data.TotalFlags}", 25, flagColor, 258)
        ' The per-turn income sits beside the credit balance.
        DrawLine(batch, bounds, scale, 3, $"CREDITS   {Data.Credits}", 14, TurnColor, 463)
        DrawLine(batch, bounds, scale, 24, $"+{Data.Income} cr / turn", 13, ResultColor, 463)
        ' Spacing is capped at 24 and shrinks to fit 115 units. Four flags sit 24 apart; ten flags
        ' sit 11.5 apart, with bars CInt(11.5) - 5 = 7 wide.
        Dim flagSpacing As Double = Math.Min(24.0, 115.0 / flags.Count)
        For i = 0 To flags.Count - 1
            Dim flag = flags(i)
            Dim flagX = 337 + CInt(i * flagSpacing)
            Dim barWidth = Math.Max(1, CInt(flagSpacing) - 5)
            ' Each flag is a pole 2 wide, an 11-tall pennant, and below it a 3-tall strip at two
            ' thirds of the pennant width.
            batch.FillRectangle(PanelRect(bounds, scale, flagX, 19, 2, 23), DetailColor)
            batch.FillRectangle(PanelRect(bounds, scale, flagX + 2, 20, barWidth, 11), flag.Color)
            batch.FillRectangle(PanelRect(bounds, scale, flagX + 2, 31, Math.Max(1, barWidth * 2 \ 3), 3), flag.Color)
        Next
    End Sub

    ''' <summary>
    ''' Maps panel units to pixels inside bounds. Width and height are at least one pixel, so thin
    ''' rules survive small scales.
    ''' </summary>
    Private Shared Function PanelRect(bounds As Rectangle, scale As Single, x As Integer, y As Integer, width As Integer, height As Integer) As Rectangle
        Return New Rectangle(
            bounds.X + CInt(x * scale), bounds.Y + CInt(y * scale),
            Math.Max(1, CInt(width * scale)), Math.Max(1, CInt(height * scale)))
    End Function

    ''' <summary>
    ''' The font scales with the panel but never drops below 1; null or empty text draws nothing.
    ''' </summary>
    Private Shared Sub DrawLine(batch As DrawingBatch, bounds As Rectangle, scale As Single, y As Integer, line As String, fontSize As Integer, ink As Color, Optional x As Integer = 12)
        If Not String.IsNullOrEmpty(line) Then batch.DrawText(line, New Point(bounds.X + CInt(x * scale), bounds.Y + CInt(y * scale)), "Segoe UI", Math.Max(1.0F, fontSize * scale), ink)
    End Sub
End Class
