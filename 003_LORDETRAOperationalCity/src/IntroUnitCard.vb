' Draws an intro card for one unit type. ShowType turns a UnitTypeStats into a stats line plus
' strength and weakness texts kept in fields, and BuildDrawCommands draws the portrait, name and
' those texts into the given area. CornerBounds gives the area for a screen size: the top-right
' corner, scaled against a 1000×800 reference. Inside the card, positions are in card units
' multiplied by area width over 388, so the content follows whatever area the card gets. The
' constructor calls ShowType, and calling it again switches the card to another type.
Imports System.Drawing
Imports LORDETRA.Core

Friend NotInheritable Class IntroUnitCard
    Inherits SubPartClass

    Private Const CardWidth As Integer = 388
    Private Const CardHeight As Integer = 85

    Friend Sub New(kind As UnitTypeStats)
        MyBase.New(False)
        Me.ShowType(kind)
    End Sub

    Friend Sub ShowType(kind As UnitTypeStats)
        Me.kind = kind
        Dim attack As String = "Unarmed"
        If kind.AttackValue > 0 Then
            ' Two attacks of 15 with range 2 to 5 read "2×15 ATK    Range 2–5"; an equal minimum
            ' and maximum shows a single number.
            attack = $"{If(kind.AttacksPerIndividual = 1, kind.AttackValue.ToString(), $"{kind.AttacksPerIndividual}×{kind.AttackValue}")} ATK    Range {If(kind.MinimumAttackRange = kind.MaximumAttackRange, kind.MaximumAttackRange.ToString(), $"{kind.MinimumAttackRange}–{kind.MaximumAttackRange}")}"
        End If
        ' Land types label the move cost as Plains.
        Me.stats = $"{kind.Hitpoints} HP    {attack}    Plains {kind.PlainsMoveAP} AP"

        ' Naval types relabel the move cost as Sea and take cargo-ship or warship texts, returning
        ' before the per-id texts below.
        If LORDETRA.Core.UnitArt.IsNaval(kind.SpriteSetId) Then
            Me.stats = $"{kind.Hitpoints} HP    {attack}    Sea {kind.PlainsMoveAP} AP"
            Me.strength = If(LORDETRA.Core.UnitArt.IsCargoShip(kind.SpriteSetId), "Ferries a whole land unit.", "Fights for control of the sea.")
            Me.weakness = If(LORDETRA.Core.UnitArt.IsCargoShip(kind.SpriteSetId), "Unarmed. Needs an escort.", "Confined to sea hexes.")
            Return
        End If

        ' Fixed strength and weakness texts, chosen by sprite set id.
        Me.strength = String.Empty
        Me.weakness = String.Empty
        Select Case kind.SpriteSetId
            Case 17
                Me.strength = "Ranged fire and garrison duty."
                Me.weakness = "Half recharge outside the grid."
            Case 18
                Me.strength = "Powers allies within two hexes."
                Me.weakness = "Weak in close combat."
            Case 19
                Me.strength = "Heavy fire at two to five hexes."
                Me.weakness = "Blind at one hex. No forest entry."
            Case 0
                Me.strength = "Can fire beyond melee range."
                Me.weakness = "Forest weakens rifle fire."
            Case 16
                Me.strength = "Hurls rocks up to six hexes."
                Me.weakness = "One step uses 80 of its 100 AP."
            Case 12
                Me.strength = "Tough enough to hold a garrison."
                Me.weakness = "Slow. Needs a rider to shoot."
            Case 2
                Me.strength = "Carries a unit of up to four."
                Me.weakness = "Cannot fight or enter forests."
            Case 1
                Me.strength = "Moves quickly through forest."
                Me.weakness = "Needs a passable edge to bite."
            Case 3
                Me.strength = "Flies over cliffs and open water."
                Me.weakness = "Low HP and a melee-only attack."
            Case 11
                Me.strength = "Crushes forest as it advances."
                Me.weakness = "Slow and limited to melee."
            ' For these ids and any id not listed, strength and weakness stay empty.
            Case 13, 14, 15
        End Select
    End Sub

    Private kind As UnitTypeStats
    Private stats As String
    Private strength As String
    Private weakness As String

    ''' <summary>
    ''' For a 2000×1200 screen the scale is min(2, 1.5) = 1.5, giving a margin of 9 and a 582×128
    ''' card at (1409, 9).
    ''' </summary>
    Friend Shared Function CornerBounds(screen As Size) As Rectangle
        Dim scale As Double = Math.Min(screen.Width / 1000.0, screen.Height / 800.0)
        Dim margin As Integer = CInt(6 * scale)
        Dim card As New Rectangle(0, 0, CInt(CardWidth * scale), CInt(CardHeight * scale))
        card.Location = New Point(screen.Width - card.Width - margin, margin)
        Return card
    End Function

    Public Overrides Sub BuildDrawCommands(batch As DrawingBatch, area As Rectangle)
        ' The scale comes from width alone, so an area from CornerBounds gives the same s that
        ' CornerBounds used.
        Dim s As Single = area.Width / 388.0F
        Dim accent As Color = Color.FromArgb(249, 211, 140)
        Dim ink As Color = Color.FromArgb(255, 245, 221)
        batch.FillRectangle(area, Color.FromArgb(242, 29, 46, 54))
        batch.FillRectangle(New Rectangle(area.X, area.Y, area.Width, Math.Max(1, CInt(2 * s))), accent)

        ' The portrait square is 70 units, with its sprite index offset from the type's sprite set
        ' id.
        Dim portrait = New Rectangle(area.X + CInt(6 * s), area.Y + CInt(8 * s), CInt(70 * s), CInt(70 * s))
        batch.DrawSprite(76 + Me.kind.SpriteSetId, portrait)

        Dim statsX = area.X + CInt(84 * s)
        ' Offset of the value column from the labels, so both rows' texts line up.
        Dim statsWide As Integer = CInt(65 * s)
        batch.DrawText(Me.kind.Name, New Point(statsX, area.Y + CInt(3 * s)), "Georgia", 20 * s, ink)
        batch.DrawText(Me.stats, New Point(statsX, area.Y + CInt(29 * s)), "Segoe UI", 13 * s, accent)

        ' Strength and weakness rows share one value column.
        Dim rowY As Integer = area.Y + CInt(48 * s)
        batch.DrawText("Strength", New Point(statsX, rowY), "Segoe UI", 13 * s, Color.FromArgb(163, 220, 180))
        batch.DrawText(Me.strength, New Point(statsX + statsWide, rowY), "Segoe UI", 13 * s, ink)
        rowY = area.Y + CInt(65 * s)
        batch.DrawText("Weakness", New Point(statsX, rowY), "Segoe UI", 13 * s, Color.FromArgb(255, 177, 152))
        batch.DrawText(Me.weakness, New Point(statsX + statsWide, rowY), "Segoe UI", 13 * s, ink)
    End Sub

End Class
