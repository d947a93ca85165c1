' Drives the game's screen flow one frame at a time and passes gameplay calls straight through to
' the player session and the graphics engine. The Friend request and open methods only record one
' pending request, plus any payload. UpdateFrame applies that request after routing the polled
' input, then picks music and lays out the new screen. Each frame it also handles artwork rebuilds
' and mode switches, lets the active screen prepare and draw, and returns a FrameDecision whose
' first argument is the next frame delay.
Imports System.Drawing
Imports LORDETRA.Core

''' <summary>
''' Owns the ordered screen sequence: it starts with the main menu, never jumps
''' from a screen back to an unnamed default, and closes only after a screen asks
''' for a quit request to be honored.
''' </summary>
Public NotInheritable Class OperationalCityUserInterfaceEngine
    Inherits UserInterfaceEngineBase

    Public Const GameTitle As String = "Junior General: Monstrous New World"

    Public Property ShowKeyboardMapHints As Boolean = True

    ''' <summary>
    ''' Delay, in milliseconds, returned when Render reports failure so the frame is tried again
    ''' shortly.
    ''' </summary>
    Private Const RetryDelayMilliseconds As Integer = 50
    Private ReadOnly graphics As GraphicsEngine
    Private ReadOnly playerSession As IPlayerGameSession
    Private ReadOnly animateTrees As Boolean
    Friend ReadOnly Sounds As SoundEffectsPlayer
    Private ReadOnly drawing As New DrawingBatch()

    ''' <summary>The Cancel/Leave prompt layered over the active screen while it
    ''' is open.</summary>
    Private leavePrompt As MainMenuConfirmationWindow

    ''' <summary>
    ''' After construction, the active screen is replaced only inside UpdateFrame, either when a
    ''' pending request is applied or when a finished game is detected.
    ''' </summary>
    Private activeScreen As ScreenClass
    ''' <summary>
    ''' This is the last display size the active screen was laid out for, and a mismatch at the
    ''' start of a frame triggers a fresh Layout.
    ''' </summary>
    Private layoutSize As Size
    ''' <summary>
    ''' Holds a single request, so a later call overwrites an earlier one before UpdateFrame
    ''' gets to it.
    ''' </summary>
    Private pendingRequest As ScreenRequest
    ''' <summary>
    ''' The payload fields are read when their matching request is applied, and requestedScreen
    ''' and requestedScenario are cleared afterwards.
    ''' </summary>
    Private requestedScreen As ScreenClass
    Private requestedScenario As ProceduralPreview
    ''' <summary>
    ''' This is the level of the running campaign mission, or 0 outside a campaign, and it
    ''' decides whether a won game leads to a debrief.
    ''' </summary>
    Private campaignLevel As Integer
    Private requestedCampaignLevel As Integer
    ''' <summary>
    ''' Set by RequestArtworkRebuild and consumed once, in the next frame.
    ''' </summary>
    Private rebuildRequested As Boolean
    Private Enum ScreenRequest
        None
        AskMainMenu
        CancelMainMenu
        MainMenu
        NewGame
        SimpleStart
        HippoStart
        ProceduralStart
        CampaignStart
        ChangeScreen
        Quit
    End Enum

    ''' <param name="sounds">Player that voices each announced event and shifts the
    ''' background music; absent for hosts that run silently.</param>
    Public Sub New(graphics As GraphicsEngine, playerSession As IPlayerGameSession, Optional animateTrees As Boolean = True, Optional sounds As SoundEffectsPlayer = Nothing)
        Me.graphics = graphics
        Me.playerSession = playerSession
        Me.animateTrees = animateTrees
        Me.Sounds = sounds
        ' The flow begins at the main menu with menu music.
        activeScreen = New MainMenuScreenClass(Me)
        sounds?.SetMusic(TurnMusic.IslandOverture)
    End Sub

    Friend Sub RequestMainMenu()

        pendingRequest = ScreenRequest.AskMainMenu

    End Sub

    Friend Sub AnswerMainMenu(leave As Boolean)

        ' An answer given while no prompt is open is ignored. Leaving queues MainMenu and
        ' staying queues CancelMainMenu.
        If leavePrompt IsNot Nothing Then pendingRequest = If(leave, ScreenRequest.MainMenu, ScreenRequest.CancelMainMenu)

    End Sub

    Friend Sub RequestNewGame(Optional simpleStart As Boolean = False)
        pendingRequest = If(simpleStart, ScreenRequest.SimpleStart, ScreenRequest.NewGame)

    End Sub

    Friend Sub RequestHippoStart()

        pendingRequest = ScreenRequest.HippoStart

    End Sub

    Friend Sub OpenProceduralSetup()

        ' The menu receives a last unfocused PrepareFrame before it is handed to the new
        ' screen as the screen to return to.
        TryCast(activeScreen, MainMenuScreenClass)?.PrepareFrame(False)
        RequestScreen(New ProceduralSetupScreen(Me, activeScreen))

    End Sub

    Friend Function PrepareProceduralGame(settings As ProceduralScenarioSettings, seed As Integer) As ProceduralPreview

        Return playerSession.PrepareProceduralGame(settings, seed)

    End Function

    Friend Sub LaunchProceduralGame(scenario As ProceduralPreview)

        requestedScenario = scenario
        pendingRequest = ScreenRequest.ProceduralStart

    End Sub

    Friend Sub OpenCampaignTest()

        TryCast(activeScreen, MainMenuScreenClass)?.PrepareFrame(False)
        RequestScreen(New CampaignTestScreen(Me, activeScreen))

    End Sub

    Friend Function PreviewCampaignMission(level As Integer) As ProceduralPreview

        Return playerSession.PreviewCampaignMission(level)

    End Function

    Friend Sub FinishCampaign()

        pendingRequest = ScreenRequest.MainMenu

    End Sub

    Friend Sub RequestCampaignLevel(level As Integer)

        requestedCampaignLevel = level
        pendingRequest = ScreenRequest.CampaignStart

    End Sub

    Friend Sub RequestQuit()

        pendingRequest = ScreenRequest.Quit

    End Sub

    Friend Sub OpenRules()

        TryCast(activeScreen, MainMenuScreenClass)?.PrepareFrame(False)
        RequestScreen(New RulesScreenClass(Me, activeScreen))

    End Sub

    Friend Function MemoryUsage() As List(Of AssetEntry)

        ' The usage list is Nothing when the host has no meter or the meter returns nothing.
        ' In that case a single explanatory entry takes its place, so callers still receive a
        ' list.
        Dim usage = graphics.MemoryMeter?.ReadUsage()
        If usage Is Nothing Then
            usage = New List(Of AssetEntry)
            usage.Add(New AssetEntry("Memory readings unavailable", "This host does not supply a memory meter.", "", Nothing, ""))
        End If

        Return usage

    End Function

    Friend Function ArtworkInventory(resident As Boolean) As List(Of AssetEntry)

        Return graphics.ArtworkInventory(resident)

    End Function

    Friend Sub RequestScreen(screen As ScreenClass)

        requestedScreen = screen
        pendingRequest = ScreenRequest.ChangeScreen

    End Sub

    Friend Sub RequestArtworkRebuild()

        ' Because this is an assignment rather than an Or, a host that cannot rebuild artwork
        ' never has a rebuild attempted.
        rebuildRequested = graphics.CanRebuildArtwork

    End Sub

    Friend Function GetAnimationFrameCount(firstSpriteId As Integer, defaultCount As Integer) As Integer

        Return graphics.GetAnimationFrameCount(firstSpriteId, defaultCount)

    End Function

    Friend Function IsSpritePixelVisible(spriteId As Integer, dimensions As Size, pixel As Point) As Boolean

        Return graphics.IsSpritePixelVisible(spriteId, dimensions, pixel)

    End Function

    Friend Function RequestStandardUnitTypes() As IReadOnlyList(Of UnitTypeStats)

        Return playerSession.RequestStandardUnitTypes()

    End Function

    Friend Function RequestRecruitmentOffers(regimeId As Integer) As IReadOnlyList(Of BaseRecruit)

        Return playerSession.RequestRecruitmentOffers(regimeId)

    End Function

    Friend Function RequestPlayerView() As PlayerView

        Return playerSession.RequestPlayerView()

    End Function

    Friend Function RequestOrderPreview(order As UnitOrderClass) As PlayerOrderPreview

        Return playerSession.RequestOrderPreview(order)

    End Function

    Friend Function RequestSightPreview(unitId As Integer, target As Point) As PlayerSightPreview

        Return playerSession.RequestSightPreview(unitId, target)

    End Function

    Friend Function SubmitOrder(order As UnitOrderClass) As PlayerActionResult

        Return playerSession.SubmitOrder(order)

    End Function

    Friend ReadOnly Property IsComputerTurn As Boolean
        Get
            Return playerSession.IsComputerTurn
        End Get
    End Property

    Friend Function AdvanceComputerTurn() As PlayerActionResult

        Return playerSession.AdvanceComputerTurn()

    End Function

    Friend Function Recruit(baseCell As Point, typeId As Integer) As PlayerActionResult

        Return playerSession.Recruit(baseCell, typeId)

    End Function

    Friend Function EndTurn() As PlayerActionResult

        Return playerSession.EndTurn()

    End Function

    Public Overrides Function UpdateFrame() As FrameDecision

        ' This timestamp is passed to the play screen's CompleteFrame at the end of the frame.
        Dim frameStart = Stopwatch.GetTimestamp()
        Dim input = graphics.PollInput()
        Dim display = graphics.Display
        Dim mode = graphics.ActiveMode
        Dim modeId = mode.Id
        ' Layout runs before input routing, so this frame's events reach a screen already
        ' sized for the display. Hover is refreshed only while the window has focus.
        If layoutSize <> display.Size Then
            layoutSize = display.Size
            activeScreen.Layout(layoutSize)
            If display.IsFocused Then activeScreen.UpdateHover(input.MousePosition)

        End If

        Dim playScreen = TryCast(activeScreen, PlayScreenClass)
        ' Each event is routed by precedence: an open leave prompt first, then key presses on
        ' the new-turn screen, then a play screen's order popup, then the global Escape and F4
        ' keys and normal delivery. The loop stops as soon as a request is pending, and later
        ' events from this poll are not delivered.
        For Each inputEvent In input.Events

            If leavePrompt IsNot Nothing Then

                ' While the prompt is open, key events are withheld from the screen and only a
                ' fresh Escape press answers Cancel. Mouse and other events still reach the
                ' screen, which now holds the prompt window.
                If inputEvent.Kind = InputEventKind.KeyPressed OrElse inputEvent.Kind = InputEventKind.KeyReleased Then
                    If inputEvent.Kind = InputEventKind.KeyPressed AndAlso Not inputEvent.IsRepeat AndAlso inputEvent.Key = InputKey.Escape Then AnswerMainMenu(False)
                Else : activeScreen.HandleInput(inputEvent)
                End If

                If pendingRequest <> ScreenRequest.None Then Exit For

            ElseIf TypeOf activeScreen Is NewTurnScreenClass AndAlso inputEvent.Kind = InputEventKind.KeyPressed Then

                activeScreen.HandleInput(inputEvent)
                If pendingRequest <> ScreenRequest.None Then Exit For

            ElseIf playScreen IsNot Nothing AndAlso playScreen.HasOrderPopup Then

                ' When the popup returns True, the loop ends and the remaining events of this
                ' poll go undelivered.
                If playScreen.HandleOrderPopupInput(inputEvent) Then Exit For

            Else
                If TypeOf activeScreen Is RulesScreenClass AndAlso inputEvent.Kind = InputEventKind.MouseWheel Then
                    DirectCast(activeScreen, RulesScreenClass).Wheel(inputEvent.WheelDelta)
                ElseIf inputEvent.Kind = InputEventKind.KeyPressed AndAlso inputEvent.Key = InputKey.Escape AndAlso playScreen Is Nothing AndAlso Not (TypeOf activeScreen Is RulesScreenClass OrElse TypeOf activeScreen Is ProceduralSetupScreen OrElse TypeOf activeScreen Is CampaignTestScreen OrElse TypeOf activeScreen Is CampaignStoryScreen) Then
                    If Not inputEvent.IsRepeat Then RequestQuit()
                ElseIf inputEvent.Kind = InputEventKind.KeyPressed AndAlso inputEvent.Key = InputKey.F4 Then
                    ' F4 only changes the local modeId, for example from the last mode back to
                    ' the first. The change is acted on after input, when the frame returns
                    ' early with the new id instead of drawing.
                    If Not inputEvent.IsRepeat Then modeId = NextMode(modeId)
                Else
                    ' The play screen learns of pointer motion before the screen handles that
                    ' same event.
                    If playScreen IsNot Nothing AndAlso inputEvent.Kind = InputEventKind.MouseMoved Then playScreen.PointerMoved(inputEvent.Position)
                    activeScreen.HandleInput(inputEvent)
                End If

                If pendingRequest <> ScreenRequest.None Then Exit For

            End If

        Next

        ' Opening or closing the prompt keeps the active screen in place. Any interaction in
        ' progress is cleared, the window is added or removed, and hover is recomputed for
        ' whatever is now on top.
        If pendingRequest = ScreenRequest.AskMainMenu OrElse pendingRequest = ScreenRequest.CancelMainMenu Then

            activeScreen.ClearInteraction()
            If pendingRequest = ScreenRequest.AskMainMenu Then
                leavePrompt = New MainMenuConfirmationWindow(Me)
                activeScreen.AddWindow(leavePrompt)
            Else : activeScreen.RemoveWindow(leavePrompt.Id) : leavePrompt = Nothing
            End If
            If display.IsFocused Then activeScreen.UpdateHover(input.MousePosition)
            pendingRequest = ScreenRequest.None

        End If

        ' A quit returns before any screen change, rebuild or drawing, and pendingRequest is
        ' not reset.
        If pendingRequest = ScreenRequest.Quit Then Return New FrameDecision(-1, Nothing, True, False, Nothing)

        If pendingRequest <> ScreenRequest.None Then

            ' The outgoing screen has its interaction cleared before it is replaced.
            activeScreen.ClearInteraction()
            Select Case pendingRequest

                Case ScreenRequest.MainMenu
                    leavePrompt = Nothing
                    campaignLevel = 0
                    activeScreen = New MainMenuScreenClass(Me)

                Case ScreenRequest.CampaignStart
                    campaignLevel = requestedCampaignLevel
                    ' The session must start the mission before CreateFirstTurn runs, because
                    ' the first turn's view is read from the session.
                    playerSession.StartCampaignMission(campaignLevel)
                    activeScreen = New CampaignStoryScreen(Me, campaignLevel, CampaignStoryStage.Introduction, CreateFirstTurn(), Nothing)

                Case ScreenRequest.NewGame, ScreenRequest.SimpleStart, ScreenRequest.HippoStart, ScreenRequest.ProceduralStart
                    campaignLevel = 0
                    Select Case pendingRequest
                        Case ScreenRequest.NewGame : playerSession.StartNewGame()
                        ' The scenario payload is released once it has been handed to the
                        ' session.
                        Case ScreenRequest.ProceduralStart : playerSession.StartProceduralGame(requestedScenario) : requestedScenario = Nothing
                        ' SimpleStart and HippoStart share StartSimpleGame and differ only in
                        ' the flag, which is True for HippoStart.
                        Case Else : playerSession.StartSimpleGame(pendingRequest = ScreenRequest.HippoStart)
                    End Select
                    activeScreen = CreateFirstTurn()

                Case ScreenRequest.ChangeScreen
                    activeScreen = requestedScreen
                    requestedScreen = Nothing

            End Select

            Dim newPlay = TryCast(activeScreen, PlayScreenClass)
            ' Later checks override earlier ones when choosing music. Main menu, procedural
            ' setup and campaign test get menu music, a debrief story gets victory music, and
            ' play and recruitment screens supply their own. Anything else is silent, and the
            ' rules screen keeps whatever is already playing.
            Dim music = If(TypeOf activeScreen Is MainMenuScreenClass OrElse TypeOf activeScreen Is ProceduralSetupScreen, TurnMusic.IslandOverture, TurnMusic.Silence)
            If TypeOf activeScreen Is CampaignTestScreen Then music = TurnMusic.IslandOverture
            Dim story = TryCast(activeScreen, CampaignStoryScreen)
            If story IsNot Nothing AndAlso story.IsDebrief Then music = TurnMusic.CampaignVictory
            If newPlay IsNot Nothing Then music = newPlay.Music
            Dim recruitment = TryCast(activeScreen, RecruitmentScreenClass)
            If recruitment IsNot Nothing Then music = recruitment.Music
            If Not TypeOf activeScreen Is RulesScreenClass Then Sounds?.SetMusic(music)
            Dim announcing = TryCast(activeScreen, NewTurnScreenClass)
            ' A new-turn screen voices its announcement at the moment it becomes active.
            If announcing IsNot Nothing Then Sounds?.Play(announcing.Announcement)
            pendingRequest = ScreenRequest.None
            ' The new screen is laid out here because the size check at the top of the frame
            ' fires only when the size changes.
            activeScreen.Layout(layoutSize)
            If display.IsFocused Then activeScreen.UpdateHover(input.MousePosition)

        End If

        playScreen = TryCast(activeScreen, PlayScreenClass)

        ' While the prompt is open, the play screen is treated as absent. No drag is reported,
        ' no game-over check or motion handling runs, and the delay falls back to the non-play
        ' value.
        If leavePrompt IsNot Nothing Then playScreen = Nothing

        Dim dragging = playScreen IsNot Nothing AndAlso playScreen.IsDragging
        Dim rebuildFailure As String = Nothing

        If rebuildRequested Then
            ' The flag is cleared before the attempt so a failing rebuild is not repeated
            ' every frame. Any failure text travels in whichever FrameDecision this frame
            ' returns.
            rebuildRequested = False
            playScreen?.PauseMotion()
            Dim rebuildResult = graphics.RebuildArtwork()

            If rebuildResult.Succeeded Then
                playScreen?.ArtworkRebuilt()
            Else : rebuildFailure = rebuildResult.ErrorMessage
            End If
        End If
        ' A mode change returns a zero delay carrying the new mode id and skips drawing.
        If modeId <> mode.Id Then

            playScreen?.PauseMotion()
            Return New FrameDecision(0, modeId, False, dragging, rebuildFailure)

        ElseIf Not display.IsVisible OrElse layoutSize.Width <= 0 OrElse layoutSize.Height <= 0 Then

            ' A hidden or zero-sized display is not drawn. Screens with frame animation are
            ' prepared as unfocused, and the frame returns -1, the same delay used when
            ' nothing animates.
            playScreen?.PauseMotion()
            TryCast(activeScreen, MainMenuScreenClass)?.PrepareFrame(False)
            TryCast(activeScreen, CampaignStoryScreen)?.PrepareFrame(False)
            Return New FrameDecision(-1, Nothing, False, dragging, rebuildFailure)

        End If
        If playScreen IsNot Nothing Then

            playScreen.PrepareFrame(display.IsFocused, mode.Label, input.MousePosition)

            ' For example, with campaignLevel 2 and the winner's name equal to the current
            ' player's, a debrief follows with victory music. A loss, or any game with level
            ' 0, shows the victory screen in silence.
            Dim result = playScreen.FinishedGame
            If result IsNot Nothing Then

                playScreen.ClearInteraction()
                If campaignLevel > 0 AndAlso result.WinningPlayerName = result.CurrentPlayerName Then
                    activeScreen = New CampaignStoryScreen(Me, campaignLevel, CampaignStoryStage.Debrief, Nothing, Nothing)
                    Sounds?.SetMusic(TurnMusic.CampaignVictory)
                Else : activeScreen = New VictoryScreenClass(Me, result) : Sounds?.SetMusic(TurnMusic.Silence)
                End If

                activeScreen.Layout(layoutSize)
                If display.IsFocused Then activeScreen.UpdateHover(input.MousePosition)
                ' The finished play screen is dropped so its CompleteFrame does not run and no
                ' drag is reported.
                playScreen = Nothing : dragging = False
            End If
        End If

        Dim mainMenu = TryCast(activeScreen, MainMenuScreenClass)
        If mainMenu IsNot Nothing Then mainMenu.PrepareFrame(display.IsFocused)

        Dim victory = TryCast(activeScreen, VictoryScreenClass)
        If victory IsNot Nothing Then victory.PrepareFrame(display.IsFocused AndAlso leavePrompt Is Nothing)

        Dim story2 = TryCast(activeScreen, CampaignStoryScreen)
        ' Each PrepareFrame, AdvanceSky or Tick below returns whether its animation is still
        ' moving, and those flags set the delay at the end. The victory and story screens
        ' advance only while focused and without the prompt.
        Dim animatingBackground = story2 IsNot Nothing AndAlso story2.PrepareFrame(display.IsFocused AndAlso leavePrompt Is Nothing)
        Dim balanceAnimation As TreasuryAnimation = Nothing
        Dim newTurn = TryCast(activeScreen, NewTurnScreenClass)
        Dim animatingSky = newTurn IsNot Nothing AndAlso newTurn.AdvanceSky(display.IsFocused)
        If newTurn IsNot Nothing Then balanceAnimation = newTurn.Treasury
        If TypeOf activeScreen Is RecruitmentScreenClass Then balanceAnimation = DirectCast(activeScreen, RecruitmentScreenClass).Treasury
        ' The rolling treasury belongs to either the new-turn screen or the recruitment
        ' screen, and it receives the sound player, which may be absent.
        Dim rollingBalance = balanceAnimation IsNot Nothing AndAlso balanceAnimation.Tick(display.IsFocused, Sounds)
        Dim memoryRules = TryCast(activeScreen, RulesScreenClass)
        Dim tickingMemory = memoryRules IsNot Nothing AndAlso display.IsFocused AndAlso memoryRules.UpdateMemoryPage()
        Dim drawStart = Stopwatch.GetTimestamp()
        drawing.Reset() : activeScreen.BuildDrawCommands(drawing)
        ' Build time is measured on its own and added to the renderer's draw time for
        ' CompleteFrame.
        Dim buildSeconds = (Stopwatch.GetTimestamp() - drawStart) / Stopwatch.Frequency
        Dim renderResult = graphics.Render(drawing)

        If Not renderResult.Success Then

            playScreen?.PauseMotion()
            Return New FrameDecision(RetryDelayMilliseconds, Nothing, False, dragging, rebuildFailure)

        ElseIf graphics.Display.Size <> display.Size Then

            ' If the display was resized during rendering, a zero delay redraws at once, and
            ' the next frame's size check relays the screen out.
            Return New FrameDecision(0, Nothing, False, dragging, rebuildFailure)

        End If
        ' In the delay rules, later assignments win. The default is -1 when nothing animates,
        ' then the play screen's own value, then 1000 ms while the memory page updates, then
        ' 80 ms for a focused procedural setup. Last comes 16 ms for any running animation, or
        ' for a focused menu or victory screen without the prompt.
        Dim motionDelay = -1

        If playScreen IsNot Nothing Then motionDelay = playScreen.CompleteFrame(buildSeconds + renderResult.DrawSeconds, frameStart)

        If tickingMemory Then motionDelay = 1000
        If TypeOf activeScreen Is ProceduralSetupScreen AndAlso display.IsFocused Then motionDelay = 80
        If animatingBackground OrElse animatingSky OrElse rollingBalance OrElse ((mainMenu IsNot Nothing OrElse victory IsNot Nothing) AndAlso display.IsFocused AndAlso leavePrompt Is Nothing) Then motionDelay = 16
        Return New FrameDecision(motionDelay, Nothing, False, dragging, rebuildFailure)

    End Function

    Private Function CreateFirstTurn() As NewTurnScreenClass

        Dim turnView = RequestPlayerView()
        ' One player view feeds both the play screen and the new-turn screen that wraps it.
        ' The play screen is told whether more than one mode exists and whether artwork can be
        ' rebuilt.
        Dim playScreen = New PlayScreenClass(Me, turnView, animateTrees, graphics.Modes.Count > 1, graphics.CanRebuildArtwork)
        Return New NewTurnScreenClass(Me, turnView, playScreen)

    End Function

    ''' <summary>
    ''' Cycles the graphics modes in list order and wraps from last to first, so with modes A, B
    ''' and C and the current mode C the result is A. An id not in the list comes back
    ''' unchanged, as does any id when the list is empty.
    ''' </summary>
    Private Function NextMode(currentId As String) As String

        Dim modes = graphics.Modes
        For index = 0 To modes.Count - 1
            If modes(index).Id = currentId Then Return modes(If(index = modes.Count - 1, 0, index + 1)).Id
        Next

        Return currentId

    End Function
End Class
