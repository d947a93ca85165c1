' Renders a title screen whose every frame is a pure function of an elapsed-seconds clock, plus
' the confirmation dialog shown before leaving a game. MainMenuScreenClass owns one
' MainMenuWindowClass and forwards focus through PrepareFrame to Advance, which grows Seconds and
' fires sounds and unit-card changes when the clock crosses fixed times. BuildDrawCommands then
' draws the backdrop from DrawCoast, the flock, the flyby, the dancing troupe, the shout sprites,
' the title from DrawTitle, the header and the credits strip; later items overlap earlier ones.
' Three cycles run on the same clock: the card every 10 s, the troupe every 18 s, and a flock
' phase of 8 s in every 28 s after the first 20 s.
Imports System.Drawing
Imports LORDETRA.Core

Module IslandTitleScene
    ''' <summary>
    ''' The blast sound in AdvanceBy uses the literal 0.86 rather than this constant, so both must
    ''' stay equal for the sound to land on the collision.
    ''' </summary>
    Friend Const ImpactTime As Double = 0.86

    ' Height-to-width ratios of cloud sprites 210-213.
    Private ReadOnly cloudHeights As Double() = {0.631578947368421, 0.46153846153846156, 0.4246153846153846, 0.2988235294117647}

    ''' <summary>
    ''' Draws the sky, the lights and the clouds, and aligns the coast with the
    ''' bottom edge of the area.
    ''' </summary>
    Friend Sub DrawCoast(batch As DrawingBatch, area As Rectangle, seconds As Double, moonlight As Double)
        Dim width As Integer = area.Width, height As Integer = area.Height
        ' Clamps seconds/7 to 0..1, then smoothsteps it; at 1.75 s the raw 0.25 becomes 0.25²×2.5
        ' = 0.15625.
        Dim reveal As Double = Math.Min(1.0, Math.Max(0.0, seconds / 7.0))
        reveal = reveal * reveal * (3.0 - 2.0 * reveal)
        Dim skySource As New Rectangle(area.Left, area.Top, width, CInt(height * 0.68))
        ' At full moonlight both day layers are skipped; sprite 204 is only drawn until the reveal
        ' is complete, with 205 fading in over it.
        If moonlight < 1 Then
            If reveal < 1 Then batch.DrawSprite(204, skySource)
            batch.DrawFadedSprite(205, skySource, reveal)
        End If
        batch.DrawFadedSprite(206, skySource, moonlight)

        ' The lamp keeps its 563:560 aspect.
        Dim lampSize As Integer = Math.Max(5, CInt(Math.Min(width * 0.145, height * 0.24)))
        Dim lampX As Integer = area.Left + CInt(width * 0.77)
        ' The lamp's centre rises from 52% to 24.5% of the height as the reveal completes, and
        ' moonlight pushes it 37% lower again.
        Dim lampYStart As Integer = area.Top + CInt(height * (0.52 - 0.275 * reveal + 0.37 * moonlight))
        Dim lampH As Integer = CInt(lampSize * 563 / 560.0)
        ' The blink sprite shows for 0.18 s of every 3.4 s.
        Dim blinking As Boolean = seconds Mod 3.4 < 0.18
        batch.DrawFadedSprite(If(blinking, 208, 207), New Rectangle(lampX - lampSize \ 2, lampYStart - lampH \ 2, lampSize, lampH), 1.0 - moonlight)
        Dim flareSize As Integer = Math.Max(4, CInt(lampSize * 0.6))
        Dim flareX As Integer = area.Left + CInt(width * 0.88)
        ' The flare rises from 34% to 20.5% of the height as moonlight grows, while the lamp fades
        ' out.
        Dim flareY As Integer = area.Top + CInt(height * (0.34 - 0.135 * moonlight))
        batch.DrawFadedSprite(209, New Rectangle(flareX - flareSize \ 2, flareY - flareSize \ 2, flareSize, flareSize), moonlight)

        ' Nine clouds cycle through the four sprite layers, so layers 0 to 3 get 3, 2, 2 and 2
        ' clouds.
        For c = 0 To 8
            Dim layer As Integer = c Mod 4
            ' cloudHeight becomes the rectangle's width: the smaller of the width and a 16:9 width
            ' for this height, times 4.3% to 9.4% by layer.
            Dim cloudHeight As Integer = Math.Max(5, CInt(Math.Min(width, height * 16.0 / 9.0) * (0.043 + layer * 0.017)))
            Dim cloudPixelHeight As Integer = Math.Max(2, CInt(cloudHeight * cloudHeights(layer)))
            ' Each cloud starts c×0.173 along and drifts slowly; Mod 1.14 minus 0.1 wraps x into
            ' −0.1..1.04 of the width, so clouds re-enter from just off the left. At 0 s, cloud 2
            ' sits at 0.246.
            Dim cloudX As Integer = area.Left + CInt(width * ((c * 0.173 + seconds * (0.0009 + 0.0002 * (c Mod 3))) Mod 1.14 - 0.1))
            ' c×37 Mod 26 spreads the rows over 0..25, so y lies between 9% and 34% of the height;
            ' cloud 1 gives 11, so 20%.
            Dim cloudY As Integer = area.Top + CInt(height * (0.09 + (c * 37 Mod 26) * 0.01))
            ' Cloud opacity drops from 0.58 in daylight to 0.18 at full moonlight.
            batch.DrawFadedSprite(210 + layer, New Rectangle(cloudX, cloudY, cloudHeight, cloudPixelHeight), 0.58 - 0.40 * moonlight)
        Next

        ' coastHeight is used as the sprite's width and coastWidth as its height, at a 599:2172
        ' ratio. The width is at least the area width and 1.88× the height; for 1000×610 it is
        ' 1147, giving 316, centred and set on the bottom edge.
        Dim coastHeight As Integer = Math.Max(width, CInt(height * 1.88))
        Dim coastWidth As Integer = CInt(coastHeight * 599 / 2172.0)
        batch.DrawSprite(112, New Rectangle(area.Left + (width - coastHeight) \ 2, area.Bottom - coastWidth, coastHeight, coastWidth))
        If moonlight > 0 Then
            ' The night tint's alpha scales up to 75.
            batch.FillRectangle(area, Color.FromArgb(CInt(75 * moonlight), 23, 36, 76))
        End If
    End Sub

    ''' <summary>Sprites 192 and 199 slide in and collide at ImpactTime.</summary>
    Friend Sub DrawTitle(batch As DrawingBatch, area As Rectangle, seconds As Double)
        ' All title sizes are design pixels on a 1000×610 layout, scaled to fit.
        Dim scale As Single = Math.Min(area.Width / 1000.0!, area.Height / 610.0!)
        Dim margin As Integer = area.X + CInt(area.Width * 0.055)
        Dim top As Integer = area.Y + CInt(area.Height * 0.043)
        Dim operationalWidth As Integer = CInt(493 * scale)
        Dim cityWidth As Integer = CInt(407 * scale)
        Dim operational As New Rectangle(margin - CInt(7 * scale), top, operationalWidth, CInt(operationalWidth * 448 / 2143.0))
        ' The second word hangs directly below the first, 47 design pixels further right.
        Dim city As New Rectangle(margin + CInt(40 * scale), operational.Bottom, cityWidth, CInt(cityWidth * 262 / 2087.0))
        Dim impact As Double = seconds - ImpactTime
        ' Before impact, inverse falls from 1 to 0 along an easing curve; at p = 0.5 it is 1 −
        ' 0.5×0.775 = 0.6125. At 1 the first word sits fully off the left edge and the second
        ' fully off the right.
        If impact < 0 Then
            Dim p As Double = Math.Min(1.0, Math.Max(0.0, seconds / ImpactTime))
            Dim inverse As Double = 1.0 - p * (0.55 + 0.45 * p)
            operational.Offset(-CInt((operational.Right - area.Left + 12) * inverse), -CInt(20 * scale * inverse))
            city.Offset(CInt((area.Right - city.Left + 12) * inverse), CInt(18 * scale * inverse))
        ElseIf impact < 0.45 Then
            Dim p As Double = impact / 0.45
            Dim rebound As Double = Math.Sin(impact * 30) * Math.Exp(-impact * 10) * (1.0 - p)
            operational.Offset(CInt(26 * scale * rebound), CInt(5 * scale * rebound))
            city.Offset(-CInt(24 * scale * rebound), -CInt(5 * scale * rebound))

            ' The smoke widens from 420 to 570 design pixels. Sprite 217 fades out while 218 peaks
            ' at full opacity when p is 0.5; both are drawn before the words, so they sit behind
            ' them.
            Dim smokeSize As Integer = CInt((420 + 150 * Math.Sqrt(p)) * scale)
            Dim smokeHeight As Integer = CInt(smokeSize * 0.18)
            Dim smoke As New Rectangle(operational.Left + (operational.Width - smokeSize) \ 2, operational.Bottom - smokeHeight \ 2, smokeSize, smokeHeight)
            batch.DrawFadedSprite(217, smoke, 1.0 - p)
            batch.DrawFadedSprite(218, smoke, 4 * p * (1.0 - p))
        End If
        batch.DrawSprite(192, operational)
        batch.DrawSprite(199, city)

        If impact >= 0 AndAlso impact < 0.45 Then
            ' The spark eases from 0.82 to 1.04 of its size in the first 0.09 s. Its alpha stays 1
            ' until 0.32 s and then reaches 0 at 0.45 s.
            Dim ignition As Double = (0.82 + 0.22 * Math.Sin(Math.Min(1.0, impact / 0.09) * Math.PI / 2)) * scale
            Dim sparkWidth As Integer = CInt(110 * ignition)
            Dim sparkHeight As Integer = CInt(sparkWidth * 371 / 490.0)
            Dim sparkCenter As New Point(operational.Right + CInt(18 * scale), operational.Bottom - CInt(6 * scale))
            batch.DrawFadedSprite(216, New Rectangle(sparkCenter.X - sparkWidth \ 2, sparkCenter.Y - sparkHeight \ 2, sparkWidth, sparkHeight), Math.Min(1.0, (0.45 - impact) / 0.13))
        End If
    End Sub
End Module

''' <summary>
''' A dim overlay with a centred panel asking whether to leave. Either button reports to the UI
''' engine a single flag that is true only for leaving.
''' </summary>
Friend NotInheritable Class MainMenuConfirmationWindow
    Inherits WindowClass

    Private ReadOnly ui As OperationalCityUserInterfaceEngine
    Private ReadOnly stay As New ButtonSubPartClass("Keep playing")
    Private ReadOnly leave As New ButtonSubPartClass("Leave game")
    ''' <summary>
    ''' Holds the id returned when the leave button was added; OnButtonActivated compares against
    ''' it.
    ''' </summary>
    Private ReadOnly leaveId As Integer
    Private panel As Rectangle
    Private scale As Single

    Friend Sub New(ui As OperationalCityUserInterfaceEngine)
        Me.ui = ui
        AddSubPart(stay)
        leaveId = AddSubPart(leave)
    End Sub

    Protected Overrides Sub LayoutSubParts()
        ' Scale fits a 460×250 design box and is capped at 1.5, so the dialog stops growing on
        ' large windows.
        scale = Math.Min(1.5F, Math.Min(Bounds.Width / 460.0F, Bounds.Height / 250.0F))
        Dim width As Integer = CInt(400 * scale), height As Integer = CInt(152 * scale)
        panel = New Rectangle((Bounds.Width - width) \ 2, (Bounds.Height - height) \ 2, width, height)
        stay.Bounds = New Rectangle(panel.X + CInt(20 * scale), panel.Bottom - CInt(59 * scale), CInt(168 * scale), CInt(38 * scale))
        ' Placed 188 units in from the right edge with the same 168 width, leaving a 20-unit
        ' margin that mirrors the stay button.
        leave.Bounds = New Rectangle(panel.Right - CInt(188 * scale), stay.Bounds.Y, stay.Bounds.Width, stay.Bounds.Height)
    End Sub

    Public Overrides Sub BuildDrawCommands(batch As DrawingBatch)
        batch.FillRectangle(Bounds, Color.FromArgb(170, 11, 18, 25))
        batch.FillRectangle(panel, Color.FromArgb(32, 51, 63))
        ' Accent bar along the panel top, at least 1 pixel tall.
        batch.FillRectangle(New Rectangle(panel.X, panel.Y, panel.Width, Math.Max(1, CInt(4 * scale))), Color.Wheat)
        batch.DrawText("Return to the main menu?", panel.Location + New Size(CInt(18 * scale), CInt(12 * scale)), "Georgia", 24 * scale, Color.FloralWhite)
        batch.DrawText("Are you sure you want to leave this game?", panel.Location + New Size(CInt(20 * scale), CInt(54 * scale)), "Segoe UI", 16 * scale, Color.Gainsboro)
        ' The base call comes last, so whatever it draws lands over the panel.
        MyBase.BuildDrawCommands(batch)
    End Sub

    Protected Overrides Sub OnButtonActivated(id As Integer)
        ' Any id other than leaveId, including the stay button's, answers false.
        ui.AnswerMainMenu(id = leaveId)
    End Sub
End Class

Friend NotInheritable Class MainMenuScreenClass
    Inherits ScreenClass

    Private ReadOnly scene As MainMenuWindowClass

    Public Sub New(ui As OperationalCityUserInterfaceEngine)
        MyBase.New(Color.FromArgb(16, 34, 46))
        scene = New MainMenuWindowClass(ui)
        AddWindow(scene)
    End Sub

    ''' <summary>
    ''' Forwards focus so the clock only runs while the screen is focused.
    ''' </summary>
    Friend Sub PrepareFrame(focused As Boolean)
        scene.Advance(focused)
    End Sub
