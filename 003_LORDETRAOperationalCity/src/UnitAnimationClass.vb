' Plays back a list of server-resolved happenings as a sequence of timed phases. BeginPhase reads
' the happening at eventIndex, picks its duration, sounds and status text, and may take in
' following happenings by raising phaseEnd; Advance spends time, applies each finished phase to
' the player view and starts the next. A combat report or flag capture halts playback until
' DismissPopup. The drawing queries read the same elapsed and duration to place, pose and animate
' units.
Imports System.Drawing
Imports LORDETRA.Core
Imports LORDETRA.Terrain

''' <summary>
''' Plays the happenings the server already resolved, one element at a time, as time is advanced. Each element is applied to
''' the player view when its presentation ends; a batch of losses is applied when it begins, and a recon change that follows a
''' move is applied halfway through the move.
''' 
''' Strictly presentation: the player view is mutated here but no orders are submitted from it.
''' </summary>
Friend Class UnitAnimationClass

    ''' <summary>Seconds per unit-sprite frame while idle, moving and attacking.</summary>
    Private Const IdleFrameSeconds = 0.2,
            MovementFrameSeconds = 0.1,
            AttackFrameSeconds = 0.1

    ''' <summary>Crossing a hex takes this many seconds.</summary>
    Private Const HexTravelSeconds = 0.35

    ''' <summary>How long a batch of losses shows its blood spatter.</summary>
    Private Const BloodSpatterSeconds = 0.45

    ''' <summary>
    ''' activeLosses holds the (unit, individual) pairs of the loss batch being shown, cleared at
    ''' each phase start.
    ''' </summary>
    Private ReadOnly happenings As IReadOnlyList(Of UiHappening),
        playerView As PlayerView,
        animationFrameCount As Func(Of Integer, Integer, Integer),
        activeLosses As New HashSet(Of (unitId As Integer, individualId As Integer))

    Private ReadOnly sounds As SoundEffectsPlayer

    ''' <summary>
    ''' eventIndex is the happening that opened the current phase; phaseEnd is one past the last
    ''' happening the phase has taken in, and becomes the next eventIndex.
    ''' </summary>
    Private eventIndex, phaseEnd As Integer

    ''' <summary>
    ''' elapsed counts seconds into the current phase and can carry leftover time into the next one.
    ''' </summary>
    Private duration, elapsed As Double,
        movement As UiMoveStep,
        firing As UiUnitFiring,
        playedCrush As Boolean

    ''' <summary>
    ''' The first firing of an exchange and the combat report that closes it, kept across phases
    ''' until DismissPopup clears them.
    ''' </summary>
    Friend ExchangeReport As UiCombatReport,
        ExchangeShot As UiUnitFiring

    Private playedRockImpact As Boolean

    ''' <summary>
    ''' Seconds into a firing phase when a boulder is released; the impact sound and BoulderAge use
    ''' the same 0.2.
    ''' </summary>
    Friend Const RockRelease = 0.2

    Private presentationStatus As String = "Resolving order…"

    Friend ReadOnly Property Speech As UiUnitSpeech

    Private Sub New(happenings As IReadOnlyList(Of UiHappening), playerView As PlayerView, animationFrameCount As Func(Of Integer, Integer, Integer), sounds As SoundEffectsPlayer)
        Me.happenings = happenings
        Me.playerView = playerView
        Me.animationFrameCount = animationFrameCount
        Me.sounds = sounds
        BeginPhase()
    End Sub

    Public Shared Function Start(happenings As IReadOnlyList(Of UiHappening), playerView As PlayerView, animationFrameCount As Func(Of Integer, Integer, Integer), Optional sounds As SoundEffectsPlayer = Nothing) As UnitAnimationClass
        ' An empty list gives Nothing, so callers have no playback to run.
        Return If(happenings.Count = 0, Nothing, New UnitAnimationClass(happenings, playerView, animationFrameCount, sounds))
    End Function

    Public Sub Advance(seconds As Double)
        ' Time does not pass while a popup waits to be dismissed.
        If PendingPopup IsNot Nothing Then Return

        elapsed += seconds
        ' Several short phases can finish in one call and zero-length phases pass at once; the
        ' loop stops on a popup happening, which stays current until DismissPopup.
        While Not IsComplete AndAlso PendingPopup Is Nothing AndAlso elapsed >= duration
            ' Before subtracting, so an impact due inside a phase still sounds when one step jumps
            ' past its end.
            PlayTimedImpacts()
            elapsed -= duration
            ' Loss batches were already applied when their phase began.
            If TypeOf happenings(eventIndex) IsNot UiIndividualsLost Then playerView.ApplyHappening(happenings(eventIndex))
            ' Jumping to phaseEnd skips any losses or recon change the phase took in.
            eventIndex = phaseEnd
            BeginPhase()
        End While
        PlayTimedImpacts()

        ' At the move's midpoint a recon change right after it is applied early and taken into the
        ' phase, unless no bridge collapsed and the destination has a known ground elevation; then
        ' it plays as its own zero-length phase after the move.
        If movement IsNot Nothing AndAlso elapsed >= duration / 2 Then
            If Not movement.CollapsedBridge AndAlso
               playerView.Map.GroundElevationAt(movement.ToHex.X, movement.ToHex.Y).HasValue Then Return
            If phaseEnd < happenings.Count Then
                Dim recon = TryCast(happenings(phaseEnd), UiReconChanged)
                If recon IsNot Nothing Then
                    playerView.ApplyHappening(recon)
                    phaseEnd += 1
                End If
            End If
        End If
    End Sub

    Private Sub PlayTimedImpacts()
        ' Each impact sounds once per phase: crushing at the move's midpoint, the boulder at 0.8
        ' s, the 0.2 release plus 0.6 of flight.
        If movement IsNot Nothing AndAlso (movement.CrushedForest OrElse movement.CollapsedBridge) AndAlso
           Not playedCrush AndAlso elapsed >= duration / 2 Then
            playedCrush = True
            sounds?.Play(ActionSound.Firework)
        End If
        If firing IsNot Nothing AndAlso (firing.OutgoingBoulder OrElse firing.ReturningBoulder) AndAlso
           Not playedRockImpact AndAlso elapsed >= 0.2 + 0.6 Then
            playedRockImpact = True
            sounds?.Play(ActionSound.BoulderImpact)
        End If
    End Sub

    Public ReadOnly Property PendingPopup As UiHappening
        Get
            If IsComplete Then Return Nothing
            Dim current = happenings(eventIndex)
            ' Only these two kinds halt playback.
            Return If(TypeOf current Is UiCombatReport OrElse TypeOf current Is UiFlagCaptured, current, Nothing)
        End Get
    End Property

    Public Sub DismissPopup()
        If PendingPopup Is Nothing Then Return
        ' Clearing the report lets the next firing start a fresh exchange search.
        ExchangeReport = Nothing
        ExchangeShot = Nothing
        ' Leftover time is discarded, so the next phase starts from zero.
        elapsed = 0
        eventIndex = phaseEnd
        BeginPhase()
    End Sub

    Private Sub BeginPhase()
        ' Reset first, so a finished playback leaves no movement, firing, speech or losses.
        movement = Nothing
        firing = Nothing
        _Speech = Nothing
        activeLosses.Clear()
        If IsComplete Then Return

        phaseEnd = eventIndex + 1
        movement = TryCast(happenings(eventIndex), UiMoveStep)
        firing = TryCast(happenings(eventIndex), UiUnitFiring)
        If movement IsNot Nothing Then
            ' A Nothing id list selects the movement sounds of each living individual.
            PlayUnitSounds(movement.UnitId, Nothing, New HashSet(Of ActionSound))
            Dim mover = playerView.GetUnit(movement.UnitId)
            ' A living individual of sprite set 11 or 16 stretches the step to 0.84 s instead of
            ' 0.35 s.
            Dim advancing = mover IsNot Nothing AndAlso
                mover.Individuals.Any(Function(m) Not m.IsDestroyed AndAlso (m.SpriteSetId = 11 OrElse m.SpriteSetId = 16))
            duration = If(advancing, 0.84, HexTravelSeconds)
            playedCrush = False
            presentationStatus = "Moving…"
        ElseIf firing IsNot Nothing Then
            ' Search only when no report is held: scanning forward stops at the first combat
            ' report, move or flag capture, and the report stays Nothing if none comes first.
            If ExchangeReport Is Nothing Then
                ExchangeShot = firing
                For i = eventIndex + 1 To happenings.Count - 1
                    Dim following = happenings(i)
                    ExchangeReport = TryCast(following, UiCombatReport)
                    If ExchangeReport IsNot Nothing OrElse TypeOf following Is UiMoveStep OrElse TypeOf following Is UiFlagCaptured Then Exit For
                Next
            End If
            ' Shared across firer and responders so each distinct sound plays once per volley.
            Dim heard As New HashSet(Of ActionSound)
            PlayUnitSounds(firing.UnitId, firing.FiringIndividualIds, heard)
            Dim frames = FiringFrameCount(firing.UnitId, firing.FiringIndividualIds)
            For Each responder In firing.Responders
                PlayUnitSounds(responder.Key, responder.Value, heard)
                frames = Math.Max(frames, FiringFrameCount(responder.Key, responder.Value))
            Next
            ' Example: six firing frames take 0.6 s, and no frame count falls back to four frames,
            ' 0.4 s. A boulder volley lasts at least 1.18 s so its impact at 0.8 s falls inside
            ' the phase.
            duration = If(frames > 0, frames, 4) * AttackFrameSeconds
            playedRockImpact = False
            If firing.OutgoingBoulder OrElse firing.ReturningBoulder Then duration = Math.Max(duration, 0.2 + 0.6 + 0.38)
            presentationStatus = "Attack in progress…"
            If firing.IsIntercept Then
                Dim responder = playerView.GetUnit(firing.UnitId)
                presentationStatus = If(responder Is Nothing, "Intercept fire…", $"Intercept fire from {responder.Name}…")
            End If
        ElseIf TypeOf happenings(eventIndex) Is UiUnitSpeech Then
            Dim utterance = CType(happenings(eventIndex), UiUnitSpeech)
            Dim speaker = playerView.GetUnit(utterance.UnitId)
            ' Speech shows only if the speaker is alive, still on the hex it spoke from and that
            ' hex is visible; otherwise the phase has zero length and passes unseen.
            If speaker IsNot Nothing AndAlso Not speaker.IsDestroyed AndAlso speaker.Position = utterance.Hex AndAlso
               playerView.GetHexVisibility(utterance.Hex.X, utterance.Hex.Y) = PlayerHexVisibility.UnitsVisible Then
                _Speech = utterance
                ' Twenty characters give 1.65 + 0.9 = 2.55 s.
                duration = 1.65 + utterance.Text.Length * 0.045
                presentationStatus = speaker.Name & " speaks."
            Else
                duration = 0
            End If
        ElseIf TypeOf happenings(eventIndex) Is UiIndividualsLost Then
            ' A run of consecutive losses forms one phase, each applied now so the units already
            ' show them while the spatter plays.
            phaseEnd = eventIndex
            While phaseEnd < happenings.Count
                Dim nextLoss = TryCast(happenings(phaseEnd), UiIndividualsLost)
                If nextLoss Is Nothing Then Exit While

                playerView.ApplyHappening(nextLoss)
                For Each individualId In nextLoss.IndividualIds
                    activeLosses.Add((nextLoss.UnitId, individualId))
                Next
                phaseEnd += 1
            End While
            duration = BloodSpatterSeconds
        Else
            duration = 0
        End If
    End Sub

    Private Sub PlayUnitSounds(unitId As Integer, firingIds As IReadOnlyList(Of Integer), heard As HashSet(Of ActionSound))
        ' Choosing sounds needs the unit's individuals; no player or no unit means silence.
        If sounds Is Nothing Then Return

        Dim unit = playerView.GetUnit(unitId)
        If unit Is Nothing Then Return

        For Each individual In unit.Individuals
            If individual.IsDestroyed OrElse
               (firingIds IsNot Nothing AndAlso Not firingIds.Contains(individual.Id)) Then Continue For
            Dim sound As ActionSound
            ' firingIds Nothing means a move, otherwise only listed individuals fire; the base
            ' sprite set picks the sound for each case, and unlisted sets stay silent.
            Select Case UnitArt.BaseSpriteSetId(individual.SpriteSetId)
                Case 13, 14, 15
                    Continue For
                Case 0
                    sound = If(firingIds Is Nothing, ActionSound.SplinteringWood, ActionSound.Firework)
                Case 17, 18, 19
                    sound = If(firingIds Is Nothing, ActionSound.BoulderImpact, ActionSound.Firework)
                Case 2
                    If firingIds IsNot Nothing Then Continue For
                    sound = ActionSound.SplinteringWood
                Case 12, 16
                    sound = If(firingIds Is Nothing, ActionSound.Rifle, ActionSound.Rifle)
                    If firingIds IsNot Nothing AndAlso individual.MountId.HasValue Then sound = ActionSound.Firework
                Case 11
                    sound = If(firingIds Is Nothing, ActionSound.Rifle, ActionSound.Rifle)
                Case 1
                    sound = If(firingIds Is Nothing, ActionSound.SplinteringWood, ActionSound.Rifle)
                Case 3
                    sound = If(firingIds Is Nothing, ActionSound.Paws, ActionSound.Paws)
                Case Else
                    Continue For
            End Select
            ' Add returns False for a sound already heard in this phase.
            If heard.Add(sound) Then sounds.Play(sound)
        Next
    End Sub

    Private Function FiringFrameCount(unitId As Integer, individualIds As IReadOnlyList(Of Integer)) As Integer
        Dim unit = playerView.GetUnit(unitId)
        If unit Is Nothing Then Return 0

        ' Longest firing animation among the listed individuals; 0 when none match, and the caller
        ' then falls back to four frames.
        FiringFrameCount = 0
        For Each individual In unit.Individuals
            If individualIds.Contains(individual.Id) Then
                Dim id = UnitArt.GetSpriteId(individual.SpriteSetId, UnitSpriteAnimation.Attack, 0)
                FiringFrameCount = Math.Max(FiringFrameCount, animationFrameCount(id, 4))
            End If
        Next
    End Function

    Public ReadOnly Property IsComplete As Boolean
        Get
            Return eventIndex >= happenings.Count
        End Get
    End Property

    Public ReadOnly Property StatusText As String
        Get
            Return presentationStatus
        End Get
    End Property

    ''' <summary>
    ''' Depth is 1 in a river hex and 0 elsewhere, blended by progress capped at 1, so halfway from
    ''' river to land gives 0.5. Only valid while a move is playing.
    ''' </summary>
    Public Function Immersion(map As PlayerMapView) As Double
        Dim fromDepth = If(TerrainArt.IsRiver(map.TerrainAt(movement.FromHex.X, movement.FromHex.Y)), 1, 0),
            toDepth = If(TerrainArt.IsRiver(map.TerrainAt(movement.ToHex.X, movement.ToHex.Y)), 1, 0)
        Return fromDepth + (toDepth - fromDepth) * Math.Min(1, elapsed / duration)
    End Function

    Public Function TryGetMovementCenter(unitId As Integer, ByRef center As PointF) As Boolean
        If movement Is Nothing OrElse movement.UnitId <> unitId Then Return False

        Dim fromHex = HexMapView.HexCenter(movement.FromHex),
            toHex = HexMapView.HexCenter(movement.ToHex),
            progress = elapsed / duration
        center = New PointF(CSng(fromHex.X + (toHex.X - fromHex.X) * progress), CSng(fromHex.Y + (toHex.Y - fromHex.Y) * progress))
        Return True
    End Function

    Public Function TryGetFiringPose(unitId As Integer, individualId As Integer, ByRef facesLeft As Boolean) As Boolean
        If firing Is Nothing Then Return False

        Dim fromX = HexMapView.HexCenter(firing.FromHex).X,
            toX = HexMapView.HexCenter(firing.ToHex).X
        ' The firer faces its target, so a target left of the source means facing left.
        If unitId = firing.UnitId AndAlso firing.FiringIndividualIds.Contains(individualId) Then
            facesLeft = toX < fromX
            Return True
        End If
        Dim responding As IReadOnlyList(Of Integer) = Nothing
        If firing.Responders.TryGetValue(unitId, responding) AndAlso responding.Contains(individualId) Then
            ' Responders face back toward the firer; with equal x the firer faces right and
            ' responders left.
            facesLeft = fromX <= toX
            Return True
        End If
        Return False
    End Function

    Friend ReadOnly Property BoulderVolley As UiUnitFiring
        Get
            Return If(firing IsNot Nothing AndAlso (firing.OutgoingBoulder OrElse firing.ReturningBoulder), firing, Nothing)
        End Get
    End Property

    ''' <summary>How many seconds the boulder volley has been flying, measured from its launch.</summary>
    Friend ReadOnly Property BoulderAge As Double
        Get
            ' Negative before the release point.
            Return elapsed - 0.2
        End Get
    End Property

    Public Function BloodSpatterProgress(unitId As Integer, individualId As Integer) As Double?
        ' Runs 0 to 1 across BloodSpatterSeconds for individuals in the current batch, empty for
        ' everyone else.
        Return If(activeLosses.Contains((unitId, individualId)), elapsed / duration, CType(Nothing, Double?))
    End Function

    Public Function MovementFrame(frameCount As Integer) As Integer
        Return LoopFrame(elapsed, MovementFrameSeconds, frameCount)
    End Function

    Public Function AttackFrame(frameCount As Integer) As Integer
        ' Plays once and holds the last frame after the animation ends.
        Return Math.Min(frameCount - 1, CInt(Math.Floor(elapsed / AttackFrameSeconds)))
    End Function

    Public Shared Function IdleFrame(seconds As Double, frameCount As Integer) As Integer
        Return LoopFrame(seconds, IdleFrameSeconds, frameCount)
    End Function

    Private Shared Function LoopFrame(seconds As Double, frameSeconds As Double, frameCount As Integer) As Integer
        Dim loopSeconds = frameSeconds * frameCount
        ' Mod wraps time into one loop and Min keeps the index in range at the loop's end. With
        ' 0.1 s frames and 4 frames, 0.73 s gives frame 3.
        Return Math.Min(frameCount - 1, CInt(Math.Floor((seconds Mod loopSeconds) / frameSeconds)))
    End Function
End Class
