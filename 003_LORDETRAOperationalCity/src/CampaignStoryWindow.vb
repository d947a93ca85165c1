' Draws and times the story scenes shown before and after each campaign level, laid out on a 1000
' by 700 virtual canvas that Box and Write scale to the window bounds. The host calls Advance each
' tick, which runs or pauses the shared stopwatch and fires one-shot sound cues. BuildDrawCommands
' reads the same stopwatch, so pictures and sounds stay in step. Ordinary levels draw a header, a
' mission scene clipped to the band between virtual y 219 and 570, and, for briefings, the field
' orders. The level 10 debrief replaces all of that with a timed finale driven by the verse, cue
' and firework tables. The single button asks the user interface engine for the next screen.
Imports System.Diagnostics
Imports System.Drawing
Imports LORDETRA.Core

''' <summary>
''' Every coordinate literal below is in virtual units (x 0 to 1000, y 0 to 700), never pixels, so
''' scenes keep their layout at any window size.
''' </summary>
Friend NotInheritable Class CampaignStoryWindow
    Inherits WindowClass
    ''' <summary>
    ''' Supplies the sound player, animation frame counts and the screen change requests; its Sounds
    ''' member may be Nothing, so every play call goes through ?. and is then skipped silently.
    ''' </summary>
    Private ReadOnly ui As OperationalCityUserInterfaceEngine
    ''' <summary>
    ''' One-based level number: it indexes Missions(level - 1), selects the scene in
    ''' DrawMissionScene and decides which sound cues play.
    ''' </summary>
    Private ReadOnly level As Integer
    Private ReadOnly stage As CampaignStoryStage
    Private ReadOnly firstTurn As ScreenClass
    Private ReadOnly returnScreen As ScreenClass
    Private ReadOnly notes As CampaignMissionNotes
    Private ReadOnly nextButton As ButtonSubPartClass
    ''' <summary>
    ''' The single time source for both sound and drawing. It runs only while Advance sees focus, so
    ''' losing focus freezes the scene where it was instead of jumping ahead on return.
    ''' </summary>
    Private ReadOnly clock As New Stopwatch
    ''' <summary>
    ''' These three flags make each timed cue fire once, although Advance keeps running every frame
    ''' after a threshold passes; the debrief victory cue reuses playedRally.
    ''' </summary>
    Private playedHowl As Boolean
    Private playedMarch As Boolean
    Private playedRally As Boolean
    Private ReadOnly isFinale As Boolean
    ''' <summary>
    ''' Index of the next unplayed entry in finaleCues; it only moves forward because the clock
    ''' never runs backwards.
    ''' </summary>
    Private nextFinaleCue As Integer
    ''' <summary>
    ''' Together with the 8.5 second span in DrawFlypast, the planes are on screen from 32 to 40.5
    ''' seconds.
    ''' </summary>
    Private Const FlypastStart As Double = 32
    ''' <summary>
    ''' Shell k starts at 53.2 + 1.25k seconds, so the ten shells start between 53.2 and 64.45, and
    ''' each lives 2.6 seconds.
    ''' </summary>
    Private Const FirstFirework As Double = 53.2
    Private Const ShellInterval As Double = 1.25
    ''' <summary>
    ''' Must stay in ascending Time order, because DrawFinale keeps the last entry whose Time is not
    ''' after the elapsed time. The Time 0 entry is a sentinel meaning "show the mission's own
    ''' victory text".
    ''' </summary>
    Private Shared ReadOnly verses() As (Time As Double, Title As String, Line1 As String, Line2 As String) = {
        (0, "", "", ""),
        (10, "The boats come home", "From Pearl Quay to Lantern Sound, wild bells across the foam!", "Our General kept the lamps alight and brought the cutters home."),
        (20, "Make way along the quay!", "Flour on their sleeves, the millers leave the ovens for the street.", "They break their bread for every Guard and drum the marching beat."),
        (31, "The Mirages return", "Five silver wings above the bay, five shadows on the blue.", "The pilots dip their wings, General. That salute is meant for you."),
        (43, "Vive le Guard Nation!", "The little Guard who saw the first plane leaps to cheer again.", "This time a thousand voices take the chorus up with him."),
        (53, "Ten stars for ten victories", "From the first small stand at Kanaki to the taking of Crown Gate,", "you kept faith with every island. Let the whole fleet celebrate!"),
        (64, "The Order of the Azure Star", "Wear this star, our Junior General, wherever you may roam.", "Glory to you and the Guard Nation. You brought the islands home.")}
    ''' <summary>
    ''' Also ascending, as PlayFinaleCues walks it with a cursor. The four SmallArmsHit entries are
    ''' 3.75 s apart, three shell intervals, so each lands 0.7 s after shells 0, 3, 6 and 9 begin.
    ''' </summary>
    Private Shared ReadOnly finaleCues() As (Time As Double, Cue As ActionSound) = {
        (10.4, ActionSound.GuardHurray),
        (20.2, ActionSound.GuardNation),
        (32.8, ActionSound.ArcDischarge),
        (43.8, ActionSound.GuardHurray),
        (53.9, ActionSound.Rifle),
        (57.65, ActionSound.Rifle),
        (61.4, ActionSound.Rifle),
        (65.15, ActionSound.Rifle),
        (71.2, ActionSound.GuardHurray)}
    ''' <summary>
    ''' Indexed by shell Mod 4 while the firework style uses shell Mod 5, so no colour and style
    ''' pair repeats among the ten shells.
    ''' </summary>
    Private Shared ReadOnly shellColours() As Color = {
        Color.Gold, Color.LightSkyBlue, Color.Salmon, Color.PaleTurquoise}
    ''' <summary>
    ''' Built once for the type and shared by every window, since the star outline never changes.
    ''' </summary>
    Private Shared ReadOnly starBands() As Rectangle = MakeStarBands()
    Public Sub New(ui As OperationalCityUserInterfaceEngine, level As Integer,
        stage As CampaignStoryStage, firstTurn As ScreenClass, returnScreen As ScreenClass)
        Me.ui = ui
        Me.level = level
        Me.stage = stage
        Me.firstTurn = firstTurn
        Me.returnScreen = returnScreen
        ' Level must lie between 1 and Missions.Count, otherwise this index is out of range.
        notes = CampaignMissionNotes.Missions(level - 1)
        ' The finale takes over drawing, layout and sound only for the level 10 debrief; the level
        ' 10 briefing uses the ordinary path.
        isFinale = level = 10 AndAlso stage = CampaignStoryStage.Debrief
        ' The label is chosen in priority order: briefing first, then the test campaign return,
        ' then last level, then the next level number.
        Dim buttonText As String
        If Me.stage = CampaignStoryStage.Introduction Then
            buttonText = "Begin mission"
        ElseIf Me.returnScreen IsNot Nothing Then
            buttonText = "Back to test campaign"
        ElseIf level = CampaignMissionNotes.Missions.Count Then
            buttonText = "Finish campaign"
        Else
            buttonText = String.Format("Let's get to Level {0}!", level + 1)
        End If
        nextButton = New ButtonSubPartClass(buttonText)
        AddSubPart(nextButton)
    End Sub
    ''' <summary>
    ''' Font cap follows window width: at 690 pixels wide it is 690 / 46 = 15, and from about 1012
    ''' pixels up it stays at 22.
    ''' </summary>
    Protected Overrides Sub LayoutSubParts()
        nextButton.MaxFontSize = Math.Max(1.0F, Math.Min(22.0F, Bounds.Width / 46.0F))
        nextButton.Bounds = Box(60, 590, 270, 52)
        ' The finale moves the button to the lower right, inside the caption panel, and scales the
        ' font by the smaller of width / 58 and height / 38 instead.
        If isFinale Then nextButton.Bounds = Box(754, 619, 216, 50) : nextButton.MaxFontSize = Math.Min(Bounds.Width / 58.0F, Bounds.Height / 38.0F)
    End Sub
    ''' <summary>
    ''' Click handling checks the return screen before the stage, so a screen with a returnScreen
    ''' always goes back there. Otherwise a briefing opens the first turn, and a debrief moves to
    ''' the next level or ends the campaign after the last one.
    ''' </summary>
    Protected Overrides Sub OnButtonActivated(id As Integer)
        If returnScreen IsNot Nothing Then ui.RequestScreen(returnScreen) : Return
        If stage = CampaignStoryStage.Introduction Then ui.RequestScreen(firstTurn) : Return
        If level < CampaignMissionNotes.Missions.Count Then
            ui.RequestCampaignLevel(level + 1)
        Else
            ui.FinishCampaign()
        End If
    End Sub
    ''' <summary>
    ''' Returns whether the window is focused. It must be called each frame, because cues fire only
    ''' here and only once their time has passed, so a late call fires them late rather than never.
    ''' </summary>
    Public Function Advance(focused As Boolean) As Boolean
        ' Stopping rather than resetting keeps the elapsed time, so the scene resumes
        ' mid-animation.
        If Not focused Then clock.Stop() : Return False
        clock.Start()
        If stage = CampaignStoryStage.Introduction Then
            ' 0.15, 1.15 and 4.8 seconds match the caption switches in DrawIntroduction; the
            ' fanfare on the next line plays only on level 1, and only together with the march
            ' music.
            If Not playedHowl AndAlso clock.Elapsed.TotalSeconds >= 0.15 Then playedHowl = True : ui.Sounds?.Play(notes.IntroCue)
            If Not playedMarch AndAlso clock.Elapsed.TotalSeconds >= 1.15 Then playedMarch = True : ui.Sounds?.SetMusic(TurnMusic.GuardMarch) : If level = 1 Then ui.Sounds?.Play(ActionSound.GuardNation)
            If Not playedRally AndAlso clock.Elapsed.TotalSeconds >= 4.8 Then playedRally = True : ui.Sounds?.Play(ActionSound.GuardHurray)
        ElseIf isFinale Then
            PlayFinaleCues(clock.Elapsed.TotalSeconds)
        ElseIf level > 1 AndAlso Not playedRally AndAlso clock.Elapsed.TotalSeconds >= 2.3 Then
            playedRally = True : ui.Sounds?.Play(notes.VictoryCue)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Layers from back to front: the optional backdrop, the header bands, the scene, the field
    ''' orders and finally the base parts, so the button always sits on top.
    ''' </summary>
    Public Overrides Sub BuildDrawCommands(batch As DrawingBatch)
        ' Below 2 pixels in either direction the scaled boxes collapse to their 1-pixel minimum,
        ' so nothing useful could be drawn.
        If Bounds.Width < 2 OrElse Bounds.Height < 2 Then Exit Sub
        Dim t = clock.Elapsed.TotalSeconds
        If isFinale Then DrawFinale(batch, t) : MyBase.BuildDrawCommands(batch) : Exit Sub
        ' Drawn before the header so the header bands cover its top edge.
        If level = 1 AndAlso stage = CampaignStoryStage.Debrief Then batch.DrawSprite(193, Box(0, 195, 1000, 520))
        ' The header fills y 0 to 219, a gold rule covers its last 3 units, and a panel at alpha
        ' 229 fills y 570 to 700 behind the orders and the button.
        batch.FillRectangle(Box(0, 0, 1000, 219), Color.FromArgb(21, 37, 46))
        batch.FillRectangle(Box(0, 216, 1000, 3), Color.FromArgb(212, 172, 100))
        batch.FillRectangle(Box(0, 570, 1000, 130), Color.FromArgb(229, 21, 37, 46))
        Write(batch, $"GUARD NATION CAMPAIGN  /  LEVEL {level}  /  {notes.Difficulty.ToUpperInvariant}", 60, 25, 19, Color.Wheat)
        Dim isBriefing = stage = CampaignStoryStage.Introduction
        Write(batch, If(isBriefing, notes.BriefTitle, notes.VictoryTitle), 60, 60, 46, Color.FloralWhite, "Georgia")
        Write(batch, If(isBriefing, notes.Brief1, notes.Victory1), 60, 132, 23, Color.FloralWhite)
        Write(batch, If(isBriefing, notes.Brief2, notes.Victory2), 60, 167, 22, Color.FloralWhite)
        ' Levels 2 to 10 use the per-level scenes; level 1 has its own longer introduction and
        ' debrief.
        If level > 1 Then
            DrawMissionScene(batch, t, isBriefing)
        ElseIf isBriefing Then
            DrawIntroduction(batch, t)
        Else
            DrawDebrief(batch, t)
        End If
        If isBriefing Then
            Write(batch, "FIELD ORDERS", 355, 587, 15, Color.Wheat)
            Write(batch, notes.Order1, 355, 613, 19, Color.FloralWhite)
            Write(batch, notes.Order2, 355, 646, 17, Color.FloralWhite)
        End If
        MyBase.BuildDrawCommands(batch)
    End Sub
    ''' <summary>
    ''' Plays one camera move between 1.15 and 4.75 seconds: p eases from 0 to 1 and t = 1 - p
    ''' scales every offset. At 1.15 seconds or earlier the backdrop sits at Box(-435, 98, 1480,
    ''' 643), and from 4.75 seconds on at Box(0, 173, 1000, 455).
    ''' </summary>
    Private Sub DrawIntroduction(batch As DrawingBatch, seconds As Double)
        Dim p = Math.Min(1, Math.Max(0, (seconds - 1.15) / 3.6))
        ' Smoothstep easing, the same curve as Progress, so the move starts and stops gently.
        p = p * p * (3 - 2 * p)
        Dim t = 1 - p
        batch.PushClip(Box(0, 219, 1000, 351))
        batch.DrawSprite(193, Box(-CInt(435 * t), 173 - CInt(75 * t), 1000 + CInt(480 * t), 455 + CInt(188 * t)))
        batch.DrawSprite(120, Box(543 - CInt(250 * t), 278 - CInt(65 * t), 126 + CInt(130 * t), 126 + CInt(130 * t)))
        batch.DrawSprite(120, Box(807 - CInt(52 * t), 255, 101 + CInt(75 * t), 101 + CInt(75 * t)))
        ' Three units walk in place with a sine bob of up to 13 units; the phase offset i keeps
        ' them out of step.
        For i = 0 To 2
            Dim bob = CInt(13 * Math.Sin(seconds * 2.4 + i))
            DrawUnit(batch, 1, 645 + i * 113 - CInt((270 - 85 * i) * t) + bob,
                411 + i * 12 + CInt(45 * t), 61 + i * 7 + CInt(54 * t), UnitSpriteAnimation.Movement, seconds + i * 0.23, True)
        Next

        ' Dusk tint whose alpha falls from 140 to 32 as the move completes.
        batch.FillRectangle(Box(0, 219, 1000, 351),
            Color.FromArgb(32 + CInt(108 * t), 25, 32, 67))
        ' Eight units in two columns of four slide right by 426 units; at p = 1 the first unit
        ' stands at x 116 and they switch from the walking pose to the idle pose.
        For column = 0 To 1
            For row = 0 To 3
                Dim x = -310 + CInt(426 * p) + column * 164 + row * 27
                Dim y = 498 + column * 40 - (row Mod 2) * 13
                Dim pose = If(p < 1, UnitSpriteAnimation.Movement, UnitSpriteAnimation.Idle)
                DrawUnit(batch, 0, x, y, 79 + column * 10, pose,
                    seconds + row * 0.15)
            Next
        Next
        ' The standard rises 170 units over 1.55 seconds, starting at 4.4 seconds, just before the
        ' rally cue at 4.8.
        If seconds >= 4.4 Then
            Dim rise = Math.Min(1, (seconds - 4.4) / 1.55)
            DrawStandard(batch, 301, 518 - CInt(170 * rise), seconds)
        End If
        ' Caption thresholds match the cue times in Advance, so each line changes with its sound.
        Dim line = If(seconds < 1.15, "From Kanaki: ""We can hear them at the doors.""",
            If(seconds < 4.8, "Max to Bob: ""I see the rooftops. Bring the second squad up.""",
            "A voice from the village: ""Look! The Guard colours!"""))
        ' Drawn inside the clip, so the caption strip sits at the bottom of the scene window.
        batch.FillRectangle(Box(0, 537, 1000, 33), Color.FromArgb(218, 19, 33, 41))
        Write(batch, line, 60, 541, 20, Color.FloralWhite, "Georgia")
        batch.PopClip()
    End Sub
    ''' <summary>
    ''' The pole always reaches down to y 528, so a lower top gives a shorter pole. The flag is 14
    ''' strips, each 5 units wide.
    ''' </summary>
    Private Sub DrawStandard(batch As DrawingBatch, x As Integer, top As Integer, seconds As Double)
        batch.FillRectangle(Box(x, top, 4, 528 - top), Color.Wheat)
        For i = 0 To 13
            ' Amplitude grows along the flag from 1 to 5.55 units, and the phase shifts per strip,
            ' so the free end flutters most and a wave runs outward.
            Dim wave = CInt((1 + i * 0.35) * Math.Sin(seconds * 4 - i * 0.43))
            Dim y = top + 5 + wave
            batch.FillRectangle(Box(x + 4 + i * 5, y, 5, 35), Color.FromArgb(41, 106, 155))
            batch.FillRectangle(Box(x + 4 + i * 5, y + 28, 5, 4), Color.Wheat)
            If i >= 2 AndAlso i <= 6 Then
                ' Diamond emblem over strips 2 to 6: half-height 7 - 2|i - 4| gives heights 6, 10,
                ' 14, 10 and 6 units.
                Dim emblem = 7 - 2 * Math.Abs(i - 4)
                batch.FillRectangle(Box(x + 4 + i * 5, y + 13 - emblem, 5, 2 * emblem), Color.Gold)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Level 1 debrief: over 4.3 seconds a unit flies from x 650, foot 524 and size 110 toward x
    ''' 966, foot 332 and size 5, and is no longer drawn once lower reaches 1.
    ''' </summary>
    Private Sub DrawDebrief(batch As DrawingBatch, seconds As Double)
        batch.DrawSprite(120, Box(95, 300, 175, 175))
        Dim lower = Math.Min(1, seconds / 4.3)
        If lower < 1 Then
            ' The bounce fades out with (1 - lower), so the unit lifts off hopping and then
            ' glides.
            Dim flagY = 524 - CInt(192 * lower) - CInt(10 * Math.Abs(Math.Sin(seconds * 20)) *
                (1 - lower))
            DrawUnit(batch, 1, 650 + CInt(316 * lower), flagY,
                110 - CInt(105 * lower), UnitSpriteAnimation.Movement, seconds * 1.6)
        End If
        For i = 0 To 2
            DrawVillager(batch, 210 + 72 * i, 529 - 17 * (i Mod 2), seconds + i * 0.17,
                {Color.Goldenrod, Color.IndianRed, Color.DarkSeaGreen}(i))
        Next
        DrawUnit(batch, 0, 493, 532, 112, UnitSpriteAnimation.Idle, seconds, True)
    End Sub
    ''' <summary>
    ''' Builds a figure from rectangles placed relative to its foot point; the cheer lifts the body
    ''' by up to 10 units and one arm waves by up to 7.
    ''' </summary>
    Private Sub DrawVillager(batch As DrawingBatch, x As Integer, foot As Integer,
        seconds As Double, shirt As Color)
        ' Abs of the sine gives two hops per cycle, always upward from the foot.
        Dim cheer = CInt(10 * Math.Abs(Math.Sin(seconds * 5)))
        Dim top = foot - 67 - cheer
        Dim skin = Color.FromArgb(228, 177, 134)
        Dim hair = Color.FromArgb(54, 47, 59)
        Dim wave = CInt(7 * Math.Sin(seconds * 12))
        batch.FillRectangle(Box(x - 20, foot - 4, 40, 6), Color.FromArgb(100, 33, 45, 37))
        batch.FillRectangle(Box(x - 10, top + 44, 8, 22), hair)
        batch.FillRectangle(Box(x + 3, top + 44, 8, 22), hair)
        batch.FillRectangle(Box(x - 13, top + 19, 27, 27), shirt)
        batch.FillRectangle(Box(x - 21, top + 21, 9, 25), shirt)
        batch.FillRectangle(Box(x + 13, top + 19, 13, 8), shirt)
        batch.FillRectangle(Box(x + 23, top + 6 + wave, 8, 22 - wave), shirt)
        batch.FillRectangle(Box(x + 23, top + 2 + wave, 8, 8), skin)
        batch.FillRectangle(Box(x - 9, top + 2, 18, 17), skin)
        batch.FillRectangle(Box(x - 11, top - 3, 21, 8), hair)
        batch.FillRectangle(Box(x - 5, top + 12, 12, 3), Color.Sienna)
    End Sub
    ''' <summary>
    ''' Draws a unit sprite anchored at bottom centre, so foot is the ground line whatever the size.
    ''' </summary>
    Private Sub DrawUnit(batch As DrawingBatch, art As Integer, x As Integer,
        foot As Integer, size As Integer, pose As UnitSpriteAnimation, seconds As Double,
        Optional facesLeft As Boolean = False)
        Dim first = UnitArt.GetSpriteId(art, pose, 0)
        ' The count is at least 1, so the modulo below never divides by zero.
        Dim count = Math.Max(1, ui.GetAnimationFrameCount(first, 4))
        ' Animation runs at 9 frames per second and loops; at 1 second with 4 frames, 9 Mod 4
        ' gives frame 1.
        Dim frame = CInt(Math.Floor(seconds * 9 Mod count))
        batch.DrawSprite(UnitArt.GetFacingSpriteId(art, pose, frame, facesLeft),
            Box(x - size \ 2, foot - size, size, size))
    End Sub
    ''' <summary>
    ''' Maps virtual units to pixels with integer division, and width and height never drop below 1.
    ''' With bounds 1600 by 900 at the origin, Box(60, 590, 270, 52) becomes (96, 758, 432, 66).
    ''' </summary>
    Private Function Box(x As Integer, y As Integer, width As Integer, height As Integer) As Rectangle
        Return New Rectangle(Bounds.X + Bounds.Width * x \ 1000,
            Bounds.Y + Bounds.Height * y \ 700,
            Math.Max(1, Bounds.Width * width \ 1000),
            Math.Max(1, Bounds.Height * height \ 700))
    End Function
    Private Sub Write(batch As DrawingBatch, value As String, x As Integer, y As Integer,
        size As Integer, tint As Color, Optional font As String = "Segoe UI")
        ' The text scale uses the tighter axis, so text never outgrows its layout when the window
        ' aspect differs from 10:7.
        Dim scale = Math.Min(Bounds.Width / 1000.0F, Bounds.Height / 700.0F)
        batch.DrawText(value, Box(x, y, 1, 1).Location, font, Math.Max(1.0F, size * scale), tint)
    End Sub
    ''' <summary>
    ''' Uses a loop rather than a single check, so a long frame gap fires every cue that became due,
    ''' in order and each exactly once.
    ''' </summary>
    Private Sub PlayFinaleCues(t As Double)
        Do While nextFinaleCue < finaleCues.Length AndAlso t >= finaleCues(nextFinaleCue).Time
            ui.Sounds?.Play(finaleCues(nextFinaleCue).Cue)
            nextFinaleCue += 1
        Loop
    End Sub
    ''' <summary>
    ''' Runs on the elapsed seconds alone, with no state of its own, so the same t always gives the
    ''' same picture; Advance separately triggers the matching sounds.
    ''' </summary>
    Friend Sub DrawFinale(batch As DrawingBatch, t As Double)
        Dim region = Box(0, 0, 1000, 540)
        batch.PushClip(region)
        ' The backdrop starts at 124% zoom and settles to 100% over the first 20 seconds.
        Dim zoom = 1.24 - 0.24 * Progress(t, 0, 20)
        ' Keeps the image's 1672:941 aspect and covers the region on both axes. The 0.81 factor
        ' keeps most of any overflow above the region, so the lower part stays in view.
        Dim width = CInt(Math.Max(region.Width, region.Height * 1672 / 941.0) * zoom)
        Dim height = CInt(width * 941 / 1672.0)
        Dim image = New Rectangle(region.X + (region.Width - width) \ 2,
            region.Y + CInt((region.Height - height) * 0.81), width, height)
        batch.DrawSprite(219, image)
        ' Overlay alpha is 45 at the start and falls to 0 by 7 seconds. From 46 to 56 seconds
        ' darkness adds up to 137, so the total never exceeds 137 after the opening fade.
        Dim darkness = Progress(t, 46, 10)
        batch.FillRectangle(region,
            Color.FromArgb(CInt(45 * (1 - Progress(t, 0, 7)) + darkness * 137), 20, 33, 73))
        For row = 0 To 2
            ' Each of three rows drifts right by 10% of the image width, starting 1.7 seconds
            ' after the row before; positions are fractions of the image, so they follow the zoom.
            Dim lift = Progress(t, 1 + row * 1.7, 17)
            Dim x = image.X + CInt(image.Width * (0.32 + row * 0.09 + 0.1 * lift))
            Dim y = image.Y + CInt(image.Height * (0.708 + row * 0.022) +
                Math.Sin(t * 2 + row) * 1.5)
            Dim size = Math.Max(5, CInt(image.Width * (0.04 + row * 0.01)))
            Dim bg = UnitArt.GetSpriteId(If(row = 1, 22, 23), UnitSpriteAnimation.Movement,
                CInt(Math.Floor(t * 6 + row)) Mod 4)
            batch.DrawSprite(bg, New Rectangle(x - size \ 2, y - size, size, size))
        Next
        For shell As Integer = 0 To 9
            ' Age measures the time since shell start; shells are drawn only during their 2.6
            ' second life.
            Dim age = t - FirstFirework - shell * ShellInterval
            If age < 0 OrElse age > 2.6 Then Continue For
            ' Mod binds tighter than +, so positions scatter as 120 + (197k Mod 765) and 76 + (37k
            ' Mod 137); shell 4 lands at (143, 87).
            Dim place = Box(120 + shell * 197 Mod 765, 76 + shell * 37 Mod 137, 1, 1).Location
            VictoryWindow.DrawFirework(batch, place.X, place.Y, Box(0, 370, 1, 1).Y, age, shell Mod 5,
                Math.Min(Bounds.Width / 990.0F, Bounds.Height / 640.0F), shellColours(shell Mod 4), Color.Ivory)
        Next
        ' Planes are drawn before the parade so the ground scene covers any overlap.
        DrawFlypast(batch, t)
        DrawHarbourParade(batch, t)
        If t >= 43 AndAlso t < 53 Then
            ' The statue grows over 0.8 seconds from 43 s and shrinks over 1.2 seconds from 51.8
            ' s; the outer guard hides it entirely outside 43 to 53 seconds.
            Dim solder = Progress(t, 43, 0.8) * (1 - Progress(t, 51.8, 1.2))
            Dim statueSize = CInt(198 * solder)
            batch.DrawSprite(214, Box(686 - CInt(statueSize * 0.36), 526 - statueSize,
                CInt(statueSize * 0.73), statueSize))
            If t >= 43.8 AndAlso t < 51.8 Then batch.DrawSprite(215, Box(734, 317, 196, 67))
        End If
        ' The clip is popped only after the star, so the star and fireworks never spill over the
        ' caption panel.
        If t >= 64 Then DrawAzureStar(batch, t)
        batch.PopClip()
        ' Keeps the last verse whose Time has been reached: at 25 seconds this is the entry at 20;
        ' before 10 seconds it is the sentinel.
        Dim verse = verses(0)
        For Each candidate In verses
            If t < candidate.Time Then Exit For
            verse = candidate
        Next
        Dim field = Color.FromArgb(16, 29, 46)
        batch.FillRectangle(Box(0, 540, 1000, 160), field)
        batch.FillRectangle(Box(0, 540, 1000, 3), Color.FromArgb(220, 178, 98))
        Write(batch, "AZURE ISLANDS    /    CAMPAIGN VICTORY", 39, 551, 14, Color.Wheat)
        Dim shownTitle = If(verse.Time = 0, notes.VictoryTitle, verse.Title)
        Dim shownLine1 = If(verse.Time = 0, notes.Victory1, verse.Line1)
        Dim shownLine2 = If(verse.Time = 0, notes.Victory2, verse.Line2)
        Write(batch, shownTitle, 37, 571, 34, Color.FloralWhite, "Georgia")
        Write(batch, shownLine1, 39, 623, 19, Color.FloralWhite)
        Write(batch, shownLine2, 39, 652, 19, Color.FloralWhite)
        ' For 0.55 seconds after each verse change, a field-coloured box fades from opaque to
        ' clear over the text; midway its alpha is CInt(127.5) = 128.
        If verse.Time > 0 AndAlso t < verse.Time + 0.55 Then
            batch.FillRectangle(Box(0, 571, 750, 123),
                Color.FromArgb(CInt(255 * (1 - Progress(t, verse.Time, 0.55))), field))
        End If
    End Sub
    ''' <summary>
    ''' Twelve units, three columns by four rows, enter from x -56. Each starts 1.15 seconds after
    ''' the column before and 0.22 seconds after the row before, and walks to its target over 9.5
    ''' seconds. The last starts at 21.46 seconds and stops at 30.96.
    ''' </summary>
    Private Sub DrawHarbourParade(batch As DrawingBatch, t As Double)
        For column = 0 To 2
            For row = 0 To 3
                Dim time = 18.5 + column * 1.15 + row * 0.22
                If t < time Then Continue For
                Dim part = Progress(t, time, 9.5)
                Dim target = 248 + row * 119 + column * 22
                Dim x = -56 + CInt((target + 56) * part)
                ' Row 3 uses art 4, 5 and 6 by column; the other rows use art 0.
                Dim art = If(row = 3, 4 + column, 0)
                Dim foot = 478 + column * 21
                Dim size = 72 + column * 8
                batch.FillRectangle(Box(x - 15, foot - 4, 30, 4), Color.FromArgb(98, 36, 34, 48))
                DrawUnit(batch, art, x, foot, size,
                    If(part < 1, UnitSpriteAnimation.Movement, UnitSpriteAnimation.Idle),
                    t + column + row * 0.31)
            Next
        Next
        ' The standard rises between 25 and 29 seconds, after most of the parade has arrived.
        Dim statue = Progress(t, 25, 4)
        If statue > 0 Then DrawStandard(batch, 216, 511 - CInt(109 * statue), t)
        ' Two sprites slide in from opposite edges over 5 seconds, starting at 10.2 and 11.5
        ' seconds; their bob shrinks from 4 units to 1 as they settle.
        For i = 0 To 1
            Dim p = Progress(t, 10.2 + i * 1.3, 5)
            If p = 0 Then Continue For
            Dim x = If(i = 0, -146 + CInt(170 * p), 1000 - CInt(166 * p))
            Dim bob = CInt((1 + 3 * (1 - p)) * Math.Sin(t * 4 + i))
            batch.DrawSprite(If(i = 0, 220, 221), Box(x, 378 - bob, 147, 145 + bob))
        Next
    End Sub
    ''' <summary>
    ''' One pass over 8.5 seconds from x -190 to 1400, climbing 111 units with an 11-unit sine swell
    ''' midway.
    ''' </summary>
    Private Sub DrawFlypast(batch As DrawingBatch, t As Double)
        Dim p = (t - FlypastStart) / 8.5
        If p < 0 OrElse p > 1 Then Exit Sub
        ' A V of five planes: each step away from the leader trails 102 units behind, sits 30
        ' units lower and widens by 12 units, from 119 at offset -2 to 167 at offset 2.
        For offset = -2 To 2
            Dim lag = Math.Abs(offset)
            Dim x = CInt(-190 + p * 1590) - lag * 102
            Dim y = CInt(216 - 111 * p + 11 * Math.Sin(p * Math.PI)) + offset * 30
            Dim width = 143 + offset * 12
            ' Ten smoke puffs behind each plane, thickening and fading from alpha 143 to 35; the
            ' leader's trail is tinted Wheat, the others AliceBlue.
            For puff = 1 To 10
                Dim px = x - puff * 10
                batch.FillRectangle(Box(px, y + width \ 4 + puff * 2, 12, 2 + puff \ 4),
                    Color.FromArgb(155 - puff * 12, If(offset = 0, Color.Wheat, Color.AliceBlue)))
            Next
            batch.DrawSprite(115, Box(x, y, width, CInt(width * 452 / 1038)))
        Next
    End Sub
    ''' <summary>
    ''' From 64 seconds the star drops from centre y -32 to 137 over 3 seconds.
    ''' </summary>
    Private Sub DrawAzureStar(batch As DrawingBatch, t As Double)
        Dim rise = Progress(t, 64, 3)
        Dim centreY = 137 - CInt((1 - rise) * 169)
        Dim faceColour = Color.FromArgb(252, 204, 100)
        Dim shadowColour = Color.FromArgb(171, 106, 49)
        ' Ten sparkles appear one every 0.55 seconds from 66 s, on an arc from 1.1π to 1.9π, where
        ' the sine is negative, so they sit above the star.
        For tip = 0 To 9
            If t < 66 + tip * 0.55 Then Continue For
            Dim angle = Math.PI * (1.1 + tip * 0.8 / 9)
            Dim x = 500 + CInt(119 * Math.Cos(angle))
            Dim y = centreY + CInt(92 * Math.Sin(angle))
            batch.FillRectangle(Box(x - 5, y - 1, 11, 3), faceColour)
            batch.FillRectangle(Box(x - 1, y - 5, 3, 11), Color.Cornsilk)
        Next
        ' Ribbon under the star: 36 rows narrowing from half-width 25 to 14, with a Wheat stripe
        ' to the right of centre.
        For y = 0 To 35
            Dim width = 25 - y \ 3
            batch.FillRectangle(Box(500 - width, centreY - 54 + y, 2 * width, 2),
                Color.FromArgb(43, 101, 156))
            batch.FillRectangle(Box(505, centreY - 54 + y, 4, 2), Color.Wheat)
        Next
        ' Each band is drawn twice: a shadow 3 units lower first, then the face. Bands above y -4
        ' use the lighter colour as a highlight.
        For Each band In starBands
            batch.FillRectangle(Box(500 + band.X, centreY + band.Y + 3, band.Width, 2), shadowColour)
            batch.FillRectangle(Box(500 + band.X, centreY + band.Y, band.Width, 2),
                If(band.Y < -4, Color.LemonChiffon, faceColour))
        Next
    End Sub
    ''' <summary>
    ''' Scanline-fills a ten-point star, outer radius 30 and inner 13, centred on the origin. For
    ''' each row y from -30 to 30 it gathers the x values where polygon edges cross the row, sorts
    ''' them and pairs them into spans.
    ''' </summary>
    Private Shared Function MakeStarBands() As Rectangle()
        Dim bands As New List(Of Rectangle)
        For y = -30 To 30
            Dim points As New List(Of Single)
            ' Starting at (0, -30) equals tip 10's vertex, so the loop closes the polygon.
            Dim previous As New PointF(0, -30)
            For tip = 1 To 10
                Dim angle = tip * Math.PI / 5 - Math.PI / 2
                Dim radius = If(tip Mod 2 = 0, 30, 13)
                Dim current As New PointF(CSng(radius * Math.Cos(angle)), CSng(radius * Math.Sin(angle)))
                ' One strict > per end counts a vertex that lies exactly on the row only once. At
                ' y = -30 both edges meet at x 0, giving a zero-width span that the width clamp
                ' below turns into 1.
                If (previous.Y > y) <> (current.Y > y) Then _
                    points.Add(previous.X + (current.X - previous.X) * (y - previous.Y) / (current.Y - previous.Y))
                previous = current
            Next
            points.Sort()
            For pair = 0 To points.Count - 2 Step 2
                Dim left = CInt(points(pair))
                Dim width = Math.Max(1, CInt(points(pair + 1)) - left)
                bands.Add(New Rectangle(left, y, width, 2))
            Next
        Next
        Return bands.ToArray()
    End Function
    ''' <summary>
    ''' Level 7 scene. A wheel of ten spokes turns at 0.6 radians per second, and rim segments join
    ''' each spoke tip to the next one, π/5 radians on.
    ''' </summary>
    Private Sub Splitbank(batch As DrawingBatch, t As Double, briefing As Boolean)
        batch.DrawSprite(194, Box(0, 170, 1000, 405))
        batch.FillRectangle(Box(0, 454, 1000, 116), Color.FromArgb(51, 99, 110))
        For i = 0 To 29
            ' Thirty ripples scroll right at 19 units per second and wrap at 1000; Mod binds
            ' before +, giving rows 465 + (13i Mod 101) and widths 20 + (i Mod 17).
            Dim x = (67 * i + CInt(t * 19)) Mod 1000
            batch.FillRectangle(Box(x, 465 + i * 13 Mod 101, 20 + i Mod 17, 2),
                Color.FromArgb(105, 166, 207, 187))
        Next
        batch.DrawSprite(120, Box(688, 308, 191, 176))
        For tooth = 0 To 9
            Dim angle = t * 0.6 + tooth * Math.PI / 5
            Dim x = 777 + CInt(36 * Math.Cos(angle))
            Dim y = 463 + CInt(36 * Math.Sin(angle))
            Stroke(batch, 777, 463, x, y, 4, Color.SaddleBrown)
            Stroke(batch, x, y, 777 + CInt(36 * Math.Cos(angle + 0.6283185307179586)),
                463 + CInt(36 * Math.Sin(angle + 0.6283185307179586)), 6, Color.Peru)
        Next
        ' Only during briefings do planks 10 to 14 sag after 2.4 seconds. Plank 12 drops 3 × 14 =
        ' 42 units and planks 10 and 14 drop 14, while the crossing unit sinks with them by up to
        ' 27.
        Dim cable = If(briefing, Progress(t, 2.4, 0.7), 0)
        For i = 0 To 22
            Dim sagging = If(i >= 10 AndAlso i <= 14, CInt(cable * (3 - Math.Abs(12 - i)) * 14), 0)
            batch.FillRectangle(Box(12 + i * 29, 443 + sagging, 28, 12), Color.SaddleBrown)
            batch.FillRectangle(Box(12 + i * 29, 443 + sagging, 28, 3), Color.BurlyWood)
            If i Mod 4 = 1 Then batch.FillRectangle(Box(16 + i * 29, 455, 8, 63), Color.FromArgb(92, 63, 47))
        Next
        If briefing Then
            DrawUnit(batch, 11, 620 - CInt(244 * Progress(t, 0, 2.5)),
                450 + CInt(27 * cable), 167, UnitSpriteAnimation.Movement, t, True)
            Exit Sub
        End If
        ' Debrief: a unit moves from x 643 to 38 over 6 seconds, carrying four passenger blocks
        ' that follow the same x.
        Dim pickup = 643 - CInt(605 * Progress(t, 0.2, 6))
        DrawUnit(batch, 2, pickup, 448, 142, UnitSpriteAnimation.Movement, t, True)
        For passenger = 0 To 3
            batch.FillRectangle(Box(pickup + 4 + 8 * passenger, 384 - (passenger Mod 2) * 4, 10, 12), Color.Wheat)
        Next
        DrawVillager(batch, 677, 456, t, Color.OliveDrab)
    End Sub
    ''' <summary>
    ''' Level 8 scene. In the briefing, each of two rows loops every 4 seconds, the second 2 seconds
    ''' out of phase. Rows show the attack pose for the first 0.45 seconds of each loop and a
    ''' two-segment beam toward (508, 449) for the first 0.25 seconds.
    ''' </summary>
    Private Sub Foundry(batch As DrawingBatch, t As Double, briefing As Boolean)
        batch.DrawSprite(195, Box(0, 165, 1000, 432))
        batch.DrawSprite(120, Box(470, 340, 140, 132))
        If briefing Then
            For row = 0 To 1
                Dim blockX = 198 + row * 567
                Dim blockY = 510 - row * 35
                Dim part = (t + row * 2) Mod 4
                DrawUnit(batch, 18, blockX + 80, blockY - 5, 85, UnitSpriteAnimation.Idle, t)
                DrawUnit(batch, 19, blockX, blockY, 130,
                    If(part < 0.45, UnitSpriteAnimation.Attack, UnitSpriteAnimation.Idle), t, row = 1)
                If part < 0.25 Then
                    Dim muzzle = blockX + If(row = 0, 34, -34)
                    Stroke(batch, muzzle, blockY - 62, (muzzle + 508) \ 2, 388, 5, Color.SkyBlue)
                    Stroke(batch, (muzzle + 508) \ 2, 388, 508, 449, 3, Color.White)
                End If
            Next
            Exit Sub
        End If
        batch.FillRectangle(Box(352, 310, 12, 201), Color.SaddleBrown)
        batch.FillRectangle(Box(526, 310, 12, 201), Color.SaddleBrown)
        batch.FillRectangle(Box(350, 302, 190, 13), Color.Sienna)
        ' Debrief: the hanging shape swings ±12 units, and its rope end and line move with the
        ' same lift value.
        Dim lift = CInt(12 * Math.Sin(t * 3))
        Dim ballX = 445 + lift
        Stroke(batch, 445, 314, ballX, 340, 5, Color.SaddleBrown)
        For [step] = 0 To 8
            ' Widths 15 + step²\4 give a shape that flares toward the bottom.
            Dim width = 15 + [step] * [step] \ 4
            batch.FillRectangle(Box(ballX - width, 338 + 5 * [step], 2 * width, 6),
                If([step] Mod 4 = 0, Color.Goldenrod, Color.DarkGoldenrod))
        Next
        batch.FillRectangle(Box(ballX - 5 - lift, 384, 10, 8), Color.SaddleBrown)
        Stroke(batch, ballX + 21, 367, 526, 454 + lift, 2, Color.Wheat)
        DrawVillager(batch, 520, 495, t, Color.IndianRed)
        DrawUnit(batch, 5, 662, 513, 105, UnitSpriteAnimation.Idle, t, True)
    End Sub
    ''' <summary>
    ''' Level 9 scene: the briefing darkens the view and two units move left in a staggered pair;
    ''' the debrief shows four boats drifting right by 308 units, each starting 0.5 seconds after
    ''' the one before.
    ''' </summary>
    Private Sub PearlNarrows(batch As DrawingBatch, t As Double, briefing As Boolean)
        batch.DrawSprite(197, Box(0, 171, 1000, 445))
        If briefing Then
            batch.FillRectangle(Box(0, 219, 1000, 351), Color.FromArgb(150, 18, 30, 65))
            batch.DrawSprite(209, Box(740, 232, 60, 60))
            For i = 0 To 1
                DrawUnit(batch, 27, 820 - CInt(380 * Progress(t, i * 0.4, 5)) - i * 266,
                    467 + i * 57, 123 + i * 25, UnitSpriteAnimation.Movement, t + i, True)
            Next
            Buoy(batch, 633, 522, t)
            Exit Sub
        End If
        For i = 0 To 3
            FishingBoat(batch, 113 + 113 * i + CInt(308 * Progress(t, i * 0.5, 5)), 462 + i * 16, t + i)
        Next
        DrawUnit(batch, 23, 714 + CInt(112 * Progress(t, 0, 7)), 484, 136,
            UnitSpriteAnimation.Movement, t)
    End Sub
    ''' <summary>
    ''' Level 10 has the same scene for briefing and debrief, which is why no briefing flag is
    ''' passed.
    ''' </summary>
    Private Sub CrownGate(batch As DrawingBatch, t As Double)
        batch.DrawSprite(219, Box(0, 134, 1000, 470))
        batch.FillRectangle(Box(0, 219, 1000, 351), Color.FromArgb(108, 27, 35, 64))
        DrawUnit(batch, 29, 407 + CInt(84 * Progress(t, 0, 6)), 466, 77,
            UnitSpriteAnimation.Movement, t)
        DrawUnit(batch, 19, 777, 532, 137, UnitSpriteAnimation.Idle, t, True)
        DrawUnit(batch, 17, 889 - CInt(66 * Progress(t, 0, 3)), 548, 94,
            UnitSpriteAnimation.Movement, t, True)
    End Sub
    ''' <summary>
    ''' Clamped smoothstep from 0 to 1 over [start, start + duration]: with start 0 and duration 2,
    ''' 0.5 seconds gives 0.25² × 2.5 = 0.15625, and 1 second gives 0.5.
    ''' </summary>
    Private Shared Function Progress(seconds As Double, start As Double,
        duration As Double) As Double
        Dim p = Math.Max(0, Math.Min(1, (seconds - start) / duration))
        Return p * p * (3 - 2 * p)
    End Function
    ''' <summary>
    ''' Levels outside 2 to 10 match no case and draw only an empty clipped window.
    ''' </summary>
    Private Sub DrawMissionScene(batch As DrawingBatch, seconds As Double, briefing As Boolean)
        Dim window = Box(0, 219, 1000, 351)
        batch.PushClip(window)
        Select Case level
            Case 2 : Orchard(batch, seconds, briefing)
            Case 3 : ReedBridge(batch, seconds, briefing)
            Case 4 : Switchyard(batch, seconds, briefing)
            Case 5 : LanternSound(batch, seconds, briefing)
            Case 6 : LastLight(batch, seconds, briefing)
            Case 7 : Splitbank(batch, seconds, briefing)
            Case 8 : Foundry(batch, seconds, briefing)
            Case 9 : PearlNarrows(batch, seconds, briefing)
            Case 10 : CrownGate(batch, seconds)
        End Select
        batch.PopClip()
    End Sub
    ''' <summary>
    ''' Converts the end points and line width to pixels and clips the line to the scene window; the
    ''' width is at least 1 pixel.
    ''' </summary>
    Private Sub Stroke(batch As DrawingBatch, x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer,
    width As Integer, tint As Color)
        MapOverlayStroke.DrawLine(batch, Box(0, 219, 1000, 351), Box(x1, y1, 1, 1).Location,
            Box(x2, y2, 1, 1).Location, Math.Max(1, Box(0, 0, width, width).Width), tint)
    End Sub
    ''' <summary>
    ''' Level 2 scene. In the briefing, two units cross from right to left over 5 seconds while
    ''' their foot dips by up to 143 units mid-crossing.
    ''' </summary>
    Private Sub Orchard(batch As DrawingBatch, t As Double, briefing As Boolean)
        batch.DrawSprite(194, Box(0, 185, 1000, 422))
        batch.DrawSprite(120, Box(694, 313, 144, 144))
        If briefing Then
            Dim arrival = Progress(t, 0.2, 4.4)
            Dim toss = Progress(t, 0, 5)
            DrawUnit(batch, 2, 717 - CInt(570 * arrival), 508, 125,
                UnitSpriteAnimation.Movement, t, True)
            For i = 0 To 1
                Dim flightPart = Math.Sin(toss * Math.PI)
                DrawUnit(batch, 3, 955 - CInt(880 * toss) + i * 111,
                    312 + CInt(143 * flightPart) - i * 48, 112 - i * 20, UnitSpriteAnimation.Movement,
                    t + i * 0.2, True)
            Next
            Exit Sub
        End If
        ' Debrief: the walker reaches x 570 by 3.2 seconds, then between 3 and 4.3 seconds the
        ' envelope travels 92 units right along a 25-unit arc.
        Dim walk = Progress(t, 0, 3.2)
        Dim handOver = Progress(t, 3, 1.3)
        DrawUnit(batch, 2, 30 + CInt(540 * walk), 506, 135, UnitSpriteAnimation.Movement, t)
        DrawVillager(batch, 687, 502, t, Color.IndianRed)
        DrawEnvelope(batch, 573 + CInt(92 * handOver),
            443 - CInt(25 * Math.Sin(handOver * Math.PI)))
        DrawVillager(batch, 760, 510, t + 0.24, Color.DarkSeaGreen)
    End Sub
    Private Sub DrawEnvelope(batch As DrawingBatch, x As Integer, y As Integer)
        batch.FillRectangle(Box(x - 12, y, 24, 16), Color.Bisque)
        Stroke(batch, x - 12, y, x, y + 8, 2, Color.Sienna)
        Stroke(batch, x, y + 8, x + 12, y, 2, Color.Sienna)
    End Sub
    ''' <summary>
    ''' Level 3 scene with reeds, scrolling ripples, a plank deck and six posts, under a span of 15
    ''' segments.
    ''' </summary>
    Private Sub ReedBridge(batch As DrawingBatch, t As Double, briefing As Boolean)
        batch.DrawSprite(194, Box(0, 171, 1000, 400))
        batch.FillRectangle(Box(0, 419, 1000, 151), Color.FromArgb(234, 49, 100, 107))
        For i = 0 To 19
            Dim rx = i * 51 + 9
            ' Mod binds before the minus, so reed tips alternate between 408 and 395.
            Dim ry = 408 - i * 13 Mod 26
            Stroke(batch, rx, 427, rx - 5, ry, 3, Color.OliveDrab)
            Stroke(batch, rx + 2, 427, rx + 9, ry + 5, 2, Color.DarkOliveGreen)
        Next
        For i = 0 To 14
            Dim ripple = (i * 83 + CInt(t * 22 Mod 83)) Mod 1000
            batch.FillRectangle(Box(ripple, 468 + i * 29 Mod 94, 28, 3),
                Color.FromArgb(120, 157, 203, 199))
        Next
        batch.FillRectangle(Box(0, 449, 1000, 10), Color.FromArgb(71, 49, 42))
        For i = 0 To 31
            batch.FillRectangle(Box(32 * i, 438, 31, 13), If(i Mod 2 = 0, Color.Sienna, Color.SaddleBrown))
            batch.FillRectangle(Box(32 * i, 438, 31, 3), Color.Peru)
        Next

        For i = 0 To 5
            Dim mast = 57 + 178 * i
            Stroke(batch, mast + 9, 501, mast + 64, 458, 6, Color.FromArgb(106, 77, 55))
            Stroke(batch, mast + 9, 501, mast - 42, 458, 6, Color.FromArgb(106, 77, 55))
            batch.FillRectangle(Box(mast, 452, 18, 85), Color.FromArgb(92, 67, 52))
            batch.FillRectangle(Box(mast + 2, 454, 3, 80), Color.FromArgb(129, 96, 64))
        Next
        ' The span's tilt, up to 120 units at its right end, runs from full to none between 0.4
        ' and 2.4 seconds in the briefing, and from none to full between 0.55 and 2.2 seconds in
        ' the debrief.
        Dim repair = If(briefing, 1 - Progress(t, 0.4, 2), Progress(t, 0.55, 1.65))
        For i = 0 To 14
            Dim p = i / 14
            Dim y = 384 + CInt(22 * Math.Sin(Math.PI * p) + 120 * repair * p)
            batch.FillRectangle(Box(420 + 8 * i, y, 9, 6), If(i Mod 2 = 0, Color.SlateGray, Color.LightGray))
        Next
        batch.FillRectangle(Box(415, 371, 9, 67), Color.SaddleBrown)
        batch.FillRectangle(Box(534, 371, 9, 67), Color.SaddleBrown)
        If briefing Then
            DrawVillager(batch, 330, 444, t * 0.28, Color.DarkSeaGreen)
            DrawUnit(batch, 13, 775 - CInt(172 * Progress(t, 0, 2.8)), 448, 138,
                UnitSpriteAnimation.Movement, t, True)
            Exit Sub
        End If
        DrawUnit(batch, 0, 398, 446, 90, UnitSpriteAnimation.Idle, t)
        ' Debrief: three villagers walk 468 units right, starting 0.25 seconds apart from 1.65
        ' seconds.
        For i = 0 To 2
            DrawVillager(batch, 277 - 72 * i + CInt(468 * Progress(t, 1.65 + i * 0.25, 3.6)),
                451, t * 0.7 + i, {Color.Goldenrod, Color.IndianRed, Color.DarkSeaGreen}(i))
        Next
    End Sub
    ''' <summary>
    ''' Level 4 scene; the tint alpha is 45 for the briefing and 124 for the debrief.
    ''' </summary>
    Private Sub Switchyard(batch As DrawingBatch, t As Double, briefing As Boolean)
        batch.DrawSprite(195, Box(0, 180, 1000, 440))
        batch.FillRectangle(Box(0, 219, 1000, 351),
            Color.FromArgb(If(briefing, 45, 124), 24, 37, 65))
        For i = 0 To 2
            batch.DrawSprite(120, Box(54 + i * 124, 334 + i * 8, 139, 139))
        Next
        If briefing Then
            DrawUnit(batch, 18, 938 - CInt(143 * Progress(t, 0, 2)), 467, 107,
                UnitSpriteAnimation.Movement, t, True)
            ' The briefing repeats every 3.8 seconds: attack pose from 1.8 to 2.3 seconds, and a
            ' three-segment beam from 1.95 to 2.33 seconds whose middle points jitter up to 12
            ' units.
            Dim cycle = t Mod 3.8
            DrawUnit(batch, 19, 674, 483, 144,
                If(cycle > 1.8 AndAlso cycle < 2.3, UnitSpriteAnimation.Attack, UnitSpriteAnimation.Idle),
                t, True)
            If cycle > 1.95 AndAlso cycle < 2.33 Then
                Dim flash = CInt(12 * Math.Sin(t * 60))
                Stroke(batch, 634, 417, 474, 391 + flash, 5, Color.LightCyan)
                Stroke(batch, 474, 391 + flash, 461, 411 + flash, 5, Color.LightSkyBlue)
                Stroke(batch, 461, 411 + flash, 315, 436, 4, Color.White)
            End If
            Exit Sub
        End If
        Stroke(batch, 331, 474, 681, 489, 4, Color.FromArgb(59, 53, 52))
        DrawUnit(batch, 18, 713, 499, 103, UnitSpriteAnimation.Idle, t)
        DrawUnit(batch, 0, 788, 509, 93, UnitSpriteAnimation.Idle, t, True)
        For i = 0 To 2
            ' Debrief: markers appear over the three sprites from the last to the first, at 1,
            ' 1.85 and 2.7 seconds, and stay.
            Dim hitTime = 1 + (2 - i) * 0.85
            If t < hitTime Then Continue For
            Dim x = 115 + i * 124
            Dim y = 432 + i * 8
            batch.FillRectangle(Box(x - 4, y - 4, 23, 19), Color.FromArgb(75, 255, 194, 67))
            batch.FillRectangle(Box(x, y, 12, 9), Color.Gold)
        Next
    End Sub
    ''' <summary>
    ''' The bob phase depends on x, so buoys at different positions rise and fall out of step; y is
    ''' a local copy.
    ''' </summary>
    Private Sub Buoy(batch As DrawingBatch, x As Integer, y As Integer, t As Double)
        y += CInt(4 * Math.Sin(t * 2 + x / 80))
        batch.FillRectangle(Box(x - 10, y, 21, 8), Color.IndianRed)
        batch.FillRectangle(Box(x - 3, y - 23, 6, 24), Color.FloralWhite)
        batch.FillRectangle(Box(x - 5, y - 29, 10, 7), Color.Gold)
    End Sub
    ''' <summary>
    ''' Level 5 scene. Only the third buoy moves, by up to (100, 74): outward during the briefing
    ''' and back during the debrief.
    ''' </summary>
    Private Sub LanternSound(batch As DrawingBatch, t As Double, briefing As Boolean)
        batch.DrawSprite(197, Box(0, 180, 1000, 443))
        Dim shift = If(briefing, Progress(t, 1, 3.2), 1 - Progress(t, 0.3, 3.8))
        For i = 0 To 3
            Buoy(batch, 283 + i * 126 + If(i = 2, CInt(100 * shift), 0),
                459 - 11 * i + If(i = 2, CInt(74 * shift), 0), t)
        Next
        If briefing Then
            Dim march = Progress(t, 0.1, 3.1)
            ' The briefing unit travels 480 units right in its attack pose and rises up to 102
            ' units midway along a sine arc.
            DrawUnit(batch, 25, 311 + CInt(480 * march), 554 - CInt(102 * Math.Sin(Math.PI * march)), 147, UnitSpriteAnimation.Attack, t)
            Exit Sub
        End If
        ' In the debrief, the unit and three boats share one 5.6 second journey, so they keep
        ' their spacing while moving right.
        Dim journey = Progress(t, 0, 5.6)
        DrawUnit(batch, 23, 448 + CInt(395 * journey), 466, 130, UnitSpriteAnimation.Movement, t)
        For i = 0 To 2
            FishingBoat(batch, 252 - 117 * i + CInt(363 * journey), 476 + 14 * i, t + i)
        Next
    End Sub
    ''' <summary>
    ''' A hull of two layers, a 51-unit mast and a sail of eight strips widening downward from 4 to
    ''' 32 units.
    ''' </summary>
    Private Sub FishingBoat(batch As DrawingBatch, x As Integer, y As Integer, t As Double)
        y += CInt(4 * Math.Sin(t * 2))
        batch.FillRectangle(Box(x - 38, y, 76, 7), Color.SaddleBrown)
        batch.FillRectangle(Box(x - 31, y + 7, 60, 7), Color.FromArgb(64, 52, 49))
        batch.FillRectangle(Box(x, y - 50, 3, 51), Color.SaddleBrown)
        For i = 0 To 7
            batch.FillRectangle(Box(x + 3, y - 48 + 5 * i, 4 + 4 * i, 5), Color.Cornsilk)
        Next
    End Sub
    ''' <summary>
    ''' Level 6 scene with three lamp towers under a dark tint; each lit tower adds five sweeping
    ''' beam strokes and lamp reflections.
    ''' </summary>
    Private Sub LastLight(batch As DrawingBatch, t As Double, briefing As Boolean)
        batch.DrawSprite(197, Box(0, 180, 1000, 450))
        batch.FillRectangle(Box(0, 219, 1000, 351), Color.FromArgb(167, 18, 29, 55))
        For tower = 0 To 2
            Dim x = 152 + tower * 337
            Dim y = 461 - (tower Mod 2) * 58
            ' Briefing: tower 0 stays lit, tower 2 goes dark at 0.95 seconds and tower 1 at 1.9.
            ' Debrief: tower k lights at k × 1.15 seconds, so at 0, 1.15 and 2.3.
            Dim lit = If(briefing, tower = 0 OrElse t < (3 - tower) * 0.95, t >= tower * 1.15)
            For base = 0 To 5
                Dim width = 28 + base * 10
                batch.FillRectangle(Box(x - width, y - 13 + base * 4, width * 2 + base * 3, 5),
                    Color.FromArgb(71 - 5 * base, 76 - 4 * base, 71 - 3 * base))
            Next
            For cap = 0 To 5
                batch.FillRectangle(Box(x - 13 - cap, y - 85 + cap * 14, 26 + cap * 2, 15),
                    If(cap Mod 3 = 1, Color.IndianRed, Color.LightGray))
            Next
            batch.FillRectangle(Box(x + 9, y - 82, 5, 77), Color.FromArgb(80, 40, 47, 58))
            batch.FillRectangle(Box(x - 5, y - 15, 9, 14), Color.FromArgb(41, 47, 56))
            batch.FillRectangle(Box(x - 19, y - 88, 38, 4), Color.FromArgb(51, 49, 54))
            batch.FillRectangle(Box(x - 14, y - 99, 28, 11),
                If(lit, Color.LemonChiffon, Color.DimGray))
            For bar = -1 To 1
                batch.FillRectangle(Box(x + bar * 12, y - 99, 2, 11), Color.DimGray)
            Next
            For tile = 0 To 3
                batch.FillRectangle(
                    Box(x - 4 - 4 * tile, y - 111 + 3 * tile, 8 + 8 * tile, 3),
                    Color.FromArgb(97, 68, 66))
            Next
            If lit Then
                ' The beam end swings ±151 units horizontally; adding the tower index to the phase
                ' keeps the towers from sweeping together.
                Dim beam = Math.Sin(t * 1.8 + tower)
                For offset = -2 To 2
                    Stroke(batch, x, y - 92, x + CInt(151 * beam), y - 94 + offset * 5, 4,
                        Color.FromArgb(78, 255, 232, 164))
                Next
                For ripple = 0 To 4
                    Dim ripx = x + CInt(7 * Math.Sin(t * 2 + ripple))
                    batch.FillRectangle(Box(ripx - 9, y + 16 + ripple * 6, 20 - ripple * 3, 2),
                        Color.FromArgb(93, 255, 229, 150))
                Next
            End If
        Next
        If briefing Then
            DrawUnit(batch, 29, 878 - CInt(344 * Progress(t, 0, 5)), 507, 142, UnitSpriteAnimation.Movement, t, True)
            Exit Sub
        End If
        ' Debrief: three boats drift right together from 2.4 seconds, the farther ones by less,
        ' 102, 87 and 72 units.
        For i = 0 To 2
            FishingBoat(batch, 72 + i * 290 + CInt((102 - i * 15) * Progress(t, 2.4, 3)),
                493 + i * 17, t + i)
        Next
    End Sub
End Class