End Class

Friend NotInheritable Class MainMenuWindowClass
    Inherits WindowClass

    Private ReadOnly ui As OperationalCityUserInterfaceEngine
    Private ReadOnly campaignButton As New ButtonSubPartClass("New Campaign")
    Private ReadOnly testButton As New ButtonSubPartClass("Test Campaign")
    Private ReadOnly proceduralButton As New ButtonSubPartClass("Procedural New Game")
    Private ReadOnly quitButton As New ButtonSubPartClass("Quit")
    Private ReadOnly rulesButton As New ButtonSubPartClass("Rules")
    Private ReadOnly types As IReadOnlyList(Of UnitTypeStats)
    ''' <summary>
    ''' Index into types of the first card shown; the card then steps forward one type every
    ''' FlybyStart seconds.
    ''' </summary>
    Private ReadOnly firstCard As Integer
    Private ReadOnly unitCard As IntroUnitCard
    Private ReadOnly QuitButtonId As Integer
    Private Const FlybyStart As Double = 10.0
    Private Const FlybyDuration As Double = 1.15
    Private Const ShoutStart As Double = 11.65
    Private Const FlockWait As Double = 20.0
    Private Const FlockDuration As Double = 8.0
    Friend Const Credits As String = "design by Dana, programming and graphics by GPT, playtest by Morgan, looking 1 minute at it by Robin. No animals were harmed in this production."
    ''' <summary>
    ''' Shared, so each new window picks its own random first card without reseeding.
    ''' </summary>
    Private Shared ReadOnly cardRandom As New Random()
    ''' <summary>
    ''' Items scroll left in order and repeat; the credits line is always first.
    ''' </summary>
    Private Shared ReadOnly crawl As String() = {Credits, "Max leads Infantry 1. He has the map. He would like a second opinion on which way is north.", "Bob and Infantry 2 have been issued three rifles and a perfectly dry box of biscuits.", "Karim leads Infantry 3. His squad has already volunteered Bob's squad for the night watch.", "Truck 1 carries the City Guard's supplies. The driver would appreciate a road.", "Across the island, Tarzan leads Lizardous Dog 1. His pack has picked up the scent of biscuits.", "Brutus and Lizardous Dog 2 have found the truck. They are waiting for it to throw a wheel.", "Cronos leads Lizardous Dog 3. The whole pack sits on command, usually somebody else's.", "Rex and Lizardous Dog 4 are on night patrol. Five pairs of red eyes look back at him. He counts again.", "Monstrous Condor 1 is a pair of birds sharing a unit number and very little airspace.", "The Monstrosaurus brings up the rear. Where it goes, the driver generally gets his road."}
    ''' <summary>
    ''' Pairs of time into the flock phase and sound; each time must be below FlockDuration to ever
    ''' play.
    ''' </summary>
    Private Shared ReadOnly calls As (Double, ActionSound)() = {(0.05, ActionSound.YesSir), (0.45, ActionSound.Woof), (0.85, ActionSound.Wheels), (1.4, ActionSound.Screech), (1.82, ActionSound.Screech), (2.4, ActionSound.YesSir), (2.7, ActionSound.Screech), (3.14, ActionSound.Screech), (3.68, ActionSound.Wheels), (4.05, ActionSound.Screech), (4.54, ActionSound.Screech), (5.1, ActionSound.Woof), (5.5, ActionSound.Screech), (5.98, ActionSound.Screech), (6.52, ActionSound.Wheels), (7.08, ActionSound.Screech)}
    ''' <summary>
    ''' Unit type ids for each troupe. A troupe holds the stage for TroupeSeconds, and troupes
    ''' repeat in order; the slot index also picks a foot line from stageFeet.
    ''' </summary>
    Private Shared ReadOnly troupes As Integer()() = {
        New Integer() {2, 0, 5, 11, 1},
        New Integer() {3, 6, 12, 4, 7},
        New Integer() {19, 21, 17, 9},
        New Integer() {16, 13, 15, 8},
        New Integer() {18, 20, 14, 10}
    }
    ''' <summary>
    ''' Foot line per slot as a fraction of the height, so no troupe may have more than five
    ''' members.
    ''' </summary>
    Private Shared ReadOnly stageFeet As Double() = {0.88, 0.895, 0.91, 0.93, 0.95}
    ''' <summary>
    ''' Zero means no timestamp has been taken since the last unfocused frame.
    ''' </summary>
    Private lastTick As Long
    Friend Property Seconds As Double
    Private Const TroupeSeconds As Double = 18.0
    Private Const DancerScale As Double = 0.64

    ''' <summary>
    ''' Unfocused frames clear lastTick, so the first focused frame afterwards adds no time and the
    ''' animation pauses instead of jumping forward.
    ''' </summary>
    Friend Sub Advance(focused As Boolean)
        Dim now As Long = System.Diagnostics.Stopwatch.GetTimestamp()
        If focused AndAlso lastTick <> 0 Then AdvanceBy((now - lastTick) / CDbl(System.Diagnostics.Stopwatch.Frequency))
        lastTick = If(focused, now, 0)
    End Sub

    ''' <summary>
    ''' Every trigger tests whether a threshold lies between the old and new Seconds, so each fires
    ''' once per crossing even when a step is large.
    ''' </summary>
    Friend Sub AdvanceBy(elapsed As Double)
        Dim previous As Double = Seconds
        Seconds += elapsed
        ' The card changes whenever the 10-second cycle number changes: with firstCard 3 and 8
        ' types, cycle 2 shows type 5.
        Dim cycle As Long = CLng(Math.Floor(Seconds / FlybyStart))
        If cycle <> CLng(Math.Floor(previous / FlybyStart)) Then unitCard.ShowType(types(CInt((firstCard + cycle) Mod types.Count)))
        If previous < 0.86 AndAlso Seconds >= 0.86 Then ui.Sounds?.Play(ActionSound.TitleBang)
        If previous < FlybyStart AndAlso Seconds >= FlybyStart Then ui.Sounds?.Play(ActionSound.Wingbeat)
        If previous < ShoutStart AndAlso Seconds >= ShoutStart Then ui.Sounds?.Play(ActionSound.GuardHurray)

        Dim flockSeconds As Double = FlockTime()
        ' The -1 returned before FlockWait and any time past FlockDuration both skip the bird
        ' calls.
        If flockSeconds < 0 OrElse flockSeconds >= FlockDuration Then Return
        For Each call_ In calls
            ' A call plays if this step crossed its time, but only if the crossing was under 0.35
            ' s ago, so a long step drops stale calls.
            If flockSeconds - elapsed < call_.Item1 AndAlso flockSeconds >= call_.Item1 AndAlso flockSeconds - call_.Item1 < 0.35 Then ui.Sounds?.Play(call_.Item2)
        Next
    End Sub

    Private Function FlockTime() As Double
        ' Returns -1 for the first 20 s, then repeats every 28 s; at Seconds 50 this gives (50 −
        ' 20) Mod 28 = 2.
        Return If(Seconds < FlockWait, -1, (Seconds - FlockWait) Mod 28)
    End Function

    Public Sub New(ui As OperationalCityUserInterfaceEngine)
        Me.ui = ui
        ' The quit id is kept from AddSubPart, while the other buttons are matched through their
        ' Id property.
        QuitButtonId = AddSubPart(quitButton)
        AddSubPart(rulesButton)
        AddSubPart(campaignButton)
        AddSubPart(testButton)
        AddSubPart(proceduralButton)
        types = ui.RequestStandardUnitTypes()
        firstCard = cardRandom.Next(types.Count)
        unitCard = New IntroUnitCard(types(firstCard))
        AddSubPart(unitCard)
    End Sub

    ''' <summary>
    ''' Buttons stack at 5.5% across and 40% down in the order campaign, procedural, test, rules,
    ''' quit, whatever order they were added in.
    ''' </summary>
    Protected Overrides Sub LayoutSubParts()
        Dim scale As Double = Math.Min(Bounds.Width / 1000.0, Bounds.Height / 610.0)
        Dim x As Integer = CInt(Bounds.Width * 0.055), y As Integer = CInt(Bounds.Height * 0.4)
        Dim width As Integer = CInt(184 * scale), height As Integer = CInt(45 * scale)
        For Each button In {campaignButton, testButton, proceduralButton, rulesButton, quitButton}
            ' The font cap is the smaller of 20×scale (FlockWait's value) and what fits the width.
            ' At scale 1 that is (184 − 20)/10.5 ≈ 15.6, and it never goes below 1.
            button.MaxFontSize = CSng(Math.Max(1, Math.Min(CSng(FlockWait * scale), (width - 20) / 10.5F)))
        Next
        Dim gap As Integer = height + CInt(8 * scale)
        campaignButton.Bounds = New Rectangle(x, y, width, height)
        proceduralButton.Bounds = New Rectangle(x, y + gap, width, height)
        testButton.Bounds = New Rectangle(x, y + 2 * gap, width, height)
        rulesButton.Bounds = New Rectangle(x, y + 3 * gap, width, height)
        quitButton.Bounds = New Rectangle(x, y + 4 * gap, width, height)
        unitCard.Bounds = IntroUnitCard.CornerBounds(Bounds.Size)
    End Sub

    Public Overrides Sub BuildDrawCommands(batch As DrawingBatch)
        Dim flockSeconds As Double = FlockTime()
        Dim cloudy As Boolean = flockSeconds >= 0.0 AndAlso flockSeconds < FlockDuration
        ' Moonlight ramps up over the first 0.65 s of the flock phase and down over the last 0.65
        ' s; at 0.325 s it is 0.5.
        Dim moonlight As Double = If(cloudy, Math.Min(1.0, Math.Min(flockSeconds, FlockDuration - flockSeconds) / 0.65), 0.0)
        DrawCoast(batch, Bounds, Seconds, moonlight)
        If cloudy Then DrawFlock(batch, flockSeconds)
        Dim scale As Double = Math.Min(Bounds.Width / 1000.0, Bounds.Height / 610.0)
        ' The flyby crosses in 1.15 s from fully off the left to fully off the right, rising from
        ' 42% to 25% of the height.
        Dim flyby As Double = (Seconds - FlybyStart) / FlybyDuration
        If flyby >= 0.0 AndAlso flyby <= 1.0 Then
            Dim flybyWidth As Integer = CInt(230 * scale), flybyHeight As Integer = CInt(flybyWidth * 452 / 1038.0)
            Dim flybyX As Integer = CInt(-flybyWidth + flyby * (Bounds.Width + flybyWidth))
            Dim flybyY As Integer = CInt(Bounds.Height * (0.42 - 0.17 * flyby))
            batch.DrawSprite(115, New Rectangle(flybyX, flybyY, flybyWidth, flybyHeight))
        End If

        Dim shoutTime As Double = Seconds - ShoutStart
        Dim wordsRising As Boolean = shoutTime >= 0.0 AndAlso shoutTime < 2.8
        ' troupeIndex keeps growing; the Mod picks the troupe and troupeTime is the time within
        ' its 18 s.
        Dim troupeIndex As Integer = CInt(Math.Floor(Seconds / TroupeSeconds))
        Dim troupe As Integer() = troupes(troupeIndex Mod troupes.Length)
        Dim troupeTime As Double = Seconds Mod TroupeSeconds
        ' Dancers stand to the right of the buttons, at most from the middle on; the Max(1) guards
        ' a zero width.
        Dim leftMargin As Double = Math.Min(0.5, (proceduralButton.Bounds.Right + 8 * scale) / Math.Max(1, Bounds.Width))
        For i = 0 To troupe.Length - 1
            ' Slots are spread evenly across the rest of the width; with leftMargin 0.3 and five
            ' members, slot 0 sits at 0.37.
            Dim restX As Double = leftMargin + (1.0 - leftMargin) * (i + 0.5) / troupe.Length
            ' The left half of the slots faces right and walks in from the left; the others face
            ' left and come in from the right.
            Dim direction As Integer = If(i < troupe.Length \ 2, 1, -1)
            ' A troupe walks in over its first 2.6 s (except the very first, which starts in
            ' place) and walks out over its last 2.6 s, eased by smoothstep.
            Dim enterProgress As Double = If(troupeIndex = 0, 0.0, Math.Max(0.0, 1.0 - troupeTime / 2.6))
            Dim exitProgress As Double = Math.Max(0.0, (troupeTime - TroupeSeconds + 2.6) / 2.6)
            Dim dollyProgress As Double = Math.Max(enterProgress, exitProgress)
            dollyProgress = dollyProgress * dollyProgress * (3.0 - 2.0 * dollyProgress)
            ' The offstage targets are −0.15 on the left and 1.15 (FlybyDuration's value) on the
            ' right.
            Dim dollyX As Double = If(direction = 1, -0.15, FlybyDuration)
            Dim dollyFoot As Double = If(troupe(i) = 3, 0.73, stageFeet(i))
            Dim position As (Integer, Double, Double) = (troupe(i), restX + (dollyX - restX) * dollyProgress, dollyFoot)
            ' While leaving, units turn to face the side they exit toward.
            If exitProgress > 0.0 Then direction = -direction
            ' During the shout, unit 0 (slot 1 of the first troupe, on stage at that time) is
            ' hidden because the mouth sprite takes its place.
            If wordsRising AndAlso position.Item1 = 0 Then Continue For
            ' During the flock phase, units with base sprite set 1 use the dance sprites from 122:
            ' type 1 maps to 0 and any other type t to t − 6, so type 7 gives 1.
            If cloudy AndAlso UnitArt.BaseSpriteSetId(position.Item1) = 1 Then
                Dim danceType As Integer = If(position.Item1 = 1, 0, 1 + position.Item1 - 7)
                Dim danceSize As Integer = CInt(84 * scale * DancerScale)
                Dim danceHop As Integer = CInt((2 + 2 * Math.Sin(flockSeconds * 5 + i)) * scale * DancerScale)
                Dim danceFeet As Integer = CInt(Bounds.Height * position.Item3)
                Dim danceX As Integer = CInt(Bounds.Width * position.Item2) - danceSize \ 2
                batch.FillRectangle(New Rectangle(danceX + danceSize \ 4, danceFeet - 2, danceSize \ 2, Math.Max(1, CInt(3 * scale))), Color.FromArgb(100, 42, 62, 46))
                batch.DrawSprite(122 + danceType, New Rectangle(danceX, danceFeet - danceSize - danceHop, danceSize, danceSize + danceHop))
                Continue For
            End If
            Dim bob As Double = Seconds * 2.65 + i * 0.29
            Dim danceCycle As Double = (Seconds + If(direction = 1, 0, 2.0)) Mod 4.0
            ' Units play the attack animation for 0.82 s of every 4 s, left-facing ones 2 s out of
            ' step; type 2 never does.
            Dim dancing As Boolean = danceCycle > 0.9 AndAlso danceCycle < 1.72 AndAlso Not position.Item1 = 2
            Dim animation As UnitSpriteAnimation = If(dancing, UnitSpriteAnimation.Attack, UnitSpriteAnimation.Idle)
            Dim spriteId As Integer = UnitArt.GetSpriteId(position.Item1, animation, 0)
            Dim frameCount As Integer = Math.Max(1, ui.GetAnimationFrameCount(spriteId, 4))
            ' Frames advance 8 per second, offset by slot so neighbours are out of step.
            Dim frame As Integer = CInt(Math.Floor((Seconds * 8 + i) Mod frameCount))
            Dim beat As Double = Math.Abs(Math.Sin(bob * Math.PI))
            Dim unitPixels As Double = scale * DancerScale
            Dim pixelSize As Double = If(position.Item1 = 11, 133, If(position.Item1 = 2, 106, 84)) * unitPixels
            If position.Item1 = 16 Then pixelSize = 168.0 * unitPixels
            ' Each unit sways 4 design pixels toward its facing and leans 8 further while
            ' attacking.
            Dim dx As Integer = CInt((Bounds.Width * position.Item2 + direction * unitPixels * (Math.Sin(bob * Math.PI) * 4 + If(dancing, 8, 0))))
            Dim dy As Integer = CInt(Bounds.Height * position.Item3)
            Dim frameHop As Integer = CInt((beat * unitPixels * If(position.Item1 = 2, 3, 11)))
            ' On each beat the sprite gets narrower and taller, and it hops by frameHop.
            Dim width As Integer = CInt(pixelSize * (1.04 - beat * 0.09)), height As Integer = CInt(pixelSize * (0.97 + beat * 0.07))
            batch.FillRectangle(New Rectangle(dx - width \ 4, dy - 2, width \ 2, Math.Max(1, CInt(3 * scale))), Color.FromArgb(100, 42, 62, 46))
            batch.DrawSprite(UnitArt.GetFacingSpriteId(position.Item1, animation, frame, direction < 0), New Rectangle(dx - width \ 2, dy - height - frameHop, width, height))
        Next
        If wordsRising Then
            ' The mouth eases in over 0.42 s and out over the last 0.5 s, growing from 53.76 to
            ' 219 design pixels wide.
            Dim talk As Double = Math.Min(1.0, Math.Min(shoutTime / 0.42, (2.8 - shoutTime) / 0.5))
            talk = talk * talk * (3.0 - 2.0 * talk)
            ' baliX is the centre of slot 1 of the first troupe, where the hidden unit stands.
            Dim baliX As Double = leftMargin + (1.0 - leftMargin) * 1.5 / troupes(0).Length, source As Double = 53.76
            Dim width As Integer = CInt((source + (219 - source) * talk) * scale)
            Dim centerX As Integer = CInt(Bounds.Width * (baliX + 0.08 * talk))
            Dim centerY As Integer = CInt(Bounds.Height * stageFeet(1) - (92 + 6 * Math.Sin(shoutTime * 5)) * scale * talk)
            Dim height As Integer = CInt(width * 0.93), mouthWidth As Integer = CInt(height * 476 / 653.0)
            batch.DrawSprite(214, New Rectangle(centerX - mouthWidth \ 2, centerY - height, mouthWidth, height))
            If Seconds >= ShoutStart AndAlso shoutTime < 2.48 Then
                Dim zzzSize As Integer = CInt(225 * scale), zzzHeight As Integer = CInt(zzzSize * 343 / 1000.0)
                ' The text sprite sits right of the mouth and is pushed back left if it would pass
                ' the right edge; it disappears after 2.48 s.
                Dim zzzX As Integer = Math.Min(Bounds.Right - zzzSize, centerX + mouthWidth \ 2 + CInt(3 * scale))
                Dim zzz As New Rectangle(zzzX, centerY - height - CInt(zzzHeight * 0.36), zzzSize, zzzHeight)
                batch.DrawSprite(215, zzz)
            End If
        End If

        ' The title is drawn after the dancers so it overlaps them.
        DrawTitle(batch, Bounds, Seconds)
        ' The header sits 32 design pixels above the first button, with a dark copy offset by at
        ' least 1 pixel as a shadow.
        Dim firstButton As Rectangle = campaignButton.Bounds, headerPosition As New Point(firstButton.X, firstButton.Y - CInt(32 * scale)), shadow As Integer = Math.Max(1, CInt(1.5 * scale))
        batch.DrawText("Main Menu", headerPosition + New Size(shadow, shadow), "Segoe UI", CSng(FlockWait * scale), Color.FromArgb(24, 40, 49))
        batch.DrawText("Main Menu", headerPosition, "Segoe UI", CSng(FlockWait * scale), Color.FloralWhite)
        DrawCredits(batch, scale)
        MyBase.BuildDrawCommands(batch)
    End Sub

    ''' <summary>
    ''' Credit widths are estimated at 0.57× the font size per character, plus a gap. The strip
    ''' scrolls at 44 design pixels per second, wrapped by the total length, and repeats the crawl
    ''' until the strip is full. Only items overlapping the strip are drawn, inside a clip.
    ''' </summary>
    Private Sub DrawCredits(batch As DrawingBatch, scale As Double)
        Dim height As Integer = Math.Max(1, CInt(24 * scale))
        Dim strip As New Rectangle(Bounds.Left, Bounds.Bottom - height, Bounds.Width, height)
        Dim textSize As Single = CSng(14 * scale)
        Dim gap As Double = Math.Max(1, 30 * scale)
        Dim length As Double = 0.0
        For Each item In crawl
            length += item.Length * textSize * 0.57 + gap
        Next
        Dim offset As Double = (Seconds * 44 * scale) Mod length
        Dim x As Double = strip.Left + 16 * scale - offset
        batch.FillRectangle(strip, Color.FromArgb(218, 23, 35, 44))
        batch.PushClip(strip)
        While x < strip.Right
            For Each item In crawl
                Dim itemWidth As Double = item.Length * textSize * 0.57
                If x < strip.Right AndAlso x + itemWidth >= strip.Left Then batch.DrawText(item, New Point(CInt(x), strip.Top + CInt(3 * scale)), "Consolas", textSize, Color.FloralWhite)
                x += itemWidth + gap
            Next
        End While
        batch.PopClip()
    End Sub

    ''' <summary>
    ''' Nine birds fly a V. Bird 0 leads, and birds 1 to 8 form ranks 1 to 4 on alternating sides;
    ''' each rank trails by 7% of the width and drops 2.6% of the height per rank. Over 8 s the
    ''' leader crosses from −0.09 to 1.46 of the width, climbing as it goes.
    ''' </summary>
    Private Sub DrawFlock(batch As DrawingBatch, t As Double)
        Dim width As Integer = Bounds.Width, height As Integer = Bounds.Height
        Dim scale As Double = Math.Min(width / 1000.0, height / 610.0)
        Dim birdSprite As Integer = UnitArt.GetSpriteId(3, UnitSpriteAnimation.Idle, 0)
        Dim frames As Integer = Math.Max(1, ui.GetAnimationFrameCount(birdSprite, 4))
        For bird = 0 To 8
            Dim rank As Integer = (bird + 1) \ 2, side As Integer = If(bird Mod 2 = 0, -1, 1)
            Dim x As Double = -0.09 + 1.55 * t / FlockDuration - rank * 0.07
            Dim y As Double = 0.41 - 0.16 * x + side * rank * 0.026 + 0.008 * Math.Sin(t * 3 + bird)
            ' Birds shrink by 4 design pixels per rank, and those on the lower side are 6 larger
            ' than their partners.
            Dim size As Integer = CInt((64 - rank * 4 + side * 3) * scale * 0.78)
            Dim frame As Integer = CInt(Math.Floor(t * 6 + bird * 0.68)) Mod frames
            batch.DrawSprite(UnitArt.GetSpriteId(3, UnitSpriteAnimation.Idle, frame), New Rectangle(CInt(x * width) - size \ 2, CInt(y * height) - size \ 2, size, size))
        Next
    End Sub

    ''' <summary>
    ''' Each id is tested separately against every button; quit uses the id stored at construction.
    ''' </summary>
    Protected Overrides Sub OnButtonActivated(id As Integer)
        If id = campaignButton.Id Then ui.RequestCampaignLevel(1)
        If id = testButton.Id Then ui.OpenCampaignTest()
        If id = proceduralButton.Id Then ui.OpenProceduralSetup()
        If id = QuitButtonId Then ui.RequestQuit()
        If id = rulesButton.Id Then ui.OpenRules()
    End Sub
End Class
