' Runs the start-of-turn screen: the constructor picks the announcing sound by faction, starts the
' treasury count-up and adds the turn window. AdvanceSky times the opening banner only while the
' screen has focus. A fresh key press hands control back to the play screen through BeginTurn.
Imports System.Drawing
Imports LORDETRA.Core

''' <summary>The screen shown at the start of each turn. It announces the turn with
''' a sound chosen by faction, counts the turn's income up into the treasury, and
''' returns to the play screen on any key press.</summary>
Friend NotInheritable Class NewTurnScreenClass
    Inherits ScreenClass

    Public Sub New(ui As OperationalCityUserInterfaceEngine, data As PlayerView, play As PlayScreenClass)
        MyBase.New(Color.FromArgb(16, 29, 38))
        Me.ui = ui
        Me.play = play
        PhaseSeconds = If(play Is Nothing, 0.0, play.PhaseSeconds)
        ' Faction 2 gets TurnBegin2, faction 4 gets TurnBegin3 just below, and any other faction
        ' gets TurnBegin1.
        Announcement = If(data.CurrentFactionId = 2, ActionSound.PackNewTurn, ActionSound.GuardNewTurn)
        If data.CurrentFactionId = 4 Then
            Announcement = ActionSound.UnionSignal
        End If
        ' Without an engine the count-up starts with no sounds.
        Treasury.Start(data.Income, If(ui Is Nothing, Nothing, ui.Sounds))
        MyBase.AddWindow(New NewTurnWindow(Me, data))
    End Sub
    ''' <summary>Counts the income of the new turn up into the treasury.</summary>
    Friend ReadOnly Treasury As New TreasuryAnimation
    ''' <summary>The sound that announces the turn.</summary>
    Friend ReadOnly Announcement As ActionSound
    ''' <summary>Times the opening banner while the screen has focus.</summary>
    Private ReadOnly skyClock As New Stopwatch()
    ''' <summary>
    ''' Banner length in seconds; SkySeconds is capped at it.
    ''' </summary>
    Friend Const SkyDuration As Double = 2.4

    ''' <summary>The play screen's phase time, or zero without a play screen.</summary>
    Friend ReadOnly PhaseSeconds As Double
    ''' <summary>The play screen this screen returns to.</summary>
    Private ReadOnly play As PlayScreenClass

    ''' <summary>How long the opening banner has run, up to <see cref="SkyDuration" />.</summary>
    Friend Property SkySeconds As Double

    ''' <summary>Runs the banner clock while the screen is focused and pauses it
    ''' otherwise.</summary>
    ''' <returns>Whether the banner is still running.</returns>
    Friend Function AdvanceSky(focused As Boolean) As Boolean
        ' Start leaves a running stopwatch as it is and Stop keeps the elapsed time, so unfocused
        ' time is left out. Example: after 3 focused seconds SkySeconds reads 2.4 and the call
        ' returns False.
        If focused Then skyClock.Start() Else skyClock.Stop()
        SkySeconds = Math.Min(SkyDuration, skyClock.Elapsed.TotalSeconds)
        Return focused AndAlso SkySeconds < SkyDuration
    End Function


    ''' <summary> Any new key press starts the turn; the unit cycling keys also step
    ''' the keyboard selection first. </summary>
    Protected Overrides Sub HandleKey(input As InputEvent)
        ' Key-up events and auto-repeats are ignored.
        If input.Kind <> InputEventKind.KeyPressed OrElse input.IsRepeat Then Return
        Select Case input.Key
            Case InputKey.PageUp, InputKey.PageDown, InputKey.NumPad5
                ' PageDown passes True as the first argument; PageUp and NumPad5 pass False.
                play.CycleKeyboardUnit(input.Key = InputKey.PageDown, True)
        End Select
        ' Every key reaching here starts the turn, cycling keys included.
        BeginTurn()
    End Sub

    ''' <summary>Returns to the play screen.</summary>
    Friend Sub BeginTurn()
        ui.RequestScreen(play)
    End Sub

    Private ReadOnly ui As OperationalCityUserInterfaceEngine
End Class
