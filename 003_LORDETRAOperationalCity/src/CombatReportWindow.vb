' Replays one combat report as an animated stage, with a two-column roll ledger beside it. The
' constructor lays out fighters for both rosters and turns each resolved roll into a timed shot
' and a ledger line. Advance moves the replay clock and plays a sound when a shot's start time is
' crossed. BuildDrawCommands runs every frame. It maps logical stage units to pixels, draws
' ground, fighters (storing their positions), then shots that aim at those positions. It then
' re-maps coordinates for the ledger pane. Wheel input scrolls the ledger, and dismissal waits
' until both replay and map playback have finished.
Imports System.Drawing
Imports LORDETRA.Core
Imports LORDETRA.Terrain

''' <summary>
''' Full-screen combat report. The stage replays the individuals of both sides
''' firing at each other, with hits and casualties. The ledger lists the
''' resolved die rolls of the attack and of the return fire.
''' </summary>
Friend NotInheritable Class CombatReportWindow
    Inherits OrderPopupWindow

    Private Shared ReadOnly paper As Color = Color.FromArgb(246, 239, 215)
    Private Shared ReadOnly muted As Color = Color.FromArgb(182, 202, 200)
    Private Shared ReadOnly gold As Color = Color.FromArgb(255, 210, 115)
    Private Shared ReadOnly ink As Color = Color.FromArgb(25, 39, 46)
    ''' <summary>
    ''' Colours of the report's attacking and defending sides, fixed once from the first roll so
    ''' they stay the same whichever side fired that roll.
    ''' </summary>
    Private ReadOnly attackerColor As Color
    Private ReadOnly defenderColor As Color
    ''' <summary>
    ''' Replay length in seconds: one second past the latest shot start, or 1.0 when there are
    ''' no rolls.
    ''' </summary>
    Private ReadOnly replayEnd As Double
    Private ReadOnly report As UiCombatReport
    Private ReadOnly sounds As SoundEffectsPlayer
    Private ReadOnly daylight As DayPhase
    ''' <summary>
    ''' Only figures that carry a leader portrait; the banners draw these.
    ''' </summary>
    Private ReadOnly attackingLeaders As CombatFigure()
    Private ReadOnly defendingLeaders As CombatFigure()
    Private Const extraBannerHeight As Integer = 40
    Private ReadOnly view As PlayerView
    ''' <summary>
    ''' Distinct carrier units whose fighters stand on this side, for the "Aboard" caption.
    ''' </summary>
    Private ReadOnly attackingCargo As PlayerUnitView()
    Private ReadOnly defendingCargo As PlayerUnitView()

    ''' <summary>
    ''' One drawn figure. Riders are linked to their mount through Mount/Rider, and only mounts
    ''' and foot figures are placed in the troops list.
    ''' </summary>
    Private Class Fighter
        Public IndividualId As Integer
        Public Art As Integer
        Public Size As Integer
        ''' <summary>
        ''' Foot is the logical y of the figure's baseline, and X is its logical centre.
        ''' </summary>
        Public Foot As Integer
        Public X As Integer
        ''' <summary>
        ''' +1 for the attacking side on the left, -1 for the defending side on the right; it
        ''' sets facing and the direction of lunge and recoil.
        ''' </summary>
        Public Sign As Integer
        Public Label As String
        Public Mount, Rider As Fighter
        Public Carrier As PlayerUnitView
        Public Entrenched As Boolean
        ''' <summary>
        ''' Start times of this figure's shots, in seconds, in the order they were queued; a
        ''' rider's shots are also copied to its mount.
        ''' </summary>
        Public Fires As New List(Of Double)
        ''' <summary>
        ''' Time this figure becomes a loss; -1 means it is never hit.
        ''' </summary>
        Public HitTime As Double = -1
        ''' <summary>
        ''' Logical rectangle from the last DrawFighter call; DrawShot reads it, so fighters
        ''' must be drawn before shots.
        ''' </summary>
        Public SavedPosition As Rectangle
    End Class

    Private Class Shot
        Public Attacker, Target As Fighter
        Public StartTime As Double
        Public Hit As Boolean
        Public IsBoulder As Boolean
    End Class

    ''' <summary>
    ''' One ledger entry; Top and Height are in logical ledger units, and each line starts where
    ''' the previous one ended.
    ''' </summary>
    Private Class RollLine
        Public Names As String
        Public Roll As CombatRollView
        Public Modifiers As List(Of String)
        Public Top, Height As Integer
    End Class

    Private ReadOnly troops As New List(Of Fighter)
    Private ReadOnly exchanges As New List(Of Shot)
    Private ReadOnly outgoing As New List(Of RollLine)
    Private ReadOnly returning As New List(Of RollLine)
    ''' <summary>
    ''' Returns a frame count for a sprite id; the second argument is passed as 4 here.
    ''' </summary>
    Private ReadOnly frames As Func(Of Integer, Integer, Integer)
    Private Const RowHeight As Integer = 22
    ''' <summary>
    ''' Visible ledger height in logical units, recomputed on every draw; 220 applies only
    ''' before the first draw.
    ''' </summary>
    Private ledgerHeight As Integer = 220
    ''' <summary>
    ''' Stage drawing uses equal horizontal and vertical scales, while the ledger pane uses its
    ''' own horizontal scale; Box reads both.
    ''' </summary>
    Private horizontalScale As Single
    ''' <summary>
    ''' Null until the first wheel event; after that it replaces the automatic scroll for good.
    ''' </summary>
    Private manualScroll As Double?
    Friend Property MapPlaybackComplete As Boolean
    Private seconds As Double
    Private scale As Single
    Private origin As Point

    Public Sub New(report As UiCombatReport,
                   frameCount As Func(Of Integer, Integer, Integer),
                   Optional daylight As DayPhase = DayPhase.Noon,
                   Optional sounds As SoundEffectsPlayer = Nothing,
                   Optional view As PlayerView = Nothing)
        Me.report = report
        Me.daylight = daylight
        Me.sounds = sounds
        Dim first = report.Rolls.FirstOrDefault
        ' When the first roll is return fire, its attack and defence colours belong to the
        ' opposite sides, so they are swapped here.
        attackerColor = If(first Is Nothing, muted,
                           If(first.ReturnFire, first.DefenceColor, first.AttackColor))
        defenderColor = If(first Is Nothing, muted,
                           If(first.ReturnFire, first.AttackColor, first.DefenceColor))
        attackingLeaders = report.Attackers.
            Where(Function(f) f.LeaderPortraitId.HasValue).ToArray
        defendingLeaders = report.Defenders.
            Where(Function(f) f.LeaderPortraitId.HasValue).ToArray
        Me.view = view
        Me.frames = frameCount
        ' Arrange fills troops and returns lookups keyed by (unit id, individual id); the
        ' cargo arrays below depend on troops already being filled.
        Dim left = Arrange(report.Attackers, True)
        Dim right = Arrange(report.Defenders, False)
        attackingCargo = troops.Where(
            Function(f) f.Sign > 0 AndAlso f.Carrier IsNot Nothing).
            Select(Function(f) f.Carrier).Distinct.ToArray
        defendingCargo = troops.Where(
            Function(f) f.Sign < 0 AndAlso f.Carrier IsNot Nothing).
            Select(Function(f) f.Carrier).Distinct.ToArray
        ' Counts how many shots each shooter has queued so far, so its later shots are spaced
        ' out.
        Dim queues As New Dictionary(Of Fighter, Integer)
        For Each r In report.Rolls
            Dim shooters = If(r.ReturnFire, right, left)
            Dim defenders = If(r.ReturnFire, left, right)
            Dim shooter As Fighter = Nothing
            ' Every roll's target must be in the opposing lookup, or the indexer throws; a
            ' missing shooter is allowed and becomes "?".
            Dim target = defenders(
                (r.TargetUnitId, r.TargetId))
            shooters.TryGetValue((r.ShooterUnitId, r.ShooterId), shooter)
            ' Return fire starts later than the attack, so the two volleys animate in
            ' sequence.
            Dim time = If(r.ReturnFire, 0.82, 0.49)
            If shooter IsNot Nothing Then
                Dim count As Integer
                queues.TryGetValue(shooter, count)
                ' Shots are staggered by position and queued 0.64 s apart. For example, an
                ' attacker at X 250 and Foot 290 gets (540 Mod 8) × 0.042 = 0.168, so its
                ' first shot is at 0.658 s and its second at 1.298 s.
                time += ((shooter.X + shooter.Foot) Mod 8) * 0.042 + count * 0.64
                queues(shooter) = count + 1
                shooter.Fires.Add(time)
                ' A rider's fire also animates its mount, because the mount is the figure that
                ' is actually drawn.
                If shooter.Mount IsNot Nothing Then shooter.Mount.Fires.Add(time)
            End If
            exchanges.Add(New Shot With {
                .Attacker = shooter, .Target = target, .StartTime = time,
                .Hit = r.Hit, .IsBoulder = r.IsBoulder})
            ' The loss lands as the projectile arrives: 0.33 s after the shot for bolts, 0.60
            ' s for boulders, matching the impact timing in Advance and DrawShot.
            If r.NewLoss Then target.HitTime = time + If(r.IsBoulder, 0.60, 0.33)
            Dim no = If(r.ReturnFire, returning, outgoing)
            Dim names = $"{If(shooter Is Nothing, "?", shooter.Label)} › {target.Label}"
            Dim modifiers = ModifierLines(r)
            ' A target with a rider is a mount; if the rider itself is never recorded as hit,
            ' the mount's loss takes the rider with it, and the ledger notes this.
            If r.NewLoss AndAlso target.Rider IsNot Nothing AndAlso target.Rider.HitTime < 0 Then
                modifiers.Add($"{target.Rider.Label} is crushed under her mount.")
            End If
            ' Top is computed before the add, so each line sits directly below the previous
            ' one; each modifier note adds 20 units of height.
            no.Add(New RollLine With {
                .Names = names, .Roll = r, .Modifiers = modifiers,
                .Top = LedgerLength(no),
                .Height = RowHeight + modifiers.Count * 20})
        Next
        replayEnd = (exchanges.Select(Function(v) v.StartTime)).DefaultIfEmpty().Max + 1.0
        ' Figures with smaller baselines (back rows) are drawn first so that nearer rows
        ' overlap them.
        troops.Sort(Function(a, b) a.Foot.CompareTo(b.Foot))
    End Sub

    ''' <summary>
    ''' Places a roster's figures in a grid on one half of the logical 1000-wide stage. Figures
    ''' with a MountId are riders and are added afterwards on top of their mounts.
    ''' </summary>
    Private Function Arrange(roster As IReadOnlyList(Of CombatFigure),
                             left As Boolean) As Dictionary(Of (Integer, Integer), Fighter)
        Dim positions As New Dictionary(Of (Integer, Integer), Fighter)
        If roster.Count = 0 Then Return positions
        Dim foot = roster.Where(Function(m) Not m.MountId.HasValue).ToArray
        ' Row count grows with the square root of the figure count. For example, 10 figures
        ' give ceil(sqrt(3.57)) = 2 rows of 5.
        Dim rows = Math.Max(1, CInt(Math.Ceiling(Math.Sqrt(foot.Length / 2.8))))
        Dim perRow = CInt(Math.Ceiling(foot.Length / CDbl(rows)))
        ' Sprites shrink to fit 420 units across and 207 down, with a cap of 160. For 2 rows
        ' of 5 this gives min(160, 84, 103) = 84.
        Dim spriteSize = Math.Min(160, Math.Min(420 \ perRow, 207 \ rows))
        For i = 0 To foot.Length - 1
            Dim figure = foot(i)
            Dim row = i \ perRow
            Dim column = i Mod perRow
            Dim inRow = Math.Min(perRow, foot.Length - row * perRow)
            ' Centres the figures of each row, including a shorter last row, around x 250
            ' (left) or 750 (right). For 5 at size 84, the spacing is min(89, 83) = 83, so
            ' column 0 sits 166 units off centre.
            Dim offset = (column + 0.5 - inRow / 2.0) *
                Math.Min(spriteSize + 5, 415 / perRow)
            Dim cx = CInt(If(left, 250 + offset, 750 - offset))
            Dim minimum = 104 + spriteSize
            ' A single row stands at 290. Otherwise rows spread from 104 + size down to 311;
            ' with size 84 and 2 rows, the baselines are 188 and 311.
            Dim baseline = If(rows = 1, 290, minimum + row * (311 - minimum) \ (rows - 1))
            Dim entry As New Fighter With {
                .IndividualId = figure.IndividualId,
                .Art = figure.SpriteSet,
                .Size = If(figure.SpriteSet = 16, spriteSize * 2, spriteSize),
                .Foot = baseline, .X = cx, .Sign = If(left, 1, -1),
                .Label = $"{If(left, "A", "D")}{i + 1}",
                .Entrenched = figure.Entrenched}
            ' A carrier is kept only when a view was supplied and the unit has a cargo sprite
            ' set.
            Dim carrier = view?.GetUnit(figure.UnitId)
            If carrier IsNot Nothing AndAlso carrier.CargoSpriteSet.HasValue Then
                entry.Carrier = carrier
            End If
            troops.Add(entry)
            positions.Add((figure.UnitId, figure.IndividualId), entry)
        Next
        For Each rider In roster.Where(Function(m) m.MountId.HasValue)
            ' A rider's mount must already be placed from the foot pass; the lookup throws
            ' otherwise. The rider shares the mount's position and side.
            Dim ride = positions((rider.UnitId, rider.MountId.Value))
            Dim entry As New Fighter With {
                .Mount = ride, .Art = rider.SpriteSet,
                .IndividualId = rider.IndividualId,
                .Sign = ride.Sign, .Foot = ride.Foot,
                .X = ride.X, .Label = rider.LeaderName}
            ride.Rider = entry
            positions.Add((rider.UnitId, rider.IndividualId), entry)
        Next
        Return positions
    End Function

    ''' <summary>
    ''' Sets the stage mapping so that 1000 logical units fill 44% of the width and 326 units
    ''' fill the height below the header, whichever is tighter.
    ''' </summary>
    Protected Overrides Sub LayoutSubParts()
        Dim header = Math.Max(19, Math.Min(27, Bounds.Height \ 10))
        scale = Math.Min(Bounds.Width * 0.44F / 1000!,
                         Math.Max(1, Bounds.Height - header - 24) / 326.0F)
        horizontalScale = scale
        origin = New Point(Bounds.Left,
                           Bounds.Top + header - CInt(7 * scale))
    End Sub

    ''' <summary>
    ''' Maps a logical rectangle to pixels. Width and height are taken as differences of rounded
    ''' edges, so adjacent boxes meet without gaps; each is at least 1 pixel.
    ''' </summary>
    Private Function Box(x As Double, y As Double,
                         w As Double, h As Double) As Rectangle
        Return New Rectangle(origin.X + CInt(x * horizontalScale),
                             origin.Y + CInt(y * scale),
                             Math.Max(1, CInt((x + w) * horizontalScale) -
                                      CInt(x * horizontalScale)),
                             Math.Max(1, CInt((y + h) * scale) - CInt(y * scale)))
    End Function

    Private Sub Label(batch As DrawingBatch, value As String,
                      x As Integer, y As Integer, emSize As Single,
                      textColor As Color,
                      Optional fontName As String = "Segoe UI")
        ' Font size follows the logical scale but is limited by 1.42 times the horizontal
        ' scale, so text stays in proportion in the narrower ledger pane.
        batch.DrawText(value, Box(x, y, 1, 1).Location, fontName,
                       Math.Max(1, emSize * Math.Min(scale,
                                                     horizontalScale * 1.42F)),
                       textColor)
    End Sub

    ''' <summary>
    ''' Explains the modifiers behind a roll: forest hexes divide the base
    ''' attack by 2^hexes, uphill fire halves it again, and entrenchment
    ''' doubles the target's HP.
    ''' </summary>
    Private Shared Function ModifierLines(roll As CombatRollView) _
        As List(Of String)
        Dim lines As New List(Of String)(2)
        If roll.ForestHexes > 0 Then
            ' For example, base attack 8 with 2 forest hexes reads "8 ÷ 4 = 2 ATK".
            lines.Add(
                $"Forest ({roll.ForestHexes})   {roll.BaseAttack} " &
                $"÷ {2.0 ^ roll.ForestHexes:0} = " &
                $"{roll.BaseAttack / 2.0 ^ roll.ForestHexes:0.##} ATK")
        ElseIf roll.ForestMelee Then
            lines.Add(
                $"Forest melee   {roll.BaseAttack} × 1 = " &
                $"{roll.EffectiveAttack:0.##} ATK")
        End If
        If roll.UphillFire Then
            ' The left side repeats the forest-divided value, which is the plain base when
            ' there are no forest hexes; the result shown is the roll's own EffectiveAttack.
            lines.Add(
                $"Uphill fire   " &
                $"{roll.BaseAttack / 2.0 ^ roll.ForestHexes:0.##} ÷ 2 = " &
                $"{roll.EffectiveAttack:0.##} ATK")
        End If
        If roll.Entrenched Then
            lines.Add(
                $"Entrenched   {roll.TargetHP} × 2 = {roll.EffectiveHP} HP")
        End If
        Return lines
    End Function

    ''' <summary>
    ''' Advances the replay clock. Sounds come only from events that fall in the interval
    ''' (previous, seconds], and each kind plays at most once per call, however many shots
    ''' coincide.
    ''' </summary>
    Public Overrides Sub Advance(delta As Double)
        Dim previous = seconds
        seconds += delta
        If sounds Is Nothing OrElse previous >= replayEnd Then Return
        Dim infantry, artillery, boulder, machine As Boolean
        For Each exchange In exchanges
            If exchange.IsBoulder Then
                ' Boulder impacts are checked before the attacker filter below, so an impact
                ' sounds even when the shooter is unknown.
                Dim impact = exchange.StartTime + 0.60
                If previous < impact AndAlso seconds >= impact Then boulder = True
            End If
            If exchange.StartTime <= previous OrElse
               exchange.StartTime > seconds OrElse
               exchange.Attacker Is Nothing Then Continue For
            If UnitArt.CarriesRifle(exchange.Attacker.Art) Then infantry = True
            If UnitArt.IsMachine(exchange.Attacker.Art) Then machine = True
            ' Sprite set 12 and any boulder both count as artillery fire.
            If exchange.Attacker.Art = 12 OrElse exchange.IsBoulder Then
                artillery = True
            End If
        Next
        If machine Then sounds.Play(ActionSound.Servo)
        If artillery Then sounds.Play(ActionSound.Firework)
        If infantry Then sounds.Play(ActionSound.Rifle)
        If boulder Then sounds.Play(ActionSound.BoulderImpact)
    End Sub

    Public Overrides Function ShouldDismiss(input As InputEvent) As Boolean
        If input.Kind = InputEventKind.None Then Return False
        If input.Kind = InputEventKind.MouseWheel Then
            ' The scroll limit comes from the longer of the two ledgers, since both columns
            ' share one offset.
            Dim maximum = Math.Max(LedgerLength(outgoing),
                                   LedgerLength(returning)) - ledgerHeight
            Dim limit = Math.Max(0, maximum)
            Dim current = Math.Min(limit, LedgerOffset())
            ' One wheel notch (120) moves 66 logical units, which is three 22-unit rows.
            ' Scrolling up lowers the offset, and the result is clamped to [0, limit].
            manualScroll = Math.Max(0,
                Math.Min(limit, current - input.WheelDelta / 120 * 22 * 3))
            Return False
        End If
        ' A click dismisses only when the base class agrees, map playback is complete and the
        ' replay has reached its end.
        Return MyBase.ShouldDismiss(input) AndAlso MapPlaybackComplete AndAlso
               seconds >= replayEnd
    End Function

    Public Overrides Sub BuildDrawCommands(batch As DrawingBatch)
        If Bounds.Width <= 1 OrElse Bounds.Height <= 1 Then Return
        ' Called every frame because the end of this method overwrites scale and origin for
        ' the ledger pane.
        LayoutSubParts()
        batch.FillRectangle(Bounds, ink)
        Dim titleSize = Math.Max(11, Math.Min(18, Bounds.Height \ 16))
        batch.DrawText(If(report.IsIntercept, "INTERCEPT FIRE", "COMBAT REPORT"),
                       New Point(Bounds.Left + 8, Bounds.Top + 2),
                       "Segoe UI", titleSize, gold)

        Dim stage = Box(10, 85, 980, 248)
        batch.PushClip(stage)
        ' The daylight tint applies to ground and fighters only; it is cleared before shots
        ' are drawn.
        batch.SetSpriteTint(DaylightArt.Tint(daylight))
        DrawGround(batch, report.AttackerGround, True, stage)
        DrawGround(batch, report.DefenderGround, False, stage)
        ' The trees in the middle appear only when neither side is at sea and at least one
        ' roll passed through forest hexes.
        If report.AttackerGround.Terrain <> TerrainKind.Sea AndAlso
           report.DefenderGround.Terrain <> TerrainKind.Sea AndAlso
           report.Rolls.Any(Function(r) r.ForestHexes > 0) Then
            batch.DrawSprite(TerrainArt.TreeSprite(0), Box(448, 124, 62, 92))
            batch.DrawSprite(TerrainArt.PlantSprite(PlantKind.Tree, 0),
                             Box(492, 165, 39, 56))
        End If

        ' After the replay ends, the scene freezes at its final state.
        Dim phase = Math.Min(seconds, replayEnd)
        ' Fighters must be drawn before shots, because DrawShot reads each fighter's
        ' SavedPosition.
        For Each trooper In troops
            DrawFighter(batch, trooper, phase)
        Next

        batch.SetSpriteTint(Color.Empty)
        For Each exchange In exchanges
            DrawShot(batch, exchange, phase)
        Next

        DrawGroundCaption(batch, report.AttackerGround, True)
        DrawGroundCaption(batch, report.DefenderGround, False)
        DrawCargoCaption(batch, True)
        DrawCargoCaption(batch, False)
        If report.Attackers.Count = 0 Then
            Label(batch, "Firing position unknown", 100, 175, 20, paper)
        End If
        batch.PopClip()

        DrawBanner(batch, True, report.AttackerName,
                   report.Attackers.Count, report.AttackerLosses)
        DrawBanner(batch, False, report.DefenderName,
                   report.Defenders.Count, report.DefenderLosses)

        ' The ledger pane begins just to the right of the stage's 1000 logical units.
        Dim seam = origin.X + CInt(1000 * scale) + 3
        Dim textSize = Math.Min(14, Math.Max(10, Bounds.Width \ 95))
        Dim prompt = If(MapPlaybackComplete AndAlso seconds >= replayEnd,
                        "Wheel to review rolls   •   Click to continue",
                        "Wheel to review rolls")
        batch.DrawText(prompt, New Point(Bounds.Left + 8, Bounds.Bottom - CInt(textSize * 1.6)),
                       "Segoe UI", textSize, muted)
        batch.FillRectangle(New Rectangle(seam, Bounds.Y + 5, 1,
                                          Math.Max(1, Bounds.Height - 10)),
                            Color.FromArgb(71, 90, 95))
        ' From here on, Box and Label map into the ledger pane. Its origin is 342 scaled units
        ' above the top, so ledger rows placed from y 351 onwards appear near the top of the
        ' window.
        horizontalScale = (Bounds.Right - seam) / 1000.0F
        scale = Math.Min(1.08F, Bounds.Height / 244.0F)
        origin = New Point(seam, Bounds.Top - CInt(342 * scale))
        ' Visible ledger height in logical units: the window height minus room for the titles
        ' and column headings.
        ledgerHeight = Math.Max(RowHeight, CInt(Bounds.Height / scale) - 62)
        DrawLedger(batch, outgoing, 18, "ATTACK", attackerColor)
        DrawLedger(batch, returning, 510, "RETURN FIRE", defenderColor)
    End Sub

    Private Sub DrawCargoCaption(batch As DrawingBatch, left As Boolean)
        Dim cargo = If(left, attackingCargo, defendingCargo)
        If cargo.Length = 0 Then Return
        Dim text = "Aboard   " &
                   String.Join(", ", cargo.Select(Function(u) u.CargoName))
        ' The icon uses the first carrier's sprite set only. The text size assumes about 0.56
        ' em per character so that the names fit the strip.
        Dim strip = Box(If(left, 16, 505), 113, 472, 28)
        batch.FillRectangle(strip, Color.FromArgb(217, 27, 41, 47))
        Dim iconBox = New Rectangle(strip.X, strip.Y, strip.Height, strip.Height)
        batch.DrawSprite(76 + cargo(0).CargoSpriteSet.Value, iconBox)
        Dim labelSize = Math.Min(13.0!,
            Math.Min(strip.Height * 0.76!,
                     CSng((strip.Width - iconBox.Width - 3) / (0.56 * text.Length))))
        batch.DrawText(text, New Point(iconBox.Right + 3, iconBox.Top), "Segoe UI",
                       Math.Max(1.0!, labelSize), gold)
    End Sub

    Private Sub DrawGround(batch As DrawingBatch, ground As CombatGround,
                           left As Boolean, stage As Rectangle)
        ' The landscape is drawn across the whole stage but clipped to one half, so each side
        ' shows its own terrain and the two halves stay aligned.
        Dim half = Box(If(left, 10, 500), 85, 490, 248)
        batch.PushClip(half)
        OrderPopupWindow.DrawLandscape(batch, ground.Terrain, stage)
        If ground.Site <> FlagSite.Field Then
            Dim b = Box(If(left, 27, 783), 103, 190, 151)
            ' The building is drawn twice into the same box, first with the last argument
            ' False and then with True.
            batch.DrawSprite(HexMapView.BuildingArt(
                ground.Site, ground.Village,
                ground.OwnerFactionId, False), b)
            batch.DrawSprite(HexMapView.BuildingArt(
                ground.Site, ground.Village,
                ground.OwnerFactionId, True), b)
        End If
        batch.PopClip()
    End Sub

    Private Sub DrawGroundCaption(batch As DrawingBatch, ground As CombatGround,
                                  left As Boolean)
        ' Road ground gets no caption.
        If ground.Terrain = TerrainKind.Road Then Return
        Dim text = TerrainArt.DisplayName(ground.Terrain)
        If ground.Site = FlagSite.SupplyBase Then text &= "  /  Supply base"
        If ground.Site = FlagSite.Village Then
            text &= $"  /  {If(ground.Village <> VillageIdentity.Unnamed, ground.Village.ToString(), "Village")}"
        End If
        ' The width is estimated at 9 units per monospace character; the right-hand caption is
        ' aligned to end at 983.
        Dim w = 16 + text.Length * 9
        Dim x = If(left, 17, 983 - w)
        batch.FillRectangle(Box(x, 90, w, 20), Color.FromArgb(216, 24, 38, 43))
        Label(batch, text, x + 7, 90, 14, paper, "Consolas")
    End Sub

    Private Sub DrawBanner(batch As DrawingBatch, left As Boolean,
                           title As String, count As Integer, losses As Integer)
        Dim x = If(left, 10, 502)
        Dim sideColor = If(left, attackerColor, defenderColor)
        Dim y = 7
        batch.FillRectangle(Box(x, y, 488, 78), Color.FromArgb(44, 60, 66))
        batch.FillRectangle(Box(If(left, x, x + 483), y, 5, 78), sideColor)
        Dim leaders = If(left, attackingLeaders, defendingLeaders)
        Dim textX = x + 13
        If leaders.Length > 0 Then
            ' Portraits shrink to share 280 units, with at most 68 each. For example, 5
            ' leaders get a pitch of 56 and icons of 52.
            Dim pitch = Math.Min(68, 280 \ leaders.Length)
            Dim iconSize = Math.Max(1, pitch - 4)
            For index = 0 To leaders.Length - 1
                Dim portraitX = If(left, x + 9 + index * pitch,
                                   x + 479 - iconSize - index * pitch)
                GameplayPanelPart.DrawNamedPortrait(batch,
                    Box(portraitX, y + (78 - iconSize) \ 2, iconSize, iconSize),
                    leaders(index).LeaderPortraitId.Value,
                    leaders(index).LeaderName, 0)
            Next
            ' Attacker portraits run from the left and push the text right. Defender portraits
            ' run in from the right edge and shorten the text box instead.
            If left Then textX += leaders.Length * pitch
        End If
        Dim detail = $"{count} engaged   ·   {losses} lost"
        Dim textRight = x + 481 -
                If(left OrElse leaders.Length = 0, 0, leaders.Length * Math.Min(68, 280 \ leaders.Length))
        Dim textBox = Box(textX, y + 1, Math.Max(1, textRight - textX), 76)
        ' Both text sizes are fitted to the text box width using a per-character estimate, and
        ' capped at 17 and 13.
        Dim titleSize = Math.Min(17,
            Math.Min(textBox.Height * 0.42F,
                CSng(textBox.Width / (0.57 * Math.Max(1, title.Length)))))
        Dim detailSize = Math.Min(13,
            Math.Min(textBox.Height * 0.34F,
                CSng(textBox.Width / (0.55 * detail.Length))))
        batch.PushClip(textBox)
        batch.DrawText(title, New Point(textBox.X, textBox.Y),
                       "Segoe UI", Math.Max(1.0!, titleSize), paper)
        If count > 0 Then
            batch.DrawText(detail,
                           New Point(textBox.X,
                                     textBox.Y + textBox.Height \ 2),
                           "Segoe UI", Math.Max(1.0!, detailSize), sideColor)
        End If
        batch.PopClip()
    End Sub

    ''' <summary>
    ''' Draws one figure at replay time phase and stores its logical rectangle for DrawShot. It
    ''' chooses the pose from the fire windows, the death state from HitTime, and the art from
    ''' whether a rider is still seated.
    ''' </summary>
    Private Sub DrawFighter(batch As DrawingBatch, f As Fighter, phase As Double)
        Dim fireTime As Double = -1
        For Each time In f.Fires
            ' Each shot animates from 0.19 s before to 0.39 s after its time, a 0.58 s window.
            ' If windows overlap, the later one wins.
            If phase >= time - 0.19 AndAlso phase < time + 0.39 Then
                fireTime = phase - time
            End If
        Next
        Dim struck = f.HitTime >= 0 AndAlso phase >= f.HitTime
        ' A struck figure falls only once 0.44 s have passed since the hit and its last queued
        ' shot has finished animating; with no shots the second term is 0.39.
        Dim slain = struck AndAlso phase >= Math.Max(f.HitTime + 0.44,
                                                     f.Fires.LastOrDefault + 0.39)
        Dim art = f.Art
        If f.Rider IsNot Nothing Then
            ' While the rider lives, the mount is drawn with the rider's art. This lasts until
            ' 0.3 s after the rider is hit or its last shot ends, whichever is later.
            If f.Rider.HitTime < 0 OrElse
               phase < Math.Max(f.Rider.HitTime + 0.3,
                                f.Rider.Fires.LastOrDefault + 0.39) Then
                art = f.Rider.Art
            End If
        End If
        Dim pose = If(fireTime >= -0.19, UnitSpriteAnimation.Attack,
                      UnitSpriteAnimation.Idle)
        Dim frameCount = Math.Max(1, frames(
            UnitArt.GetSpriteId(art, pose, 0), 4))
        ' The attack frames span the 0.58 s window. For example, with 4 frames and fireTime
        ' 0.1, (0.29 / 0.58) × 4 = 2 gives frame 2. Idle frames cycle at 5 per second, offset
        ' by X.
        Dim frame = If(fireTime >= -0.19,
                       Math.Min(frameCount - 1, CInt(Math.Floor(
                                (fireTime + 0.19) / 0.58 * frameCount))),
                       CInt(Math.Floor(phase * 5 + f.X)) Mod frameCount)
        Dim baseSpriteSet = UnitArt.BaseSpriteSetId(f.Art)
        Dim recoil As Double = 0
        Dim hop As Double = 0
        If fireTime >= -0.19 Then
            ' A half-sine envelope peaks in the middle of the fire window.
            Dim envelope = Math.Sin((fireTime + 0.19) / 0.58 * Math.PI)
            Dim machine As Boolean =
                baseSpriteSet = 0 OrElse UnitArt.IsMachine(f.Art)
            ' Positive recoil moves toward the enemy because it is multiplied by Sign. Most
            ' figures lunge 22 units forward, while machines and base sprite set 0 shift 5
            ' units back.
            recoil = If(machine, -5, 22) * envelope
            hop = If(machine, 1.5, 10) * envelope
        ElseIf Not slain Then
            hop = If(baseSpriteSet = 3, 8.0, 1.6) *
                  (1 + Math.Sin(phase * 6 + f.X))
        End If
        If struck AndAlso Not slain Then
            ' A hit pushes the figure 12 units back, easing to zero over 0.35 s.
            recoil -= Math.Max(0, 1 - (phase - f.HitTime) / 0.35) * 12
        End If
        Dim baseline = f.Foot
        Dim artInset = If(f.Art = 16, 5 * f.Size \ 48, 0)
        f.SavedPosition = New Rectangle(f.X + CInt(f.Sign * recoil) - f.Size \ 2,
                                        baseline - f.Size + artInset - CInt(hop),
                                        f.Size, f.Size)
        If f.Rider IsNot Nothing Then f.Rider.SavedPosition = f.SavedPosition
        ' On river ground, figures other than base sprite set 3 stand lowered by 43% of their
        ' height. They are clipped at the baseline so the lower part is hidden.
        Dim ford = TerrainArt.IsRiver(If(f.Sign > 0,
            report.AttackerGround.Terrain,
            report.DefenderGround.Terrain)) AndAlso
                   baseSpriteSet <> 3
        Dim spriteBounds = f.SavedPosition
        If ford AndAlso Not slain Then spriteBounds.Offset(0, CInt(spriteBounds.Height * 0.43))
        Dim drawBounds = Box(spriteBounds.X, spriteBounds.Y,
                             spriteBounds.Width, spriteBounds.Height)
        If slain Then
            CombatEffects.DrawBloodPool(batch, Box(f.X - f.Size \ 2, baseline -
                f.Size, f.Size, f.Size), f.Sign < 0, UnitArt.IsMachine(f.Art))
        Else
            batch.FillRectangle(Box(f.X - f.Size * 0.23, baseline - 2,
                                    f.Size * 0.46, 3), Color.FromArgb(130, 35, 49, 40))
            ' The clip's bottom is the baseline converted to pixels.
            If ford Then batch.PushClip(Rectangle.FromLTRB(
                    drawBounds.Left, drawBounds.Top, drawBounds.Right, Box(0, baseline, 1, 1).Top))
            batch.DrawSprite(UnitArt.GetFacingSpriteId(
                art, pose, frame, f.Sign < 0), drawBounds)
            If f.Carrier IsNot Nothing AndAlso f.Carrier.IsCargoShip Then
                Dim ship = UnitArt.GetFacingSpriteId(
                    f.Carrier.CargoSpriteSet.Value,
                    UnitSpriteAnimation.Idle, 0, f.Sign < 0)
                batch.DrawSprite(ship, UnitArt.DeckPassengerBounds(
                                 drawBounds, art, f.Sign < 0))
            End If
            If DayCycle.IsNight(daylight) Then
                DaylightArt.DrawAnimalEye(batch, drawBounds, f.Art, pose, frame,
                                          f.Sign < 0)
            End If
            If f.Entrenched Then batch.DrawSprite(198, Box(f.X - f.Size * 0.37,
                baseline - f.Size * 0.18, f.Size * 0.74, f.Size * 0.19))
            If struck Then
                CombatEffects.DrawBloodSpatter(
                    batch, drawBounds, f.IndividualId, (phase - f.HitTime) / 0.44,
                    UnitArt.IsMachine(f.Art))
            End If
            If ford Then batch.PopClip()
        End If
        ' The label plate turns red once the figure is slain.
        batch.FillRectangle(Box(f.X - 12, baseline + 1, 25, 14),
                            If(slain, Color.FromArgb(110, 48, 51),
                               Color.FromArgb(210, 30, 43, 45)))
        Label(batch, f.Label, f.X - 10, baseline, 11, paper)
    End Sub

    ''' <summary>
    ''' Draws one shot at replay time phase, using the positions stored by DrawFighter in the
    ''' same frame.
    ''' </summary>
    Private Sub DrawShot(batch As DrawingBatch, exchange As Shot, phase As Double)
        Dim progress = phase - exchange.StartTime
        Dim target = exchange.Target.SavedPosition
        If exchange.IsBoulder Then
            ' A boulder that hits lands at the target's centre, 22% up from the bottom; a miss
            ' lands near the target's far edge at ground level.
            Dim impact = Box(target.X + target.Width *
                             If(exchange.Hit, 0.5, 0.94),
                             target.Bottom - target.Height *
                             If(exchange.Hit, 0.22, 0.02), 1, 1).Location
            ' With no known shooter, the boulder falls from 125 scaled units above the impact
            ' point.
            Dim start = New Point(impact.X, impact.Y - CInt(125 * scale))
            If exchange.Attacker IsNot Nothing Then
                Dim shooter = exchange.Attacker.SavedPosition
                start = Box(shooter.X + shooter.Width *
                            If(exchange.Attacker.Sign > 0, 0.7, 0.3),
                            Math.Max(137, shooter.Y + shooter.Height * 0.38),
                            1, 1).Location
            End If
            ' Boulders are passed on at any progress and are not bound by the 0.68 s window
            ' below.
            CombatEffects.DrawBoulder(batch, start, impact, progress,
                                      CInt(36 * scale), CInt(58 * scale))
            Return
        End If
        ' A bolt lasts 0.68 s: 0 to 0.33 s in flight, then 0.33 to 0.68 s as a burst at the
        ' target.
        If progress < 0 OrElse progress > 0.68 Then Return
        Dim targetX = target.X + target.Width * 0.52
        Dim targetY = target.Y + target.Height * If(exchange.Hit, 0.52, 0.15)
        ' The target's opposite sign is the direction the shooter faces. For a defender target
        ' (Sign -1) it is +1, so the muzzle sits at 90% of the shooter's width.
        Dim towardDefender = -exchange.Target.Sign
        Dim mechanical = exchange.Attacker IsNot Nothing AndAlso
                         UnitArt.IsMachine(exchange.Attacker.Art)
        Dim boltColor = If(mechanical, Color.Turquoise, gold)
        ' Rifle and machine shooters show a travelling tracer, and so does an unknown shooter,
        ' which fires from the fixed point (18, 145). Other shooters show nothing until
        ' impact.
        Dim rifleAttacker = mechanical OrElse exchange.Attacker Is Nothing OrElse
                            UnitArt.CarriesRifle(exchange.Attacker.Art)
        If progress <= 0.33 Then
            If rifleAttacker Then
                Dim x = 18.0, y = 145.0
                If exchange.Attacker IsNot Nothing Then
                    Dim shooter = exchange.Attacker.SavedPosition
                    x = shooter.X + shooter.Width *
                        If(towardDefender > 0, 0.9, 0.1)
                    y = shooter.Y + shooter.Height *
                        If(exchange.Attacker.Mount Is Nothing, 0.53, 0.3)
                End If
                Dim local = progress / 0.33
                ' The muzzle flash shows during the first 36% of the flight.
                If local < 0.36 Then
                    batch.FillRectangle(Box(x - 9, y - 2, 18, 4), boltColor)
                    batch.FillRectangle(Box(x - 2, y - 6, 4, 12), paper)
                End If
                For i = 0 To 5
                    ' Six segments trail the head by 0.012 of the flight each; the first two
                    ' are paper-coloured.
                    Dim lag = Math.Max(0.0, local - i * 0.012)
                    batch.FillRectangle(Box(x + (targetX - x) * lag,
                                            y + (targetY - y) * lag, 6, 2),
                                        If(i < 2, paper, boltColor))
                Next
                Return
            End If
        End If
        If progress >= 0.33 Then
            Dim bolt = (progress - 0.33) / 0.35
            ' Tracer shots and misses end in an eight-ray burst; a miss uses shorter, muted
            ' rays.
            If rifleAttacker OrElse Not exchange.Hit Then
                For ray = 0 To 7
                    Dim angle = ray * Math.PI / 4
                    Dim boltDistance = (3 + bolt * 27) * If(exchange.Hit, 1.0, 0.52)
                    batch.FillRectangle(Box(targetX + Math.Cos(angle) * boltDistance,
                        targetY + Math.Sin(angle) * boltDistance + bolt * bolt * 7,
                        2 + 4 * (1 - bolt), 2 + 4 * (1 - bolt)),
                        If(exchange.Hit, gold, muted))
                Next
                Return
            End If
            ' A hit by a shooter without a tracer is drawn as a 3 by 7 block of squares at the
            ' target instead.
            For column = 0 To 2
                For rank = 0 To 6
                    batch.FillRectangle(Box(targetX +
                        towardDefender * (rank * 3 - 14 + column * 5),
                        targetY - rank * 3 + bolt * 7, 4, 4),
                        If(column = 1, paper, gold))
                Next
            Next
        End If
    End Sub

    Private Function LedgerOffset() As Double
        ' Until the wheel is used, the ledger scrolls itself at 28 units per second after the
        ' first 2 s. For example, at 5 s the offset is 84.
        Return manualScroll.GetValueOrDefault(Math.Max(0, seconds - 2) * 28)
    End Function

    Private Shared Function LedgerLength(lines As List(Of RollLine)) As Integer
        ' The bottom of the last line, or 0 when there are none.
        Return If(lines.Count = 0, 0,
                  lines(lines.Count - 1).Top + lines(lines.Count - 1).Height)
    End Function

    Private Sub DrawLedger(batch As DrawingBatch, lines As List(Of RollLine),
                           x As Integer, title As String, accent As Color)
        Label(batch, $"{title}   {lines.Count}", x, 351, 17, accent)
        If lines.Count = 0 Then
            Label(batch, "No shots", x, 400, 15, muted)
            Return
        End If
        Label(batch, "INDIVIDUALS", x, 380, 11, muted)
        Label(batch, "BASE ATK", x + 100, 380, 12, muted)
        Label(batch, "ATK ROLL", x + 188, 380, 12, muted)
        Label(batch, "BASE HP", x + 285, 380, 12, muted)
        Label(batch, "HP ROLL", x + 370, 380, 12, muted)
        ' Each column clamps the shared offset to its own length, so a shorter ledger stops at
        ' its end while the other keeps scrolling.
        Dim offset = Math.Min(Math.Max(0, LedgerLength(lines) - ledgerHeight), LedgerOffset())
        batch.PushClip(Box(x, 399, 474, ledgerHeight))
        For Each line As RollLine In lines
            ' Lines are stored in increasing Top order, so the loop can skip lines above the
            ' view and stop at the first line below it.
            If line.Top + line.Height <= offset Then Continue For
            If line.Top >= offset + ledgerHeight Then Exit For
            Dim y = 400 + line.Top - CInt(offset)
            Label(batch, line.Names, x, y + 2, 12, muted, "Consolas")
            With line.Roll
                ' An unknown shooter unit (id 0) shows "?" as its base attack.
                Label(batch, If(.ShooterUnitId <> 0, .BaseAttack.ToString(), "?"),
                      x + 100, y, 15, .AttackColor, "Consolas")
                Label(batch, .AttackRoll.ToString(),
                      x + 188, y, 17, .AttackColor, "Consolas")
                Label(batch, .TargetHP.ToString(),
                      x + 285, y, 15, .DefenceColor, "Consolas")
                Label(batch, .DefenceRoll.ToString(),
                      x + 370, y, 17, .DefenceColor, "Consolas")
            End With
            Dim modifierY = y + 21
            For Each note In line.Modifiers
                batch.FillRectangle(Box(x + 2, modifierY, 468, 18),
                                    Color.FromArgb(41, 56, 57))
                batch.FillRectangle(Box(x + 2, modifierY, 3, 18), gold)
                Label(batch, note, x + 10, modifierY, 12, gold, "Consolas")
                modifierY += 20
            Next
        Next
        batch.PopClip()
    End Sub
End Class
