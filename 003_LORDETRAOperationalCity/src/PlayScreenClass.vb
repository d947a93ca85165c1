' Runs the playing phase of a hex-map game as a screen that owns one play window (map, status
' line, gameplay panel, roster) plus short-lived popups, and turns keyboard, click, right-click
' and roster input into orders sent through the interface engine. The host calls PrepareFrame
' before drawing; it advances presentation time, the running order animation and the computer's
' turn, then updates the hover preview. After drawing, CompleteFrame reports how long to wait
' before the next frame. A successful order starts an animation, and while it exists most input is
' refused; when it completes, the player view is fetched again and the panel rebuilt. Selection,
' preview and keyboard-aiming fields are kept in step with the map window by ClearPreview,
' ResetKeyboardAiming and RefreshGameplayPanel.
Imports System.Drawing
Imports LORDETRA.Core
Imports LORDETRA.Terrain

''' <summary>
''' The playing phase of the game: the map with zoom and pan, the hex
''' information panel, the order preview with its combat probabilities
''' and the computer's turn. Every rule question is delegated through the
''' <see cref="OperationalCityUserInterfaceEngine"/>.
''' </summary>
Friend NotInheritable Class PlayScreenClass
    Inherits ScreenClass

    ''' <summary>
    ''' Numpad keys for the six hex edges, in edge order. The same keys
    ''' serve keyboard movement and cargo landing.
    ''' </summary>
    Friend Shared ReadOnly DirectionKeys As InputKey() = {
        InputKey.NumPad9, InputKey.NumPad6, InputKey.NumPad3, InputKey.NumPad1,
        InputKey.NumPad4, InputKey.NumPad7}

    ''' <summary>
    ''' Frame budget of about 16.67 ms, which is 60 frames per second. CompleteFrame subtracts
    ''' the time already spent on the frame from it to get the wait.
    ''' </summary>
    Private Const FrameIntervalMilliseconds As Double = 1000.0 / 60
    ''' <summary>
    ''' Caps how much time one frame may add to the presentation clock. After a stall the
    ''' animations step forward by at most a tenth of a second instead of jumping ahead.
    ''' </summary>
    Private Const MaximumPresentationStepSeconds As Double = 0.1

    ''' <summary>
    ''' Rules engine for this screen: orders, previews, turn state, sounds and screen changes
    ''' all go through it.
    ''' </summary>
    Private ReadOnly ui As OperationalCityUserInterfaceEngine
    ''' <summary>
    ''' Not ReadOnly because RefreshPlayerView replaces it with a fresh snapshot after orders,
    ''' turn changes and returns from other screens. Lookups always read the current snapshot.
    ''' </summary>
    Private data As PlayerView
    Private ReadOnly camera As CameraController
    Private ReadOnly playWindow As PlayWindowClass

    ''' <summary>
    ''' Reset whenever the frame figures would mix different conditions: a scale change, a mode
    ''' label change, rebuilt artwork, a pause or going idle.
    ''' </summary>
    Private ReadOnly frameRate As New FrameRateMeter
    ''' <summary>
    ''' Holds the pan keys that are currently down. A key is added on its first press and
    ''' removed on release. ClearInteraction empties the set so that a key released while
    ''' another window had focus does not keep panning.
    ''' </summary>
    Private ReadOnly panKeys As New HashSet(Of InputKey)
    Private ReadOnly animateTrees As Boolean
    ''' <summary>
    ''' Presentation seconds since the round number last changed. The gameplay panel uses it for
    ''' the sky. It stands still while the screen is unfocused, because presentationSeconds only
    ''' grows on focused frames.
    ''' </summary>
    Friend ReadOnly Property PhaseSeconds As Double
        Get
            Return presentationSeconds - phaseStartedAt
        End Get
    End Property

    ''' <summary>
    ''' Stopwatch tick of the last focused frame. Zero means there is no baseline, so the next
    ''' focused frame adds no elapsed time.
    ''' </summary>
    Private presentationTimestamp As Long
    ''' <summary>
    ''' Accumulated, capped, focused-only time in seconds. It drives animations, the flash
    ''' timeout, the idle figure and the tree cycle.
    ''' </summary>
    Private presentationSeconds As Double
    ''' <summary>
    ''' Value of presentationSeconds when the round number last changed. It is set in
    ''' RefreshPlayerView.
    ''' </summary>
    Private phaseStartedAt As Double
    ''' <summary>
    ''' Read once at the start of PrepareFrame and reused by CompleteFrame, so both steps
    ''' measure against the same instant.
    ''' </summary>
    Private timestamp As Long
    ''' <summary>
    ''' Set to the focus state on each frame. While it is true, CompleteFrame keeps scheduling
    ''' frames even when the camera is still.
    ''' </summary>
    Private animating As Boolean
    ''' <summary>
    ''' Playback of the last order's happenings. While it is non-null, orders, clicks and roster
    ''' choices are refused. AdvancePresentation clears it once playback is complete.
    ''' </summary>
    Private actionAnimation As UnitAnimationClass
    ''' <summary>
    ''' Popup raised by the playback, such as a flag capture. While it is open, the popup
    ''' advances and the animation is frozen.
    ''' </summary>
    Private orderPopup As OrderPopupWindow
    ''' <summary>
    ''' Combat report currently on screen. It is compared by reference so that the report window
    ''' is built once per report, not on every frame.
    ''' </summary>
    Private shownReport As UiCombatReport
    ''' <summary>
    ''' While this is set, every pressed key goes to the picker; see HandleCargoKey.
    ''' </summary>
    Private passengerPicker As PassengerPickerWindow
    ''' <summary>
    ''' True while the player is choosing a shore hex for a ship's passenger. Most selection and
    ''' control changes turn it off.
    ''' </summary>
    Private choosingShore As Boolean
    ''' <summary>
    ''' Neighbouring hexes whose landing preview succeeded. The map draws them only while
    ''' choosingShore is true.
    ''' </summary>
    Private availableShores As Point()
    ''' <summary>
    ''' Zero means no unit is selected. The unit cycling code treats ids above the current one
    ''' as next.
    ''' </summary>
    Private selectedUnitId As Integer
    ''' <summary>
    ''' An empty hex the player clicked. SelectUnit clears it, so it only holds a value while no
    ''' unit is selected.
    ''' </summary>
    Private selectedHex As Point?
    Private mode As PlayMode = PlayMode.MoveOrAttack
    ''' <summary>
    ''' True when the last selection came from keyboard cycling. The numbered map hints depend
    ''' on it.
    ''' </summary>
    Private keyboardSelection As Boolean
    ''' <summary>
    ''' True while the preview belongs to the keyboard. PrepareFrame then skips the mouse hover
    ''' preview, until the pointer really moves or aiming is reset.
    ''' </summary>
    Private keyboardPreview As Boolean
    ''' <summary>
    ''' Enemy hex chosen with NumPad0 that Enter will attack.
    ''' </summary>
    Private keyboardTarget As Point?
    ''' <summary>
    ''' Set when a keyboard step started an animation, so that the camera recentres on the unit
    ''' once that animation completes.
    ''' </summary>
    Private followKeyboardStep As Boolean
    ''' <summary>
    ''' Hex whose preview is shown. The hover code asks the engine again only when the pointer
    ''' enters a different hex.
    ''' </summary>
    Private previewHex As Point?
    ''' <summary>
    ''' Hex under the pointer, described in the information panel when no hex is selected.
    ''' </summary>
    Private inspectedHex As Point?
    Private previewOrder As UnitOrderClass

    Private orderPreview As PlayerOrderPreview
    Private sightPreview As PlayerSightPreview
    ''' <summary>
    ''' Message from the last order, end of turn or hint. It is shown as result text only while
    ''' no animation is running.
    ''' </summary>
    Private latestResult As String
    ''' <summary>
    ''' Last pointer position. PointerMoved uses it to tell a real move from a repeated report
    ''' of the same position.
    ''' </summary>
    Private lastPointer As Point

    Public Sub New(ui As OperationalCityUserInterfaceEngine,
                   data As PlayerView, animateTrees As Boolean, showModeSwitch As Boolean,
                   canRebuild As Boolean)
        ' The map colour becomes the screen background.
        MyBase.New(HexMapView.MapColor)
        Me.ui = ui
        Me.data = data
        Me.animateTrees = animateTrees
        camera = New CameraController(data.Map)
        ' The play window receives the screen's click, right-click and control handlers plus
        ' two engine callbacks. All map input therefore comes back through the handlers below.
        playWindow = New PlayWindowClass(data, camera, frameRate, showModeSwitch,
                                         canRebuild, AddressOf HandleHexClick,
                                         AddressOf HandleHexTarget, AddressOf HandleControl,
                                         AddressOf ui.GetAnimationFrameCount,
                                         AddressOf ui.IsSpritePixelVisible)
        AddHandler playWindow.RosterPart.UnitChosen, AddressOf SelectFromRoster
        AddWindow(playWindow)
        ' NextOwnedUnit(0) gives the living own unit with the lowest id above zero. When the
        ' player has no such unit it gives Nothing, and SelectUnit then leaves the id at zero.
        SelectUnit(NextOwnedUnit(0))
        RefreshGameplayPanel()
    End Sub
    ''' <summary>
    ''' Faction id 2 gets one turn track; every other faction id gets the other.
    ''' </summary>
    Friend ReadOnly Property Music As TurnMusic
        Get
            Return If(data.CurrentFactionId = 2,
                      TurnMusic.PackAnthem, TurnMusic.GuardMarch)
        End Get
    End Property
    ''' <summary>Whether the player is panning the map.</summary>
    Public ReadOnly Property IsDragging As Boolean
        Get
            Return camera.IsDragging
        End Get
    End Property
    ''' <summary>
    ''' The view is returned only when a victory is recorded and no playback is running, so the
    ''' final order's animation finishes before the game counts as over here.
    ''' </summary>
    Public ReadOnly Property FinishedGame As PlayerView
        Get
            Return If(actionAnimation Is Nothing AndAlso data.Victory IsNot Nothing,
                      data, Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Shore mode ends only when the landing order succeeds. On failure the engine's message is
    ''' kept in latestResult and the player may pick another hex.
    ''' </summary>
    Private Sub LandAt(cell As Point)
        If ExecuteOrder(UnitOrderClass.LandPassengers(selectedUnitId, cell)) Then choosingShore = False
        RefreshGameplayPanel()
    End Sub

    ''' <summary>
    ''' Pressing the cargo control a second time while choosing a shore cancels shore mode.
    ''' Otherwise it unloads or loads, depending on what the carrier holds.
    ''' </summary>
    Private Sub HandleCargoButton()
        If choosingShore Then
            choosingShore = False
            Return
        End If
        Dim carrier = data.GetUnit(selectedUnitId)
        ' Only a living own carrier can handle cargo, and only while the game is running.
        If Not IsOwnedUnit(carrier) OrElse Not carrier.CanCarry OrElse data.GameOver Then Return
        ' The 25 AP cost is checked here, before any preview is requested, so a carrier
        ' without enough AP gets a plain message and no picker.
        If carrier.ActionPoints < 25 Then
            latestResult = "Handling passengers costs 25 transport AP."
            Return
        End If
        ' A loaded ship must choose a shore. Any other loaded carrier unloads in place with
        ' one order.
        If carrier.CargoName IsNot Nothing Then
            If carrier.IsCargoShip Then
                ClearPreview()
                ' Each of the six edges gives a neighbour, and a neighbour is kept only when
                ' the engine would accept landing there. Example: if only edges 2 and 4 pass,
                ' two hexes are highlighted and shore mode starts. If none pass, the hint is
                ' shown instead.
                availableShores = Enumerable.Range(0, 6).Select(
                    Function(edge) TerrainArt.NeighborAcrossEdge(carrier.Column, carrier.Row, edge)).Where(
                    Function(cell) ui.RequestOrderPreview(UnitOrderClass.LandPassengers(carrier.Id, cell)).Succeeded).ToArray
                choosingShore = availableShores.Length > 0
                latestResult = If(choosingShore, Nothing, "Sail alongside a shore that the passenger can enter.")
                Return
            End If
            ExecuteOrder(UnitOrderClass.Unload(carrier.Id))
            Return
        End If
        ' An empty carrier offers every other unit whose Load preview succeeds, sorted by id.
        ' Adjacency, ownership and size limits are left to the engine's preview.
        Dim passengers = data.Units.Where(
            Function(unit) unit.Id <> carrier.Id AndAlso
                ui.RequestOrderPreview(UnitOrderClass.Load(carrier.Id, unit.Id)).Succeeded).OrderBy(
            Function(unit) unit.Id).ToArray
        ' ClearInteraction and ClearPreview drop aiming, panning and hover state, so nothing
        ' from the map stays active behind the picker.
        ClearInteraction()
        ClearPreview()
        latestResult = Nothing
        passengerPicker = New PassengerPickerWindow(data.Map, carrier, passengers, AddressOf FinishPassengerChoice)
        AddWindow(passengerPicker)
    End Sub

    ''' <summary>
    ''' The picker reports 0 for a cancel. Any other id is loaded into the currently selected
    ''' unit.
    ''' </summary>
    Private Sub FinishPassengerChoice(passengerId As Integer)
        RemoveWindow(passengerPicker.Id)
        passengerPicker = Nothing
        If passengerId <> 0 Then ExecuteOrder(UnitOrderClass.Load(selectedUnitId, passengerId))
        RefreshGameplayPanel()
    End Sub

    ''' <summary>
    ''' Returns True when the key was used up by cargo handling. The picker comes first, then
    ''' the L key, then shore mode. Other keys fall through to the normal handling.
    ''' </summary>
    Private Function HandleCargoKey(input As InputEvent) As Boolean
        If passengerPicker IsNot Nothing Then
            ' Repeats are consumed but not passed on, so holding a key acts once.
            If Not input.IsRepeat Then passengerPicker.KeyPressed(input.Key)
            Return True
        End If
        If input.Key = InputKey.L Then
            ' L is swallowed but ignored while an animation or popup is active.
            If Not input.IsRepeat AndAlso actionAnimation Is Nothing AndAlso orderPopup Is Nothing Then
                HandleControl(PlayControl.Cargo)
            End If
            Return True
        End If
        If choosingShore Then
            If Not input.IsRepeat Then
                ' A numpad direction maps to an edge index through DirectionKeys, and the
                ' neighbour across that edge is tried as the landing hex. Escape is not a
                ' direction key, so it only cancels. All other keys are swallowed while in
                ' shore mode.
                Dim edge = Array.IndexOf(DirectionKeys, input.Key)
                Dim carrier = data.GetUnit(selectedUnitId)
                If edge >= 0 AndAlso carrier IsNot Nothing Then
                    LandAt(TerrainArt.NeighborAcrossEdge(carrier.Column, carrier.Row, edge))
                End If
                If input.Key = InputKey.Escape Then choosingShore = False
                RefreshGameplayPanel()
            End If
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The first Select lets through Enter, PageUp, PageDown, NumPad0, NumPad5 and the six
    ''' direction keys. For any other key it returns False, so HandleKey can treat it as a map
    ''' control.
    ''' </summary>
    Private Function HandleUnitShortcut(input As InputEvent) As Boolean
        Dim edge = Array.IndexOf(DirectionKeys, input.Key)
        Select Case input.Key
            Case InputKey.Enter, InputKey.PageUp, InputKey.PageDown, InputKey.NumPad0, InputKey.NumPad5
            Case Else
                If edge < 0 Then Return False
        End Select
        ' Shortcut keys are consumed but do nothing on repeats, after the game ends, during
        ' playback or while a popup is open.
        If input.IsRepeat OrElse data.GameOver OrElse actionAnimation IsNot Nothing OrElse
           orderPopup IsNot Nothing Then Return True
        Select Case input.Key
            ' PageDown cycles backwards; PageUp and NumPad5 cycle forwards.
            Case InputKey.PageUp, InputKey.PageDown, InputKey.NumPad5
                CycleKeyboardUnit(input.Key = InputKey.PageDown)
                Return True
        End Select
        Dim unit = data.GetUnit(selectedUnitId)
        ' When the selected unit cannot take orders, any shortcut except Enter jumps to the
        ' next unit that has a keyboard action.
        If Not CanCommand(unit) Then
            If input.Key <> InputKey.Enter Then CycleKeyboardUnit(False)
            Return True
        End If
        ' Enter attacks only a target already chosen with NumPad0.
        If input.Key = InputKey.Enter AndAlso Not keyboardTarget.HasValue Then Return True
        mode = PlayMode.MoveOrAttack
        ' A direction key steps one hex, NumPad0 picks the next attack target, and the
        ' remaining case is Enter with a target.
        If edge >= 0 Then
            MoveByKey(unit, edge)
        ElseIf input.Key = InputKey.NumPad0 Then
            CycleKeyboardTarget(unit)
        Else
            ' The target is copied before ResetKeyboardAiming clears keyboardTarget.
            Dim target = keyboardTarget.Value
            ResetKeyboardAiming()
            ExecuteOrder(UnitOrderClass.Attack(unit.Id, target.X, target.Y))
        End If
        RefreshGameplayPanel()
        Return True
    End Function

    Protected Overrides Sub HandleKey(input As InputEvent)
        ' The enemy turn is not the player's: no orders and no map controls.
        If ui.IsComputerTurn Then Return
        ' Cargo keys act only on presses. A release or repeat reaching this point goes on to
        ' the pan check.
        If input.Kind = InputEventKind.KeyPressed AndAlso HandleCargoKey(input) Then Return
        Dim needsRedraw As Boolean
        Select Case input.Key

            ' The arrow keys and WASD pan while held; movement stops when
            ' the key is released.
            Case InputKey.Left, InputKey.Up, InputKey.Right, InputKey.Down,
                 InputKey.A, InputKey.D, InputKey.S, InputKey.W
                ' Pan keys are the only keys that act on release; any release here also ends
                ' handling.
                If input.Kind = InputEventKind.KeyReleased Then
                    panKeys.Remove(input.Key)
                ElseIf Not input.IsRepeat Then
                    panKeys.Add(input.Key)
                    ' A new pan key takes over from any drag target the camera was still
                    ' moving towards.
                    camera.CancelDragTarget()
                End If
                Return
        End Select

        ' Keyboard unit shortcuts come first. They obey the same order
        ' rules as the mouse: only units with AP and a possible move or
        ' attack become selectable.
        If input.Kind <> InputEventKind.KeyPressed OrElse HandleUnitShortcut(input) Then Return
        Select Case input.Key

            ' Either plus key raises the pan speed, the minus key lowers it.
            Case InputKey.Add, InputKey.Oemplus : camera.AdjustPanSpeed(1)
            ' Escape ends the turn. A held key cannot end several turns, because repeats are
            ' ignored.
            Case InputKey.Escape
                If Not input.IsRepeat AndAlso Not data.GameOver Then HandleControl(PlayControl.EndTurn)
            Case InputKey.Subtract, InputKey.OemMinus : camera.AdjustPanSpeed(-1)

            ' Rendering scale presets.
            Case InputKey.F1 : needsRedraw = camera.SetRenderPercent(100)
            Case InputKey.F2 : needsRedraw = camera.SetRenderPercent(75)
            Case InputKey.F3 : needsRedraw = camera.SetRenderPercent(50)

            ' F5 asks for the artwork to be rebuilt.
            Case InputKey.F5
                If Not input.IsRepeat Then ui.RequestArtworkRebuild()
            ' D5 and D6 pass negative zoom levels as they stand.
            Case InputKey.D1 : needsRedraw = camera.SetZoomLevel(0)
            Case InputKey.D2 : needsRedraw = camera.SetZoomLevel(1)
            Case InputKey.D3 : needsRedraw = camera.SetZoomLevel(2)
            Case InputKey.D4 : needsRedraw = camera.SetZoomLevel(3)
            Case InputKey.D5 : needsRedraw = camera.SetZoomLevel(-1)
            Case InputKey.D6 : needsRedraw = camera.SetZoomLevel(-2)
        End Select
        ' A scale or zoom change needs a new layout, and frame figures taken at the old scale
        ' are discarded.
        If needsRedraw Then
            playWindow.Layout(playWindow.Bounds)
            frameRate.Reset()
        End If
    End Sub

    ' Keyboard aiming, held pan keys and camera motion do not survive an
    ' interruption.
    Public Overrides Sub ClearInteraction()
        MyBase.ClearInteraction()
        ResetKeyboardAiming()
        panKeys.Clear()
        PauseMotion()
    End Sub

    ' Rebuilt artwork makes the earlier frame figures stale.
    Public Sub ArtworkRebuilt()
        playWindow.StatusPart.TileArtSaved = True
        frameRate.Reset()
    End Sub

    ''' <summary>
    ''' Zeroing the presentation baseline makes the next focused frame add no time, so a pause
    ''' does not become an animation jump.
    ''' </summary>
    Public Sub PauseMotion()
        camera.PauseMotion()
        presentationTimestamp = Nothing
        frameRate.Reset()
    End Sub

    ''' <summary>
    ''' Prepares one frame before drawing. The step order matters: the timestamp is read first,
    ''' then the presentation advances, which may finish an animation and refresh the view. Only
    ''' after that may the computer act, and only while no animation is running.
    ''' </summary>
    Public Sub PrepareFrame(focused As Boolean, modeLabel As String, pointer As Point)
        ' A changed mode label starts a fresh frame-rate sample.
        If playWindow.StatusPart.ModeLabel <> modeLabel Then frameRate.Reset()
        playWindow.StatusPart.ModeLabel = modeLabel
        timestamp = Stopwatch.GetTimestamp
        AdvancePresentation(focused)
        If focused AndAlso ui.IsComputerTurn AndAlso actionAnimation Is Nothing _
            AndAlso Not data.GameOver Then
            AdvanceComputer()
        End If
        ' The held pan keys are turned into a movement direction now and applied through
        ' ProposeFramePosition below.
        Dim movement = camera.MovementDirection(panKeys)
        ' An unfocused screen reports an off-screen pointer, so the roster shows no hover.
        playWindow.RosterPart.Pointer = If(focused, pointer, New Point(-1, -1))
        ' The mouse hover preview is skipped during the computer's turn, while a popup is open
        ' and while the keyboard owns the preview.
        If Not ui.IsComputerTurn AndAlso orderPopup Is Nothing AndAlso
           Not keyboardPreview Then UpdateTargetPreview(focused, pointer)
        ' The numbered hints are a keyboard-selection helper, so they stay
        ' with the keyboard controls.
        playWindow.MapPart.ShortcutHints = ui.ShowKeyboardMapHints AndAlso
            keyboardSelection AndAlso
            focused AndAlso passengerPicker Is Nothing AndAlso
            mode = PlayMode.MoveOrAttack AndAlso actionAnimation Is Nothing AndAlso
            Not data.GameOver
        ' A focused screen keeps frames coming, so CompleteFrame keeps the full frame rate.
        animating = focused
        ' A still, unfocused screen resets the frame figures.
        If movement = PointF.Empty AndAlso Not animating Then frameRate.Reset()
        ' The camera only proposes a position here; CompleteFrame commits it after drawing.
        playWindow.MapPart.ProposedPosition = camera.ProposeFramePosition(movement, timestamp)
        playWindow.MapPart.IdleSeconds = presentationSeconds
        playWindow.GameplayPart.SkySeconds = PhaseSeconds
        ' Gives a 0–1 phase over a two-second period. Example: at 5.5 s, 5.5 Mod 2 = 1.5, and
        ' 1.5 / 2 = 0.75.
        If animateTrees Then playWindow.MapPart.TreeCycle =
            (presentationSeconds Mod 2) / 2
    End Sub

    ''' <summary>
    ''' Advances the computer by one step per call, at most once per frame, and plays that
    ''' step's happenings before the next step.
    ''' </summary>
    Private Sub AdvanceComputer()
        Dim result = ui.AdvanceComputerTurn()
        ' When the engine hands the turn back, the screen refreshes, selects and centres on
        ' the first own unit, and shows the new-turn screen.
        If Not ui.IsComputerTurn Then
            RefreshPlayerView()
            SelectUnit(NextOwnedUnit(0))
            CenterOnSelected()
            mode = PlayMode.MoveOrAttack
            latestResult = result.Message
            RefreshGameplayPanel()
            ui.RequestScreen(New NewTurnScreenClass(ui, data, Me))
            Return
        End If
        If result.UiHappenings.Count <> 0 Then
            For Each happening In result.UiHappenings
                Dim fired = TryCast(happening, UiUnitFiring)
                Dim moveStep = TryCast(happening, UiMoveStep)
                ' The camera centres on the first firing (at its target hex) or the first move
                ' step (at its start hex), and then the whole step is played. A step with no
                ' happenings plays nothing.
                If fired IsNot Nothing OrElse moveStep IsNot Nothing Then
                    Dim target = If(fired Is Nothing, moveStep.FromHex, fired.ToHex)
                    camera.CenterOn(playWindow.MapPart.Projection.Center(target))
                    Exit For
                End If
            Next
            StartOrderPlayback(result)
        End If
    End Sub

    ''' <summary>
    ''' Advances the presentation clock and any running playback by the time since the last
    ''' focused frame.
    ''' </summary>
    Private Sub AdvancePresentation(focused As Boolean)
        ' Losing focus drops the baseline, so the time spent unfocused is never added.
        If Not focused Then
            presentationTimestamp = Nothing
            Return
        End If
        Dim elapsed = 0.0
        ' Elapsed seconds are ticks divided by Stopwatch.Frequency, capped. Example: a 250 ms
        ' gap counts as 0.1 s.
        If presentationTimestamp <> 0 Then elapsed = _
            Math.Min((timestamp - presentationTimestamp) / CDbl(Stopwatch.Frequency), MaximumPresentationStepSeconds)
        presentationTimestamp = timestamp
        presentationSeconds += elapsed
        If actionAnimation Is Nothing Then Return
        ' While a popup is open, only the popup advances, and it closes itself once finished.
        If orderPopup IsNot Nothing Then
            orderPopup.Advance(elapsed)
            If orderPopup.Finished Then CloseOrderPopup()
            Return
        End If
        Dim previousSpeech = actionAnimation.Speech
        actionAnimation.Advance(elapsed)
        ' The map focuses a speaker only when a new speech begins, not on every frame of the
        ' same speech.
        If actionAnimation.Speech IsNot Nothing AndAlso
           actionAnimation.Speech IsNot previousSpeech Then
            playWindow.MapPart.FocusSpeaker(actionAnimation.Speech)
        End If
        Dim pending = actionAnimation.PendingPopup
        ' A report can come from a running exchange or wait as the pending popup.
        Dim report = If(actionAnimation.ExchangeReport, TryCast(pending, UiCombatReport))
        If report IsNot Nothing Then
            ' A report that is not already shown clears interaction and builds the combat
            ' window once.
            If Not ReferenceEquals(shownReport, report) Then
                ClearInteraction()
                shownReport = report
                playWindow.CombatPanel = New CombatReportWindow(report,
                    AddressOf ui.GetAnimationFrameCount, data.Phase, Nothing, data)
                playWindow.MapPart.FocusExchange(actionAnimation.ExchangeShot)
            End If
            If playWindow.CombatPanel IsNot Nothing Then playWindow.CombatPanel.Advance(elapsed)
            ' A pending report holds the animation. The map part is marked complete, and
            ' playback waits until HandleOrderPopupInput dismisses the panel.
            If TypeOf pending Is UiCombatReport Then
                playWindow.CombatPanel.MapPlaybackComplete = True
                Return
            End If
        End If
        If pending IsNot Nothing Then
            ClearInteraction()
            ' A captured flag opens its window and plays a sound chosen by faction id: ids 1
            ' and 3 share one sound, and ids 2 and 4 each have their own.
            Dim flag = TryCast(pending, UiFlagCaptured)
            If flag IsNot Nothing Then
                orderPopup = New FlagCaptureWindow(flag, data.Phase)
                Select Case flag.Flag.FactionId
                    Case 1, 3 : ui.Sounds?.Play(ActionSound.GuardHurray)
                    Case 2 : ui.Sounds?.Play(ActionSound.PackCapture)
                    Case 4 : ui.Sounds?.Play(ActionSound.Wheels)
                End Select
            End If
            AddWindow(orderPopup)
            Return
        End If
        ' Completed playback is removed, the view is fetched again, and a finished game
        ' switches to Inspect mode.
        If actionAnimation.IsComplete Then
            actionAnimation = Nothing
            playWindow.MapPart.Animation = Nothing
            RefreshPlayerView()
            ' A finished game leaves the player inspecting the map.
            If data.GameOver Then mode = PlayMode.Inspect
            ' If the selected unit no longer exists, selection moves to the next own unit
            ' after its id.
            If Not ui.IsComputerTurn AndAlso data.GetUnit(selectedUnitId) Is Nothing Then
                SelectUnit(NextOwnedUnit(selectedUnitId))
            End If
            ' The camera follows a keyboard step only once its animation is over.
            If followKeyboardStep Then CenterOnSelected()
            followKeyboardStep = False
            RefreshGameplayPanel()
        Else
            playWindow.GameplayPart.OrderText = actionAnimation.StatusText
        End If
    End Sub

    Friend ReadOnly Property HasOrderPopup As Boolean
        Get
            Return orderPopup IsNot Nothing OrElse playWindow.CombatPanel IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when the input dismissed something. A combat panel is checked before
    ''' the order popup. The code requires one of them to be open, because orderPopup is used
    ''' directly otherwise.
    ''' </summary>
    Friend Function HandleOrderPopupInput(input As InputEvent) As Boolean
        If playWindow.CombatPanel IsNot Nothing Then
            If Not playWindow.CombatPanel.ShouldDismiss(input) Then Return False
            playWindow.CombatPanel = Nothing
            ' Dismissing lets the held animation continue past its report.
            actionAnimation.DismissPopup()
            shownReport = Nothing
            Return True
        End If
        If Not orderPopup.ShouldDismiss(input) Then Return False
        CloseOrderPopup()
        Return True
    End Function

    Private Sub CloseOrderPopup()
        RemoveWindow(orderPopup.Id)
        orderPopup = Nothing
        actionAnimation.DismissPopup()
    End Sub

    ''' <summary>
    ''' Fetches the player view again and shows this screen, keeping selection and camera as
    ''' they were.
    ''' </summary>
    Friend Sub ReturnFromBase()
        RefreshPlayerView()
        RefreshGameplayPanel()
        ui.RequestScreen(Me)
    End Sub

    ''' <summary>
    ''' Fetches a fresh view and drops everything that pointed into the old one: the keyboard
    ''' target, aiming marks, the inspected hex and the preview.
    ''' </summary>
    Private Sub RefreshPlayerView()
        keyboardTarget = Nothing
        playWindow.MapPart.AimingByKey = False
        ' The previous round number is kept so that the sky clock restarts only when the round
        ' actually changes.
        Dim previousRound = data.RoundNumber
        data = ui.RequestPlayerView()
        If data.RoundNumber <> previousRound Then phaseStartedAt = presentationSeconds
        inspectedHex = Nothing
        playWindow.MapPart.SetPlayerView(data)
        ClearPreview()
    End Sub

    ''' <summary>Commits the displayed frame, records the frame time and reports
    ''' the milliseconds left until the next frame, 0 or -1 when nothing moves.</summary>
    Public Function CompleteFrame(drawSeconds As Double, startedAt As Long) As Integer
        playWindow.MapPart.CommitDisplayedFrame()
        ' When the camera moved or the screen is focused, the draw time is recorded and the
        ' wait is the budget minus the time spent. Example: 5 ms since startedAt gives
        ' floor(16.67 − 5) = 11 ms.
        If camera.CommitFrame(playWindow.MapPart.ProposedPosition, timestamp, panKeys) OrElse animating Then
            frameRate.Record(drawSeconds)
            Dim elapsed = (Stopwatch.GetTimestamp - startedAt) * 1000.0 / Stopwatch.Frequency
            Return Math.Max(0, CInt(Math.Floor(FrameIntervalMilliseconds - elapsed)))
        ElseIf frameRate.HasSample Then
            frameRate.Reset()
            Return 0
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Handles a play-window control. Every control first cancels keyboard aiming and, except
    ''' the cargo control, cancels shore mode.
    ''' </summary>
    Private Sub HandleControl(control As PlayControl)
        ResetKeyboardAiming()
        If control <> PlayControl.Cargo Then choosingShore = False
        ' The main menu stays reachable during playback and the computer's turn; all other
        ' controls are refused then.
        If control = PlayControl.MainMenu Then ui.RequestMainMenu() : Return
        If actionAnimation IsNot Nothing OrElse ui.IsComputerTurn Then Return
        Select Case control
            Case PlayControl.Cargo : HandleCargoButton()
            Case PlayControl.Rules : ui.OpenRules()
            Case PlayControl.Inspect
                mode = PlayMode.Inspect
                ClearPreview()
            Case PlayControl.MoveOrAttack
                If data.GameOver Then Return
                mode = PlayMode.MoveOrAttack
                ClearPreview()
                ' Switching to Move/Attack with a unit that cannot take orders selects the
                ' first own unit instead.
                If Not CanCommand(data.GetUnit(selectedUnitId)) Then _
                    SelectUnit(NextOwnedUnit(0), True)
            Case PlayControl.NextUnit
                SelectUnit(NextSelection(), True)
            Case PlayControl.Recruit
                Dim unit = data.GetUnit(selectedUnitId)
                ' Recruitment targets the selected hex, or else the selected unit's position,
                ' or else no hex.
                Dim hex As Point? = If(selectedHex.HasValue, selectedHex,
                                       If(unit IsNot Nothing, New Point?(unit.Position), Nothing))
                ui.RequestScreen(New RecruitmentScreenClass(ui, Me, data, hex))
            Case PlayControl.EndTurn
                ' On success, a computer turn clears the selection and message. Any other next
                ' turn selects the first own unit and shows the new-turn screen.
                Dim result = ui.EndTurn()
                latestResult = result.Message
                If result.Succeeded Then
                    RefreshPlayerView()
                    mode = PlayMode.MoveOrAttack
                    If ui.IsComputerTurn Then
                        SelectUnit(Nothing)
                        latestResult = Nothing
                    Else
                        SelectUnit(NextOwnedUnit(0))
                        ui.RequestScreen(New NewTurnScreenClass(ui, data, Me))
                    End If
                End If
        End Select
        RefreshGameplayPanel()
    End Sub

    ''' <summary>
    ''' Handles a left click; badgeId names the clicked unit badge, if any. Shore mode turns the
    ''' click into a landing.
    ''' </summary>
    Private Sub HandleHexClick(hex As Point?, badgeId As Integer)
        If actionAnimation IsNot Nothing OrElse ui.IsComputerTurn Then Return
        If choosingShore Then
            If hex.HasValue Then LandAt(hex.Value)
            Return
        End If
        Dim unit = data.GetUnit(badgeId)
        ' When the badge names no unit on this hex, cycle through the
        ' stack, starting after the selected unit when it stands there.
        If hex.HasValue Then
            ' Example: a stack holds ids 4, 7 and 9, and 7 is selected there, so the click
            ' gives 9. With 9 selected it wraps to 4. With nothing of the stack selected it
            ' starts at 4.
            If unit Is Nothing OrElse unit.IsDestroyed OrElse unit.Position <> hex.Value Then
                Dim selected = data.GetUnit(selectedUnitId)
                Dim afterId = If(selected IsNot Nothing AndAlso selected.Position = hex.Value,
                                 selectedUnitId, 0)
                unit = NextInStack(hex.Value, afterId, False)
            End If
        End If
        If hex.HasValue AndAlso unit IsNot Nothing Then
            SelectUnit(unit, True)
        Else
            ' Clicking the already selected hex again leaves it cleared; any other empty hex
            ' becomes the selected hex.
            Dim same = Nullable.Equals(selectedHex, hex)
            SelectUnit(Nothing)
            If Not same Then selectedHex = hex
        End If
        RefreshGameplayPanel()
    End Sub

    ''' <summary>
    ''' Carries out the selected unit's order against the hex that a
    ''' right-click points at; an enemy there turns it into an attack.
    ''' </summary>
    Private Sub HandleHexTarget(hex As Point)
        ' Shore mode comes before the mode check, so a right-click can land a passenger in
        ' either mode.
        If choosingShore Then LandAt(hex) : Return
        If mode <> PlayMode.MoveOrAttack OrElse actionAnimation IsNot Nothing OrElse
           Not CanCommand(data.GetUnit(selectedUnitId)) Then Return
        ResetKeyboardAiming()
        ExecuteOrder(OrderForHex(hex))
        RefreshGameplayPanel()
    End Sub

    ''' <summary>
    ''' Changes the selection and resets everything tied to the old one: aiming, shore mode,
    ''' flash, selected hex and preview. When acknowledge is set and the unit is one's own, a
    ''' sound is played.
    ''' </summary>
    Private Sub SelectUnit(unit As PlayerUnitView, Optional acknowledge As Boolean = False,
                           Optional byKeyboard As Boolean = False)
        ResetKeyboardAiming()
        choosingShore = False
        keyboardSelection = byKeyboard
        playWindow.MapPart.FlashCell = Nothing
        If acknowledge AndAlso IsOwnedUnit(unit) Then
            Dim individual = unit.Individuals.FirstOrDefault(
                Function(inside As PlayerIndividualView) Not inside.IsDestroyed)
            If individual IsNot Nothing Then
                ' The sound follows the base sprite set of the unit's first living individual.
                ' Type 1 plays even when the same unit is reselected; other types play only
                ' when the selection changes, and unlisted types play nothing.
                Dim [type] = UnitArt.BaseSpriteSetId(individual.SpriteSetId)
                If [type] = 1 OrElse unit.Id <> selectedUnitId Then
                    Select Case [type]
                        Case 0, 2 : ui.Sounds?.Play(ActionSound.YesSir)
                        Case 1 : ui.Sounds?.Play(ActionSound.Wingbeat)
                        Case 3 : ui.Sounds?.Play(ActionSound.HippoSnort)
                        Case 11
                            ui.Sounds?.Play(ActionSound.MeBig)
                        Case 17 To 19
                            ui.Sounds?.Play(ActionSound.Wheels)
                    End Select
                End If
            End If
        End If
        selectedHex = Nothing
        selectedUnitId = If(unit Is Nothing, 0, unit.Id)
        playWindow.MapPart.SelectedUnitId = selectedUnitId
        ClearPreview()
    End Sub

    ''' <summary>
    ''' A roster choice selects only living own units and centres the camera on them.
    ''' </summary>
    Private Sub SelectFromRoster(id As Integer)
        If ui.IsComputerTurn OrElse actionAnimation IsNot Nothing Then Return
        Dim unit = data.GetUnit(id)
        If IsOwnedUnit(unit) Then
            SelectUnit(unit, True)
            camera.CenterOn(playWindow.MapPart.Projection.Center(unit.Position))
            RefreshGameplayPanel()
        End If
    End Sub

    ''' <summary>
    ''' Clears both the screen's preview fields and the map window's copies, so the map never
    ''' draws a preview the panel no longer describes.
    ''' </summary>
    Private Sub ClearPreview()
        previewHex = Nothing
        previewOrder = Nothing
        orderPreview = Nothing
        sightPreview = Nothing
        playWindow.MapPart.HoverOrder = Nothing
        playWindow.MapPart.OrderPreview = Nothing
        playWindow.MapPart.SightPreview = Nothing
    End Sub

    ''' <summary>
    ''' Updates the hover preview for the pointer, asking the engine again only when the pointer
    ''' enters a new hex.
    ''' </summary>
    Private Sub UpdateTargetPreview(focused As Boolean, pointer As Point)
        If choosingShore OrElse passengerPicker IsNot Nothing Then Return
        Dim unit = data.GetUnit(selectedUnitId)
        Dim cell As Point
        Dim badgeId As Integer
        Dim found = focused AndAlso Not camera.IsDragging _
            AndAlso playWindow.MapPart.TryPickHex(pointer, cell, badgeId)
        Dim hex As Point? = If(found, cell, New Point?)
        ' The information panel is refreshed whenever the hovered hex changes, including when
        ' it changes to no hex.
        If Not Nullable.Equals(inspectedHex, hex) Then inspectedHex = hex : RefreshGameplayPanel()
        ' Previews need a living own unit. After the game ends, only Inspect mode previews.
        Dim selectedRules = IsOwnedUnit(unit) AndAlso (mode = PlayMode.Inspect OrElse Not data.GameOver)
        ' No preview is shown on the unit's own hex unless all of these hold: the mode is
        ' Move/Attack, the unit has no minimum attack range, and a unit of another player
        ' shares the hex. In that case the preview is an attack on the unit's own hex.
        If Not focused OrElse actionAnimation IsNot Nothing OrElse
           camera.IsDragging OrElse Not selectedRules OrElse Not found OrElse
           (cell = unit.Position AndAlso
            (mode = PlayMode.Inspect OrElse unit.MinimumAttackRange > 0 OrElse
             Not data.GetUnitsAt(cell.X, cell.Y).Any(
                 Function(inside) inside.PlayerId <> data.CurrentPlayerId))) Then
            If previewHex.HasValue Then ClearPreview() : RefreshGameplayPanel()
            Return
        End If
        ' Staying on the same hex keeps the preview that is already shown.
        If previewHex.HasValue AndAlso previewHex.Value = cell Then Return
        ClearPreview()
        previewHex = cell
        ' Inspect mode asks for a sight preview; Move/Attack mode asks for an order preview.
        If mode = PlayMode.Inspect Then
            sightPreview = ui.RequestSightPreview(selectedUnitId, cell)
            playWindow.MapPart.SightPreview = sightPreview
        Else
            previewOrder = OrderForHex(cell)
            orderPreview = ui.RequestOrderPreview(previewOrder)
            playWindow.MapPart.HoverOrder = previewOrder
            playWindow.MapPart.OrderPreview = orderPreview
        End If
        RefreshGameplayPanel()
    End Sub

    ''' <summary>
    ''' Any unit of another player in the view turns the order into an attack. An empty hex or
    ''' one with only own units gives a move.
    ''' </summary>
    Private Function OrderForHex(hex As Point) As UnitOrderClass
        For Each inside In data.GetUnitsAt(hex.X, hex.Y)
            If inside.PlayerId <> data.CurrentPlayerId Then _
                Return UnitOrderClass.Attack(selectedUnitId, hex.X, hex.Y)
        Next
        Return UnitOrderClass.Move(selectedUnitId, hex.X, hex.Y)
    End Function

    Private Function CanCommand(unit As PlayerUnitView) As Boolean
        Return Not ui.IsComputerTurn AndAlso Not data.GameOver AndAlso IsOwnedUnit(unit)
    End Function

    Private Function IsOwnedUnit(unit As PlayerUnitView) As Boolean
        Return unit IsNot Nothing AndAlso Not unit.IsDestroyed _
            AndAlso unit.PlayerId = data.CurrentPlayerId
    End Function

    ''' <summary>
    ''' Sends the order to the engine and stores its message. Only a successful result starts
    ''' playback, and the returned flag lets callers react to failure.
    ''' </summary>
    Private Function ExecuteOrder(order As UnitOrderClass) As Boolean
        Dim result = ui.SubmitOrder(order)
        latestResult = result.Message
        If result.Succeeded Then StartOrderPlayback(result)
        Return result.Succeeded
    End Function

    ''' <summary>
    ''' UnitAnimationClass.Start may return Nothing. In that case nothing plays, and the view is
    ''' refreshed at once so the result still shows.
    ''' </summary>
    Private Sub StartOrderPlayback(result As PlayerActionResult)
        actionAnimation = UnitAnimationClass.Start(result.UiHappenings, data,
                                                   AddressOf ui.GetAnimationFrameCount, ui.Sounds)
        playWindow.MapPart.Animation = actionAnimation
        If actionAnimation?.Speech IsNot Nothing Then _
            playWindow.MapPart.FocusSpeaker(actionAnimation.Speech)
        ClearPreview()
        If actionAnimation IsNot Nothing Then
            playWindow.GameplayPart.OrderText = actionAnimation.StatusText
            playWindow.GameplayPart.ResultText = Nothing
        Else
            RefreshPlayerView()
        End If
    End Sub

    ''' <summary>
    ''' In Move/Attack mode, selection cycles first through own units in the same hex; in
    ''' Inspect mode, through any unit there. When the stack offers no other unit, it moves to
    ''' the next own unit.
    ''' </summary>
    Private Function NextSelection() As PlayerUnitView
        Dim current = data.GetUnit(selectedUnitId)
        If current IsNot Nothing Then
            Dim stacked = NextInStack(current.Position, current.Id, mode = PlayMode.MoveOrAttack)
            If stacked IsNot Nothing AndAlso stacked.Id <> selectedUnitId Then Return stacked
        End If
        Return NextOwnedUnit(selectedUnitId)
    End Function

    ''' <summary>Cycles inside one hex: the next higher id follows the last
    ''' selected one and wraps around.</summary>
    Private Function NextInStack(hex As Point, afterId As Integer, ownedOnly As Boolean) As PlayerUnitView
        ' One pass finds both the lowest id and the lowest id above afterId. Example: ids 3, 5
        ' and 8 with afterId 5 give 8; with afterId 8 the search wraps to 3.
        Dim first As PlayerUnitView = Nothing
        Dim nextHigher As PlayerUnitView = Nothing
        For Each unit In data.GetUnitsAt(hex.X, hex.Y)
            If ownedOnly AndAlso unit.PlayerId <> data.CurrentPlayerId Then Continue For
            If first Is Nothing OrElse unit.Id < first.Id Then first = unit
            If unit.Id > afterId AndAlso (nextHigher Is Nothing OrElse unit.Id < nextHigher.Id) _
            Then nextHigher = unit
        Next
        Return If(nextHigher, first)
    End Function

    ''' <summary>
    ''' Same wrap-around search over every living own unit in the view. It returns Nothing only
    ''' when the player has none.
    ''' </summary>
    Private Function NextOwnedUnit(afterId As Integer) As PlayerUnitView
        Dim first As PlayerUnitView = Nothing
        Dim nextHigher As PlayerUnitView = Nothing
        For Each unit In data.Units
            If unit.IsDestroyed OrElse unit.PlayerId <> data.CurrentPlayerId Then Continue For
            If first Is Nothing OrElse unit.Id < first.Id Then first = unit
            If unit.Id > afterId AndAlso (nextHigher Is Nothing OrElse unit.Id < nextHigher.Id) _
            Then nextHigher = unit
        Next
        Return If(nextHigher, first)
    End Function

    ''' <summary>
    ''' Rebuilds the panel texts, roster and control states from the screen's fields. It is
    ''' called after almost every state change, so the display follows the fields.
    ''' </summary>
    Private Sub RefreshGameplayPanel()
        playWindow.MapPart.LandingHexes = If(choosingShore, availableShores, Nothing)
        With playWindow.GameplayPart
            .Data = data
            .SelectedUnitId = selectedUnitId
            .SelectedHex = selectedHex
            playWindow.MapPart.SelectedHex = selectedHex
            .Preview = orderPreview
            ' The roster accepts choices only while no playback runs and it is not the
            ' computer's turn.
            playWindow.RosterPart.SetView(data, selectedUnitId, actionAnimation Is Nothing AndAlso Not ui.IsComputerTurn)
            ' The win or draw text waits until the final playback is over.
            If data.GameOver AndAlso actionAnimation Is Nothing Then
                .TurnText = If(data.IsDraw, "Draw",
                               data.WinningPlayerName & " wins")
            ElseIf ui.IsComputerTurn Then
                .TurnText = $"Round {data.RoundNumber}   {DayCycle.PhaseName(data.Phase)}   ·   AI turn"
            Else
                Dim modeText = If(mode = PlayMode.Inspect, "Inspect", "Move/Attack")
                .TurnText = $"Round {data.RoundNumber}   {DayCycle.PhaseName(data.Phase)}   ·   {data.CurrentPlayerName}   ·   {modeText}"
            End If
            .HexText = Nothing
            ' The hex line describes the hovered hex only while no hex is selected.
            If inspectedHex.HasValue AndAlso Not selectedHex.HasValue Then
                Dim hex = inspectedHex.Value
                Dim elevation = data.Map.GroundElevationAt(hex.X, hex.Y)
                Dim terrainName = "Unexplored"
                ' A missing elevation marks the hex as unexplored, and its terrain is not
                ' shown.
                If elevation IsNot Nothing Then
                    terrainName = If(data.Map.TerrainAt(hex.X, hex.Y) = TerrainKind.Sea,
                        "Sea   Depth " & data.Map.SeaDepthAt(hex.X, hex.Y),
                        TerrainArt.DisplayName(data.Map.TerrainAt(hex.X, hex.Y)) &
                        "   Ground " & elevation.Value.ToString("+0;-0;0"))
                End If
                .HexText = $"({hex.X}, {hex.Y})  {terrainName}"
                Dim flag = data.VictoryFlags.FirstOrDefault(Function(item) item.Position = hex)
                If flag IsNot Nothing Then .HexText &= $"    {flag.RegimeName} {flag.Caption}"
            End If
            ' During playback the order and result lines belong to the animation's status and
            ' are left alone.
            If actionAnimation Is Nothing Then
                .OrderText = If(ui.IsComputerTurn, "The enemy is taking its turn.", DescribeTargeting())
                .ResultText = latestResult
            End If
            Dim commandable = actionAnimation Is Nothing AndAlso Not ui.IsComputerTurn
            ' The next-unit control is enabled only when NextSelection yields a unit other
            ' than the selected one.
            Dim nextUnit = If(commandable, NextSelection(), Nothing)
            Dim cargo = data.GetUnit(selectedUnitId)
            If Not IsOwnedUnit(cargo) OrElse Not cargo.CanCarry Then cargo = Nothing
            ' The flags follow from the mode and game state. The fifth is true only when the
            ' current player owns a base flag, and the cargo control receives the unit only
            ' when it is a living own carrier.
            playWindow.UpdateControls(commandable AndAlso mode <> PlayMode.Inspect,
                          commandable AndAlso mode <> PlayMode.MoveOrAttack AndAlso Not data.GameOver,
                          nextUnit IsNot Nothing AndAlso nextUnit.Id <> selectedUnitId,
                          commandable AndAlso Not data.GameOver,
                          commandable AndAlso Not data.GameOver AndAlso
                          data.VictoryFlags.Any(Function(flag) flag.IsBase AndAlso
                                                              flag.PlayerId = data.CurrentPlayerId),
                          cargo, choosingShore)
        End With
    End Sub
    ''' <summary>
    ''' Chooses the order line from the current state. The checks run in order and the first
    ''' match wins, so shore mode and a selected hex take priority over unit hints.
    ''' </summary>
    Private Function DescribeTargeting() As String
        If choosingShore Then Return "Click a green shore hex to unload or press its numpad direction. Esc cancels."
        If selectedHex.HasValue AndAlso
           data.VictoryFlags.Any(Function(flag) flag.IsBase AndAlso
                                   flag.Position = selectedHex.Value AndAlso
                                   flag.PlayerId = data.CurrentPlayerId) Then
            Return "Select Recruit to buy units at this base. Garrisoned individuals receive double defensive HP."
        End If
        If selectedHex.HasValue Then Return "Click this hex again to clear selection. Select a unit on the map or in the roster to give orders."
        If selectedUnitId = 0 Then Return "Click an occupied hex to select a unit, or an empty hex to inspect the terrain."
        If Not IsOwnedUnit(data.GetUnit(selectedUnitId)) Then Return "Enemy unit. Select one of your own units to give orders."
        If mode = PlayMode.Inspect Then
            If sightPreview IsNot Nothing Then Return DescribeSight(sightPreview)
            Return "Select one of your units and hover over another hex to preview its line of sight."
        End If
        ' A finished game in Move/Attack mode shows no order hint.
        If data.GameOver Then Return ""
        If previewOrder Is Nothing AndAlso keyboardPreview Then Return "Choose a neighbouring hex to move one step."
        Dim unit = data.GetUnit(selectedUnitId)
        ' Without a hovered order, a transport describes its cargo.
        If previewOrder Is Nothing AndAlso unit.IsCargoShip Then
            If unit.CargoName Is Nothing Then Return "Empty transport. Load one land unit from an adjacent shore [L]."
            Return $"Aboard: {unit.CargoName}. Choose Unload [L], then an adjacent shore."
        End If
        If previewOrder Is Nothing AndAlso unit.IsTruck Then
            If unit.CargoName IsNot Nothing Then
                Return $"Aboard: {unit.CargoName} ({unit.CargoCount}/4). Unload here for 25 AP [L]."
            End If
            Return "Empty truck. Bring a unit of up to four onto this hex, then choose Load [L]. Handling costs 25 AP."
        End If
        If previewOrder Is Nothing Then Return "Click an occupied hex to select a unit or an empty hex to inspect it. Right-click to move or attack."
        If Not orderPreview.Succeeded Then Return "Not possible · " & orderPreview.Message
        If previewOrder.Kind = OrderKind.Move Then
            ' A "~" marks AP figures that the engine only estimated.
            Dim prefix = If(orderPreview.IsEstimated, "~", "")
            Return $"Move to hex {previewOrder.Destination.X}, {previewOrder.Destination.Y}" &
                $"  ·  {prefix}{orderPreview.APCost} AP, {prefix}{orderPreview.RemainingAP} AP left"
        End If
        ' An estimated attack gives only the target and AP cost, because the odds depend on
        ' terrain that is not yet known.
        If orderPreview.IsEstimated Then _
            Return $"Attack {orderPreview.Combat.TargetName}" &
                "  ·  Unknown terrain may obstruct fire" &
                $"  ·  {orderPreview.APCost} AP if fired"
        Dim combat = orderPreview.Combat
        Dim response = If(combat.TargetCanRespond, "Defenders may respond", "No response")
        ' The hit chance uses P1 format, so 0.4235 shows as 42.4 with a percent sign.
        Return $"Attack {combat.TargetName} ({combat.TargetIndividualCount})" &
            $"  ·  Range {combat.Range}" &
            $"  ·  Forest {combat.ForestCount}{If(combat.UphillFire, "  ·  Uphill fire ÷2", "")}" &
            $"  ·  Avg. hit {combat.HitProbability:P1}/shot" &
            $"  ·  {response}" &
            $"  ·  {orderPreview.APCost} AP"
    End Function

    ' Describes the line-of-sight preview for the information panel.
    Private Shared Function DescribeSight(preview As PlayerSightPreview) As String
        Dim status As String
        ' The main status comes from the sight status. Forest and terrain blocks add the
        ' blocking hex when it is known.
        Select Case preview.Status
            Case PlayerSightStatus.OutOfRange
                status = $"Outside reconnaissance range ({preview.MaximumRange})"
            Case PlayerSightStatus.UnknownTerrain
                status = "Unknown terrain may obstruct sight"
            Case PlayerSightStatus.Blocked, PlayerSightStatus.RidgeBlocked
                status = If(preview.Status = PlayerSightStatus.Blocked, "Forest", "Terrain ridge") & " blocks sight"
                If preview.Obstruction.HasValue Then _
                    status &= $" at ({preview.Obstruction.Value.X}, {preview.Obstruction.Value.Y})"
            Case PlayerSightStatus.UnitsDetectable
                status = $"Can spot units ({preview.RequiredUnitPoints} needed)"
            Case PlayerSightStatus.TerrainOnly
                status = $"Terrain only ({preview.RequiredUnitPoints} needed to spot units)"
            Case Else
                status = "Terrain visible"
        End Select
        Dim reveal As String
        ' The side-wide reveal note is added only when it tells something the status does not.
        ' Spotted units are not repeated when this unit already sees them, and terrain
        ' knowledge is mentioned only when this unit's own sight fails.
        Select Case preview.Visibility
            Case PlayerHexVisibility.UnitsVisible
                reveal = If(preview.Status = PlayerSightStatus.UnitsDetectable, "", "  ·  Your side can spot units")
            Case PlayerHexVisibility.TerrainVisible
                reveal = If(preview.Status = PlayerSightStatus.Blocked OrElse
                            preview.Status = PlayerSightStatus.RidgeBlocked OrElse
                            preview.Status = PlayerSightStatus.UnknownTerrain OrElse
                            preview.Status = PlayerSightStatus.OutOfRange,
                            "  ·  Your side sees terrain", "")
            Case PlayerHexVisibility.Explored
                reveal = "  ·  Target explored earlier"
            Case Else
                reveal = "  ·  Target unexplored"
        End Select
        Dim unit = If(preview.Distance = 1, "hex", "hexes")
        ' An out-of-range preview leaves out the recon arithmetic; otherwise it appears, for
        ' example "Recon 6 − 4 = 2".
        If preview.Status = PlayerSightStatus.OutOfRange Then _
            Return $"LOS to ({preview.Target.X}, {preview.Target.Y})  ·  {preview.Distance} {unit}  ·  {status}{reveal}"
        Return $"LOS to ({preview.Target.X}, {preview.Target.Y})  ·  {preview.Distance} {unit}  ·  " &
            $"Recon {preview.ReconPoints} − {preview.Distance} = {preview.RemainingPoints}  ·  {status}{reveal}"
    End Function

    ''' <summary>
    ''' Walks the living own units in id order, backwards when asked, from the one after the
    ''' current selection, and selects the first that can move or attack. Example: ids 2, 5 and
    ''' 9 with 5 selected, going forwards, try 9, then 2, then 5.
    ''' </summary>
    Friend Sub CycleKeyboardUnit(backwards As Boolean, Optional startOfTurn As Boolean = False)
        Dim units = data.Units.Where(AddressOf IsOwnedUnit).OrderBy(Function(unit) unit.Id).ToList
        If backwards Then units.Reverse()
        ' startOfTurn starts from index -1, so the search begins at the first unit. A
        ' selection outside the list also gives -1, through FindIndex.
        Dim current = If(startOfTurn, -1, units.FindIndex(
                          Function(unit) unit.Id = selectedUnitId))
        For offset = 1 To units.Count
            Dim unit = units((current + offset) Mod units.Count)
            If HasKeyboardAction(unit) Then
                mode = PlayMode.MoveOrAttack
                SelectUnit(unit, True, True)
                ' The keyboard now owns the preview, so the mouse hover preview stays paused
                ' until the pointer moves.
                keyboardPreview = True
                inspectedHex = Nothing
                latestResult = Nothing
                CenterOnSelected()
                FlashKeyboardHex(unit.Position, False)
                RefreshGameplayPanel()
                Return
            End If
        Next
        ' Reached when no unit passes, including when the player has no living units.
        latestResult = "No friendly unit can move or attack this turn."
        RefreshGameplayPanel()
    End Sub

    ''' <summary>
    ''' A unit has a keyboard action when it has AP and the engine accepts either a one-hex move
    ''' across any edge or an attack on any hex with an enemy unit. Each call may ask the engine
    ''' for up to six move previews plus one per enemy hex.
    ''' </summary>
    Private Function HasKeyboardAction(unit As PlayerUnitView) As Boolean
        If unit.ActionPoints <= 0 Then Return False
        For edge = 0 To 5
            Dim cell = TerrainArt.NeighborAcrossEdge(unit.Position.X, unit.Position.Y, edge)
            If ui.RequestOrderPreview(UnitOrderClass.MoveOneHex(unit.Id, cell)).Succeeded Then
                Return True
            End If
        Next
        Return VisibleEnemyHexes().Any(Function(cell) _
            ui.RequestOrderPreview(UnitOrderClass.Attack(unit.Id, cell.X, cell.Y)).Succeeded)
    End Function

    ''' <summary>
    ''' Gives the distinct positions of living units of other players, ordered by unit id. This
    ''' order fixes the NumPad0 target cycle.
    ''' </summary>
    Private Function VisibleEnemyHexes() As IEnumerable(Of Point)
        Return data.Units.Where(Function(unit) Not unit.IsDestroyed AndAlso
            unit.PlayerId <> data.CurrentPlayerId).OrderBy(Function(unit) unit.Id).Select(
            Function(unit) unit.Position).Distinct
    End Function

    ''' <summary>
    ''' Steps the unit one hex through the engine. On success the camera follows, straight away
    ''' or after the animation. On failure a blocked flash appears on the target hex, or on the
    ''' unit's own hex when the target lies off the map.
    ''' </summary>
    Private Sub MoveByKey(unit As PlayerUnitView, edge As Integer)
        ResetKeyboardAiming()
        ClearPreview()
        keyboardPreview = True
        inspectedHex = Nothing
        Dim cell = TerrainArt.NeighborAcrossEdge(unit.Position.X, unit.Position.Y, edge)
        If ExecuteOrder(UnitOrderClass.MoveOneHex(unit.Id, cell)) Then
            followKeyboardStep = actionAnimation IsNot Nothing
            If Not followKeyboardStep Then CenterOnSelected()
        Else
            CenterOnSelected()
            Dim onMap = cell.X >= 0 AndAlso cell.X < data.Map.Width AndAlso
                cell.Y >= 0 AndAlso cell.Y < data.Map.Height
            FlashKeyboardHex(If(onMap, cell, unit.Position), True)
        End If
    End Sub

    ''' <summary>
    ''' The flash lasts 0.7 s of presentation time, so it does not expire while the screen is
    ''' unfocused.
    ''' </summary>
    Private Sub FlashKeyboardHex(cell As Point, blocked As Boolean)
        playWindow.MapPart.FlashCell = cell
        playWindow.MapPart.FlashBlocked = blocked
        playWindow.MapPart.FlashUntil = presentationSeconds + 0.7
    End Sub

    ''' <summary>
    ''' Moves to the next enemy hex this unit can attack, previews that attack and centres the
    ''' camera on it.
    ''' </summary>
    Private Sub CycleKeyboardTarget(unit As PlayerUnitView)
        ' The previous target is saved before ResetKeyboardAiming clears it.
        Dim previous = keyboardTarget
        ResetKeyboardAiming()
        ClearPreview()
        keyboardPreview = True
        inspectedHex = Nothing
        Dim targets = VisibleEnemyHexes().Where(Function(cell) _
            ui.RequestOrderPreview(UnitOrderClass.Attack(unit.Id, cell.X, cell.Y)).Succeeded).ToList
        If targets.Count = 0 Then
            latestResult = "No enemy in range that this unit can attack."
            Return
        End If
        ' A target that is no longer valid gives index -1, so cycling starts at the first
        ' target. Example: with three targets and the previous one at index 2, (2 + 1) Mod 3
        ' wraps to 0.
        Dim current = If(previous.HasValue, targets.IndexOf(previous.Value), -1)
        Dim target = targets((current + 1) Mod targets.Count)
        keyboardTarget = target
        previewHex = target
        previewOrder = UnitOrderClass.Attack(unit.Id, target.X, target.Y)
        orderPreview = ui.RequestOrderPreview(previewOrder)
        playWindow.MapPart.HoverOrder = previewOrder
        playWindow.MapPart.OrderPreview = orderPreview
        playWindow.MapPart.AimingByKey = True
        latestResult = Nothing
        camera.CenterOn(playWindow.MapPart.Projection.Center(target))
    End Sub

    ''' <summary>
    ''' The preview is cleared only when the keyboard owned it, so a mouse hover preview
    ''' survives a reset.
    ''' </summary>
    Private Sub ResetKeyboardAiming()
        If keyboardPreview Then ClearPreview()
        keyboardPreview = False
        keyboardTarget = Nothing
        playWindow.MapPart.AimingByKey = False
    End Sub

    ''' <summary>
    ''' Only a real change in pointer position hands the preview back to the mouse; repeated
    ''' reports of the same position keep keyboard aiming.
    ''' </summary>
    Friend Sub PointerMoved(position As Point)
        If position <> lastPointer AndAlso keyboardPreview Then ResetKeyboardAiming()
        lastPointer = position
    End Sub

    ''' <summary>
    ''' Does nothing when the selected unit is gone or no unit is selected.
    ''' </summary>
    Private Sub CenterOnSelected()
        Dim unit = data.GetUnit(selectedUnitId)
        If unit IsNot Nothing Then camera.CenterOn(playWindow.MapPart.Projection.Center(unit.Position))
    End Sub

    Private Enum PlayMode
        Inspect
        MoveOrAttack
    End Enum
End Class
