' Decides whether a nearby enemy duty unit speaks a radio line after a move, keeping per-instance
' state between calls. OnApproach takes the duty units the observer does not control, sorts them
' by hex distance then Id, and passes each one within four hexes to FromUnit until one yields a
' line. FromUnit checks the unit, picks its line and records it. Both gate on CanSpeak, which
' compares the current round with the round of the last spoken line.
Imports LORDETRA.Core

''' <summary>
''' Tiny, server-side selector that decides whether an adjacent enemy unit
''' speaks a "Sprechfunk" (radio) line this turn, and which one.
'''   - When a player's unit moves, the nearest enemy duty units within
'''     range are checked in order of distance.
'''   - Once a particular line has been heard, it never repeats (dedupe).
'''   - Units whose leader has been destroyed stay silent.
''' Read-only game access only; the caller is responsible for mirroring the
''' result into the GameUpdate.UiUnitSpeech list.
''' </summary>
Friend NotInheritable Class CampaignDialogue

    Private ReadOnly game As GameDataClass
    ''' <summary>
    ''' Keyed by line text alone, so two units sharing the same text speak it only once between
    ''' them.
    ''' </summary>
    Private ReadOnly heard As HashSet(Of String) = New HashSet(Of String)()

    ' Round in which the last line was spoken. The dedupe covers the rest.
    Private lastRound As Integer = -1

    Friend Sub New(game As GameDataClass)
        Me.game = game
    End Sub

    ''' <summary>
    ''' Returns the line, if any, the move triggers. Example: friendly unit
    ''' walks toward enemy duty line. If the duty line was already heard,
    ''' nothing happens.
    ''' </summary>
    Friend Function OnApproach(observer As Integer, mover As UnitClass) As UiUnitSpeech
        If mover Is Nothing OrElse mover.IsDestroyed OrElse Not CanSpeak() Then Return Nothing

        ' Any enemy duty unit within sprechfunk range fires its line if it
        ' hasn't already been heard.
        For Each u In game.Units _
            .Where(Function(u2) u2.Duty IsNot Nothing AndAlso game.GetControllingPlayerId(u2) <> observer) _
            .OrderBy(Function(u2) HexRulesClass.Distance(mover.Position, u2.Position)) _
            .ThenBy(Function(u2) u2.Id)
            ' The sort is by distance, so the first unit beyond four hexes ends the search;
            ' distances 1, 3, 5 check only the first two.
            If HexRulesClass.Distance(mover.Position, u.Position) > 4 Then Exit For
            Dim speech = FromUnit(observer, u, Nothing)
            If speech IsNot Nothing Then Return speech
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Direct speak-the-unit-duty-line helper used by OnApproach above and
    ''' by tests. Returns nothing when the line for (observer, unit) has
    ''' already been heard, or when the observer cannot currently see the
    ''' enemy.
    ''' </summary>
    Friend Function FromUnit(observer As Integer, unit As UnitClass, order As UnitOrderClass) As UiUnitSpeech
        If Not CanSpeak() Then Return Nothing
        If unit Is Nothing OrElse unit.Duty Is Nothing OrElse unit.IsDestroyed OrElse unit.IsEmbarked Then Return Nothing
        ' Only units the observer can currently see may speak.
        If Not game.GetRecon(observer).CanSeeUnits(unit.Column, unit.Row) Then Return Nothing
        ' A destroyed leader silences the unit even if another leader individual survives.
        If unit.Individuals.Any(Function(m) m.IsLeader AndAlso m.IsDestroyed) Then Return Nothing
        ' OnApproach passes no order, so its calls always use WatchLine.
        Dim line = If(order IsNot Nothing AndAlso order.Kind = OrderKind.Attack,
                      unit.Duty.AttackLine,
                      unit.Duty.WatchLine)
        ' A repeated line is rejected before lastRound changes, so it does not use up the round.
        If Not heard.Add(line) Then Return Nothing
        lastRound = game.RoundNumber
        Return New UiUnitSpeech(unit.Id, unit.Position, line)
    End Function

    Private Function CanSpeak() As Boolean
        ' With lastRound at -1, round 0 fails and round 1 passes; after a line in round 5, round 6
        ' fails and round 7 passes.
        Return Not game.GameOver _
            AndAlso game.RoundNumber - lastRound >= 2 ' at most one line every other round
    End Function

End Class
