' Draws order previews on the map as module functions whose only state is fixed colors and sizes.
' DrawMove and DrawAttack pick a color from the preview's success flag, draw an arrow through
' DrawArrowTo, and build the text with CostLabel. They then measure the text with LabelWidth and
' pass a preferred position to DrawLabel, which clamps it inside the viewport. Each arrow and
' reticle is drawn twice, a 5 px stroke in the dark background color under a 2 px stroke in the
' order color, which produces the outline.
Imports System.Drawing
Imports LORDETRA.Core

''' <summary>Draws the preview of a move or attack order: an arrow, a reticle on attack
''' targets and a cost label, colored by whether the order would succeed
''' (see <see cref="PlayerOrderPreview"/>).</summary>
Friend Module OrderPreviewOverlay

    Private Const LabelFontSize As Integer = 12
    Private Const LabelHeight As Integer = 19
    Private Const ReticleRadius As Integer = 15

    Friend ReadOnly MoveColor As Color = Color.FromArgb(151, 239, 179)
    Private ReadOnly AttackColor As Color = Color.FromArgb(255, 203, 105)
    Friend ReadOnly BlockedColor As Color = Color.FromArgb(255, 106, 124)
    Private ReadOnly Background As Color = Color.FromArgb(13, 28, 41)

    ''' <summary>A dark-edged arrow with a colored core from source to target; the head is
    ''' at most 14 px long and never longer than 0.42 of the arrow.</summary>
    Private Sub DrawArrowTo(batch As DrawingBatch, viewport As Rectangle, source As Point, target As Point, color As Color)
        ' Equal points would make the length zero and the direction a division by zero, so nothing
        ' is drawn.
        If source = target Then Return
        Dim dx = CDbl(target.X - source.X)
        Dim dy = CDbl(target.Y - source.Y)
        Dim length = System.Math.Sqrt(dx * dx + dy * dy)
        ' For example, from (0,0) to (30,40) the length is 50, the head is min(14, 21) = 14, the
        ' half wing is 8.12 and the direction is (0.6, 0.8). The head base is then (21.6, 28.8)
        ' and the wings round to (15,34) and (28,24). A 20 px arrow gets an 8.4 px head.
        Dim head = System.Math.Min(14.0, length * 0.42)
        Dim halfWing = head * 0.58
        Dim dirX = dx / length
        Dim dirY = dy / length
        Dim baseX = target.X - dirX * head
        Dim baseY = target.Y - dirY * head
        'Wings offset perpendicular to the shaft at the base of the head.
        Dim w1 = New Point(CInt(baseX - dirY * halfWing), CInt(baseY + dirX * halfWing))
        Dim w2 = New Point(CInt(baseX + dirY * halfWing), CInt(baseY - dirX * halfWing))
        DrawArrow(batch, viewport, source, target, w1, w2, 5, Background)
        DrawArrow(batch, viewport, source, target, w1, w2, 2, color)
    End Sub

    Private Function CostLabel(preview As PlayerOrderPreview) As String
        ' A zero cost on a failed order shows a dash instead of 0 AP.
        If preview.APCost = 0 AndAlso Not preview.Succeeded Then Return "Not possible · — AP"
        ' The tilde marks an estimate only when the path has steps. For example, cost 7, estimated
        ' and succeeded gives ~7 AP, and the same order failed gives Not possible · ~7 AP.
        Dim cost = (If(preview.IsEstimated AndAlso preview.Path.Count > 0, "~", "")) &
            preview.APCost.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AP"
        Return If(preview.Succeeded, cost, "Not possible · " & cost)
    End Function

    ''' <summary>Move preview: an arrow from source to target, colored by success, with a
    ''' cost label by the target.</summary>
    Public Sub DrawMove(batch As DrawingBatch, viewport As Rectangle, source As Point, target As Point, preview As PlayerOrderPreview)
        Dim color = If(preview.Succeeded, MoveColor, BlockedColor)
        DrawArrowTo(batch, viewport, source, target, color)
        Dim label = CostLabel(preview)
        Dim width = LabelWidth(label)
        'Above the target, below it when there is no room.
        Dim y = target.Y - LabelHeight - 9
        ' The label normally sits 28 px above the target. For a target at y 20 in a viewport
        ' starting at 0 that would be -8, so the label moves to y 29.
        If y < viewport.Top Then y = target.Y + 9
        DrawLabel(batch, viewport, label, width, target.X - width \ 2, y, color)
    End Sub

    ''' <summary>Attack preview: an arrow to a reticle on the target's center, with the
    ''' cumulative effective attack added to the label when the attack is possible.</summary>
    Public Sub DrawAttack(batch As DrawingBatch, viewport As Rectangle, source As Point, targetBounds As Rectangle, preview As PlayerOrderPreview)
        Dim center = New Point(targetBounds.Left + targetBounds.Width \ 2,
                               targetBounds.Top + targetBounds.Height \ 2)
        Dim color = If(preview.Succeeded, AttackColor, BlockedColor)
        DrawArrowTo(batch, viewport, source, center, color)
        DrawReticle(batch, center, 5, Background)
        DrawReticle(batch, center, 2, color)

        Dim label = CostLabel(preview)
        If preview.Succeeded AndAlso preview.Combat IsNot Nothing Then
            ' An estimated preview shows ? instead of a number. Otherwise 0.## keeps at most two
            ' decimals, so 12.456 shows as 12.46.
            Dim attack = If(preview.IsEstimated, "?",
                preview.Combat.CumulativeEffectiveAttack.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture))
            label &= " · " & attack & " ATK"
        End If
        Dim width = LabelWidth(label)
        'Prefer the right side of the target, fall back to the left, then above or below.
        Dim x = System.Math.Max(center.X + ReticleRadius, targetBounds.Right) + 6
        Dim y = center.Y - 9
        If x + width > viewport.Right Then x = System.Math.Min(center.X - ReticleRadius, targetBounds.Left) - 6 - width
        ' When neither side fits, the label is centered above the higher of the reticle top and
        ' the target top. If that leaves the viewport, it goes below the lower bottom, and
        ' DrawLabel still clamps the result.
        If x < viewport.Left Then
            x = center.X - width \ 2
            y = System.Math.Min(center.Y - ReticleRadius, targetBounds.Top) - LabelHeight - 6
            If y < viewport.Top Then y = System.Math.Max(center.Y + ReticleRadius, targetBounds.Bottom) + 6
        End If
        DrawLabel(batch, viewport, label, width, x, y, color)
    End Sub

    Private Sub DrawArrow(batch As DrawingBatch, viewport As Rectangle, source As Point, target As Point,
                          leftWing As Point, rightWing As Point, stroke As Integer, color As Color)
        MapOverlayStroke.DrawLine(batch, viewport, source, target, stroke, color)
        MapOverlayStroke.DrawLine(batch, viewport, leftWing, target, stroke, color)
        MapOverlayStroke.DrawLine(batch, viewport, rightWing, target, stroke, color)
    End Sub

    Private Sub DrawReticle(batch As DrawingBatch, target As Point, stroke As Integer, color As Color)
        ' Each arm is 10 px plus half the stroke at each end, so the 5 px background arms (14
        ' long) extend past the 2 px colored arms (12 long) and outline them. The arms stay about
        ' 5 to 16 px from the center, leaving the center open.
        Dim lineOffset = stroke \ 2
        batch.FillRectangle(New Rectangle(target.X - ReticleRadius - lineOffset, target.Y - lineOffset, 10 + lineOffset * 2, stroke), color)
        batch.FillRectangle(New Rectangle(target.X + 6 - lineOffset, target.Y - lineOffset, 10 + lineOffset * 2, stroke), color)
        batch.FillRectangle(New Rectangle(target.X - lineOffset, target.Y - ReticleRadius - lineOffset, stroke, 10 + lineOffset * 2), color)
        batch.FillRectangle(New Rectangle(target.X - lineOffset, target.Y + 6 - lineOffset, stroke, 10 + lineOffset * 2), color)
    End Sub

    ''' <summary>
    ''' For example, "7 AP" has 4 characters: ceil(4 × 12 × 0.63) = 31, plus 10 px padding, gives
    ''' 41.
    ''' </summary>
    Private Function LabelWidth(label As String) As Integer
        'Matches the fixed console font: 12 px glyphs advance roughly 7.5 px each.
        Return CInt(System.Math.Ceiling(label.Length * LabelFontSize * 0.63)) + 10
    End Function

    Private Sub DrawLabel(batch As DrawingBatch, viewport As Rectangle, label As String, width As Integer, x As Integer, y As Integer, color As Color)
        ' When the label is wider than the viewport, the outer Max wins and the label is pinned to
        ' the left edge.
        x = System.Math.Max(viewport.Left, System.Math.Min(x, viewport.Right - width))
        y = System.Math.Max(viewport.Top, System.Math.Min(y, viewport.Bottom - LabelHeight))
        batch.FillRectangle(New Rectangle(x, y, width, LabelHeight), Background)
        batch.FillRectangle(New Rectangle(x, y, 2, LabelHeight), color)
        batch.DrawText(label, New Point(x + 6, y + 1), "Consolas", LabelFontSize, color)
    End Sub
End Module
