' Shows a purchase panel for one of the current player's bases. The panel is laid out in an 832 by
' 438 design space, then scaled and centred inside the window's bounds. Recruit offers are shown
' three to a page as cards, and each card's buy button is enabled only when credits cover the
' price. OnButtonActivated turns the page, moves to the next base or asks the engine to recruit,
' and then UpdateOffers refreshes captions, visibility and layout. After a purchase the player
' view is requested again, and the credit change goes to the treasury animation, which also
' supplies the balance drawn on screen.
Imports System.Drawing
Imports LORDETRA.Core

Friend NotInheritable Class BaseWindow
    Inherits WindowClass

    Private ReadOnly ui As OperationalCityUserInterfaceEngine
    Private ReadOnly play As PlayScreenClass
    Private data As PlayerView
    ''' <summary>
    ''' Built once in the constructor, and later view refreshes do not rebuild it; index always
    ''' points into this array.
    ''' </summary>
    Private ReadOnly bases As VictoryFlagView()
    Private index As Integer
    Private ReadOnly treasury As TreasuryAnimation
    Private ReadOnly buyButtons As ButtonSubPartClass() = {New ButtonSubPartClass(""), New ButtonSubPartClass(""), New ButtonSubPartClass("")}
    Private page As Integer
    Private ReadOnly more As New ButtonSubPartClass("More units")
    Private ReadOnly back As New ButtonSubPartClass("Return to map")
    Private ReadOnly cycle As New ButtonSubPartClass("Next base")
    Private scale As Single
    Private origin As Point
    ''' <summary>
    ''' Result text of the last recruit attempt. Nothing means the income line is drawn in its
    ''' place.
    ''' </summary>
    Private message As String

    Friend Sub New(ui As OperationalCityUserInterfaceEngine, play As PlayScreenClass, data As PlayerView, preferred As Point?, treasury As TreasuryAnimation)
        Me.treasury = treasury
        Me.ui = ui
        Me.play = play
        Me.data = data
        bases = data.VictoryFlags.Where(Function(f) f.IsBase AndAlso f.PlayerId = data.CurrentPlayerId).ToArray()
        ' FindIndex returns -1 when the preferred point is not a listed base, so Math.Max
        ' falls back to the first base.
        If preferred IsNot Nothing Then index = Math.Max(0, Array.FindIndex(bases, Function(f) f.Position = preferred.Value))
        For Each b As ButtonSubPartClass In buyButtons : AddSubPart(b) : Next
        AddSubPart(more)
        AddSubPart(cycle)
        AddSubPart(back)
        UpdateOffers()
    End Sub

    Private Function VisibleOffers() As BaseRecruit()
        ' Skips whole pages of three, so on page 1 a base with five recruits yields only its
        ' fourth and fifth offers.
        Return bases(index).Recruits.Skip(page * buyButtons.Length).Take(buyButtons.Length).ToArray()
    End Function

    Private Sub UpdateOffers()
        Dim visible = VisibleOffers()
        more.Visible = bases(index).Recruits.Count > buyButtons.Length
        more.Caption = If(page = 0, "More units  >", "<  First units")
        For i As Integer = 0 To buyButtons.Length - 1
            Dim b = buyButtons(i)
            b.Visible = i < visible.Count
            If b.Visible Then
                b.Caption = $"Buy   {visible(i).Price} cr"
                b.Enabled = data.Credits >= visible(i).Price
            End If
        Next
        cycle.Visible = bases.Length > 1
        ' scale stays 0 until the first layout, so the constructor's call skips this. Later
        ' calls relayout because the card count moves every card's left edge.
        If scale > 0 Then LayoutSubParts()
    End Sub

    Protected Overrides Sub OnButtonActivated(id As Integer)
        If id = back.Id Then
            play.ReturnFromBase() : Return
        End If
        If id = more.Id Then
            page = 1 - page : message = Nothing
        ElseIf id = cycle.Id Then
            ' Wraps after the last base, so with three bases index 2 becomes 0. The page
            ' resets so the new base starts at its first offers.
            page = 0 : index = (index + 1) Mod bases.Length : message = Nothing
        Else
            Dim visible = VisibleOffers()
            For i As Integer = 0 To visible.Count - 1
                If id = buyButtons(i).Id Then
                    Dim result = ui.Recruit(bases(index).Position, visible(i).TypeId)
                    message = result.Message
                    ' Credits are read before the view is replaced so the difference can be
                    ' measured. Spending 120 from 500 passes -120 to the animation.
                    Dim before = data.Credits
                    data = ui.RequestPlayerView()
                    If result.Succeeded Then treasury.Start(data.Credits - before, ui.Sounds)
                    Exit For
                End If
            Next
        End If
        UpdateOffers()
    End Sub

    ''' <summary>
    ''' Maps design units to pixels. With scale 1.5 and origin (10, 20), Box(24, 14, 1, 1)
    ''' starts at (46, 41).
    ''' </summary>
    Private Function Box(x As Integer, y As Integer, w As Integer, h As Integer) As Rectangle
        Return New Rectangle(origin.X + CInt(x * scale), origin.Y + CInt(y * scale),
                             CInt(w * scale), CInt(h * scale))
    End Function

    Private Function CardLeft(i As Integer) As Integer
        ' Centres the visible cards 263 units apart: three cards start at 27, 290 and 553, and
        ' a single card starts at 290.
        Return (832 - VisibleOffers().Length * 263) \ 2 + 6 + i * 263
    End Function

    Protected Overrides Sub LayoutSubParts()
        ' Fits an 864 by 472 area into the bounds but never scales past 1.5, so bounds of 1728
        ' by 944 still give 1.5.
        scale = Math.Min(1.5F, Math.Min(Bounds.Width / 864.0F, Bounds.Height / 472.0F))
        ' At scale 1 in bounds of 864 by 472, the origin is (16, 17).
        origin = New Point((Bounds.Width - CInt(832 * scale)) \ 2, (Bounds.Height - CInt(438 * scale)) \ 2)
        For i As Integer = 0 To buyButtons.Length - 1
            buyButtons(i).Bounds = Box(CardLeft(i) + 8, 321, 235, 38)
        Next
        more.Bounds = Box(456, 381, 153, 38)
        back.Bounds = Box(632, 381, 159, 38)
        cycle.Bounds = Box(632, 68, 159, 34)
    End Sub

    Public Overrides Sub BuildDrawCommands(batch As DrawingBatch)
        Dim building = bases(index)
        Dim accent = building.Color
        Dim ink = Color.FromArgb(243, 237, 214)
        Dim muted = Color.FromArgb(180, 202, 204)

        batch.FillRectangle(Box(0, 0, 832, 438), Color.FromArgb(29, 46, 54))
        batch.FillRectangle(Box(0, 0, 832, 5), accent)
        batch.DrawText($"{building.RegimeName} base", Box(24, 14, 1, 1).Location, "Georgia", 32 * scale, ink)
        batch.DrawText($"{treasury.DisplayBalance(data.Credits)} cr", Box(667, 15, 1, 1).Location, "Consolas", 30 * scale, accent)
        batch.DrawText($"({building.Position.X}, {building.Position.Y})     3 flags     ·     Garrison receives double defensive HP",
                       Box(26, 69, 1, 1).Location, "Segoe UI", 16 * scale, muted)

        Dim offers = VisibleOffers()
        For i As Integer = 0 To offers.Count - 1
            Dim offer = offers(i)
            Dim left = CardLeft(i)
            batch.FillRectangle(Box(left, 123, 251, 245), Color.FromArgb(39, 60, 68))
            batch.FillRectangle(Box(left, 123, 251, 3), accent)
            batch.DrawText(offer.Name, Box(left + 11, 135, 1, 1).Location, "Segoe UI", 21 * scale, ink)
            ' The group width grows by 28 per soldier. Three soldiers span 121 units, which is
            ' centred at offset 65 in the 251-wide card.
            Dim spacing = 28, start = 65 + (offer.Count - 1) * 28
            For soldier As Integer = 0 To offer.Count - 1
                ' Frames cycle through four variants, and odd soldiers drop 8 units to stagger
                ' the row.
                batch.DrawSprite(UnitArt.GetSpriteId(offer.SpriteSet, UnitSpriteAnimation.Idle, soldier Mod 4),
                                 Box(left + (251 - start) \ 2 + soldier * spacing, 183 + (soldier Mod 2) * 8, 65, 65))
            Next
            batch.DrawText($"{offer.Count} {If(offer.Count = 1, "individual", "individuals")}",
                           Box(left + 12, 260, 1, 1).Location, "Segoe UI", 16 * scale, ink)
            Dim deployment = If(UnitArt.IsNaval(offer.SpriteSet),
                If(UnitArt.IsCargoShip(offer.SpriteSet), "Sea transport - one land unit", "Warship - launches offshore"),
                "Deploys inside the base")
            batch.DrawText(deployment, Box(left + 12, 286, 1, 1).Location, "Segoe UI", 14 * scale, muted)
        Next

        batch.DrawText(If(message, $"Income   +{data.Income} cr per turn"), Box(25, 389, 1, 1).Location, "Segoe UI", 16 * scale, ink)
        ' Base drawing follows the panel so it lands on top, and the treasury overlay is
        ' queued after both.
        MyBase.BuildDrawCommands(batch)
        treasury.Draw(batch, Box(603, 9, 49, 52), Bounds.Right)
    End Sub

End Class
