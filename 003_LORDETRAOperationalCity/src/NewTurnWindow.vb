' Builds a turn-start announcement once, in the constructor, from a PlayerView snapshot, and
' afterwards only redraws it. LayoutSubParts must run before any drawing, because it sets the
' scale and origin that Box uses to map the fixed 800 by 400 design onto the window bounds. Box
' places both the button and every drawn element. Activating the button returns control to the
' screen through BeginTurn. The screen also supplies the announcement, the animation clocks for
' the sky and the treasury display.
Imports System.Drawing
Imports LORDETRA.Core

''' <summary>The announcement at a turn's start: the side's name, the turn info, a sky for
''' the day phase, a speaker's portrait and greeting, and the treasury with its income; the
''' button begins the turn.</summary>
Friend NotInheritable Class NewTurnWindow
    Inherits WindowClass

    Private ReadOnly screen As NewTurnScreenClass
    Private ReadOnly advance As New ButtonSubPartClass("Begin turn")
    Private ReadOnly credits As Integer
    Private ReadOnly income As Integer
    Private ReadOnly turnInfo As String
    Private ReadOnly phase As DayPhase
    Private ReadOnly sideName As String
    Private ReadOnly accent As Color
    ''' <summary>
    ''' Stays Nothing when the player has no living unit, and drawing then skips the portrait and
    ''' the speaker.
    ''' </summary>
    Private ReadOnly portrait As Integer?
    Private ReadOnly speaker As String
    Private ReadOnly greeting As String
    Private Shared ReadOnly chooser As New Random()
    Private scale As Single
    Private origin As Point

    Public Sub New(screen As NewTurnScreenClass, data As PlayerView)
        Me.screen = screen
        credits = data.Credits
        income = data.Income
        phase = data.Phase
        turnInfo = $"Round {data.RoundNumber}    ·    {DayCycle.PhaseName(data.Phase)}    ·    " &
            $"Turn {data.TurnInRound} of {data.TurnsPerRound}    ·    {data.CurrentPlayerName}"

        'The voice is one of the current player's units: a random one with a living leader,
        'else its first unit, speaking through the leader or its first living member.
        Dim mine = data.Units.Where(Function(u) u.PlayerId = data.CurrentPlayerId AndAlso Not u.IsDestroyed).ToArray()
        Dim leaders = mine.Where(Function(u) u.Leader IsNot Nothing AndAlso Not u.Leader.IsDestroyed).ToArray()
        Dim unit = If(leaders.Length > 0, leaders(chooser.Next(leaders.Length)), mine.FirstOrDefault)
        sideName = If(unit Is Nothing, data.CurrentPlayerName, unit.RegimeName)
        accent = If(unit Is Nothing, Color.LightSteelBlue, unit.RegimeColor)
        Dim artSet As Integer = 0
        If unit IsNot Nothing Then
            Dim individual = If(leaders.Length > 0, unit.Leader,
                unit.Individuals.First(Function(m) Not m.IsDestroyed))
            artSet = UnitArt.BaseSpriteSetId(individual.SpriteSetId)
            ' A PortraitId on the individual wins; otherwise the portrait is derived from the base
            ' sprite set.
            portrait = If(individual.PortraitId, 76 + artSet)
            speaker = If(individual.IsLeader, individual.Name, unit.Name)
        End If

        ' The faction checks below run after this line and replace the announcement-based
        ' greeting.
        greeting = If(screen.Announcement = ActionSound.GuardNewTurn, "New turn.", "Woof woof, new turn!")
        If data.CurrentFactionId = 3 Then greeting = "Riders, saddle up!"
        If data.CurrentFactionId = 4 Then greeting = "Shift bell. All circuits on duty."
        AddSubPart(advance)
    End Sub

    Protected Overrides Sub LayoutSubParts()
        ' For example, a 1680x928 window gives min(2, 2) = 2, which is capped at 1.5. The 800x400
        ' design then becomes 1200x600 at origin (240,164), and the 840x464 divisors leave a
        ' margin around it.
        scale = Math.Min(1.5F, Math.Min(Bounds.Width / 840.0F, Bounds.Height / 464.0F))
        origin = New Point((Bounds.Width - CInt(800 * scale)) \ 2,
            (Bounds.Height - CInt(400 * scale)) \ 2)
        advance.Bounds = Box(608, 327, 156, 43)
    End Sub

    Private Function Box(x As Integer, y As Integer, w As Integer, h As Integer) As Rectangle
        Return New Rectangle(origin.X + CInt(x * scale), origin.Y + CInt(y * scale),
            Math.Max(1, CInt(w * scale)), Math.Max(1, CInt(h * scale)))
    End Function

    Protected Overrides Sub OnButtonActivated(id As Integer)
        ' The id is not checked, since advance is the only subpart added.
        screen.BeginTurn()
    End Sub

    Public Overrides Sub BuildDrawCommands(batch As DrawingBatch)
        Dim panel = Color.FromArgb(247, 240, 218)
        Dim ink = Color.FromArgb(32, 41, 45)
        batch.FillRectangle(Box(0, 0, 800, 400), Color.FromArgb(32, 51, 63))
        batch.FillRectangle(Box(0, 0, 800, 5), accent)
        batch.DrawText("NEW TURN", Box(32, 22, 1, 1).Location, "Segoe UI", 16 * scale, accent)
        batch.DrawText(sideName, Box(30, 45, 1, 1).Location, "Georgia", 41 * scale, Color.FloralWhite)
        'The sky for the current day phase, beside the title.
        DaylightArt.DrawSky(batch, Box(553, 21, 211, 77), phase, screen.PhaseSeconds, screen.SkySeconds / 2.4)
        batch.DrawText(turnInfo, Box(33, 104, 1, 1).Location, "Segoe UI", 18 * scale, Color.Gainsboro)

        If portrait IsNot Nothing Then
            batch.FillRectangle(Box(33, 155, 166, 166), accent)
            batch.DrawSprite(portrait.Value, Box(36, 158, 160, 160))
            batch.DrawText(speaker, Box(34, 325, 1, 1).Location, "Segoe UI", 21 * scale, Color.White)
        End If

        'A speech bubble with a stepped tail toward the portrait.
        batch.FillRectangle(Box(238, 174, 518, 96), panel)
        batch.FillRectangle(Box(230, 182, 534, 80), panel)
        ' Each tail step moves 5 px left and loses 4 px of height, from 19 px tall at x 225 to 3
        ' px at x 205. The last step ends just right of the portrait frame, which ends at x 199.
        For i = 0 To 4
            batch.FillRectangle(Box(225 - i * 5, 232 + i * 3, 6, 19 - i * 4), panel)
        Next
        batch.DrawText(greeting, Box(253, 200, 1, 1).Location, "Georgia", 28 * scale, ink)

        screen.Treasury.Draw(batch, Box(235, 301, 57, 60), Bounds.Right)
        batch.DrawText($"+{income} cr income", Box(307, 298, 1, 1).Location, "Segoe UI", 16 * scale, Color.Wheat)
        batch.DrawText($"Treasury   {screen.Treasury.DisplayBalance(credits)} cr", Box(305, 325, 1, 1).Location, "Consolas", 21 * scale, panel)
        batch.DrawText("Numpad 5 / Page Up: begin with the first unit", Box(33, 374, 1, 1).Location, "Segoe UI", 13 * scale, Color.LightSteelBlue)
        batch.DrawText("Press any key to begin", Box(605, 374, 1, 1).Location, "Segoe UI", 13 * scale, Color.LightSteelBlue)
        ' Subparts are drawn last so the button lies on top of the panel.
        MyBase.BuildDrawCommands(batch)
    End Sub
End Class
