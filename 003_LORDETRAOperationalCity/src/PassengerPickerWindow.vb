' Shows a modal list of candidate passengers for a transport, five per page, and reports the
' chosen unit's Id through the finish callback, or Nothing, which arrives as 0, on cancel.
' LayoutSubParts derives the panel size, the scale and every button's caption, bounds and state
' from the selected index, so the keyboard and paging handlers change selected and then run it
' again. BuildDrawCommands paints the panel and its text, then DrawBoardingMap renders a small hex
' preview around the carrier, and the base class draws the buttons last. Row buttons map to
' passengers only through the page start derived from selected.
Imports System.Drawing
Imports System.Linq
Imports LORDETRA.Core
Imports LORDETRA.Terrain

Friend NotInheritable Class PassengerPickerWindow
    Inherits WindowClass
    ''' <summary>
    ''' The five row buttons start with empty captions, and LayoutSubParts is the only code that
    ''' fills in their text and bounds.
    ''' </summary>
    Friend Sub New(map As PlayerMapView, carrier As PlayerUnitView, passengers As PlayerUnitView(), finish As Action(Of Integer))
        Me.map = map
        Me.carrier = carrier

        Me.passengers = passengers
        Me.finish = finish
        For i = 0 To rows.Length - 1
            rows(i) = New ButtonSubPartClass("")
            AddSubPart(rows(i))
        Next
        AddSubPart(previous)
        AddSubPart(following)
        AddSubPart(cancel)
    End Sub
    Private ReadOnly map As PlayerMapView
    Private ReadOnly carrier As PlayerUnitView
    Private ReadOnly passengers As PlayerUnitView()
    Private ReadOnly finish As Action(Of Integer)
    ''' <summary>
    ''' The five row buttons set the page size, and every paging formula below uses rows.Length as
    ''' that size.
    ''' </summary>
    Private ReadOnly rows(0 To 4) As ButtonSubPartClass
    Private ReadOnly previous As New ButtonSubPartClass("<")
    Private ReadOnly following As New ButtonSubPartClass(">")
    Private ReadOnly cancel As New ButtonSubPartClass("Cancel")
    ''' <summary>
    ''' Indexes into passengers, not into rows, and its page is selected \ rows.Length.
    ''' </summary>
    Private selected As Integer
    ''' <summary>
    ''' Maps design units of the 718-wide panel to screen pixels using panel and scale from the last
    ''' layout; for example, x = 18 at scale 1.4 lands 25 pixels right of panel.X.
    ''' </summary>
    Private Function Box(x As Integer, y As Integer, w As Integer, h As Integer) As Rectangle
        Return New Rectangle(panel.X + CInt(x * scale), panel.Y + CInt(y * scale), CInt(w * scale), CInt(h * scale))
    End Function
    Private panel As Rectangle, scale As Single
    Protected Overrides Sub LayoutSubParts()
        Dim n = Math.Min(rows.Length, passengers.Length)
        ' Panel height grows 40 units per shown row with a floor of 306: five rows give 160 + 200
        ' = 360, while three rows give 280, so 306 is used.
        Dim h = Math.Max(306, 160 + n * 40)
        ' Fits a 742 by h + 24 frame into Bounds, capped at 1.4; for example, 1484 by 768 with h =
        ' 360 gives 2.0 on both axes, so 1.4 is used.
        scale = Math.Min(1.4F, Math.Min(Bounds.Width / 742.0F, Bounds.Height / CSng(h + 24)))
        Dim w = CInt(718 * scale), hs = CInt(h * scale)
        panel = New Rectangle((Bounds.Width - w) \ 2, (Bounds.Height - hs) \ 2, w, hs)

        For i = 0 To rows.Length - 1
            ' Row i shows the passenger at the page start plus i; with 12 passengers and selected
            ' = 7, the page starts at 5 and the rows show entries 5 to 9.
            Dim n1 = (selected \ rows.Length) * rows.Length + i
            rows(i).Visible = n1 < passengers.Length
            If rows(i).Visible Then
                Dim p = passengers(n1)
                rows(i).Caption = If(n1 = selected, ">  ", "    ") & $"{p.Name}    {p.LivingIndividualCount} {If(p.LivingIndividualCount = 1, "member", "members")}"
                rows(i).Bounds = Box(18, 85 + i * 40, 454, 35)
            End If
        Next

        cancel.Bounds = Box(579, h - 48, 112, 34)
        previous.Bounds = Box(18, h - 48, 40, 34)
        following.Bounds = Box(66, h - 48, 40, 34)
        ' The paging buttons appear only when the passengers overflow one page.
        previous.Visible = passengers.Length > rows.Length
        following.Visible = previous.Visible
        previous.Enabled = selected >= rows.Length

        ' Next stays enabled while a later page exists: selected = 7 of 12 gives (1 + 1) * 5 = 10,
        ' which is less than 12.
        following.Enabled = (selected \ rows.Length + 1) * rows.Length < passengers.Length
    End Sub
    Friend Sub KeyPressed(key As InputKey)
        ' Escape or L cancels even when the list is empty, and Nothing reaches the Integer
        ' callback as 0.
        If key = InputKey.Escape OrElse key = InputKey.L Then
            finish(Nothing)
            Return
        End If
        If passengers.Length = 0 Then
            Return
        End If

        Select Case key
            Case InputKey.W, InputKey.Up
                ' Adding Length before Mod keeps the result non-negative, so Up from 0 with 12
                ' passengers wraps to 11.
                selected = (selected + passengers.Length - 1) Mod passengers.Length
            Case InputKey.S, InputKey.Down
                selected = (selected + 1) Mod passengers.Length
            Case InputKey.Enter
                finish(passengers(selected).Id)
                Return
            Case Else
                Return
        End Select
        ' Lays out again so the captions, the page and the button states follow the new selection,
        ' which may have crossed a page boundary.
        LayoutSubParts()
    End Sub
    Protected Overrides Sub OnButtonActivated(id As Integer)
        If id = cancel.Id Then
            finish(Nothing)
        ElseIf id = previous.Id OrElse id = following.Id Then
            ' Paging moves selected to the first entry of the neighbouring page, so from 7, next
            ' gives 10 and previous gives 0.
            selected = (selected \ rows.Length + If(id = previous.Id, -1, 1)) * rows.Length
            LayoutSubParts()
        Else
            ' Any other id is treated as a row button, and its index is added to the current page
            ' start to find the passenger.
            Dim n = Array.FindIndex(rows, Function(button) button.Id = id)
            finish(passengers((selected \ rows.Length) * rows.Length + n).Id)
        End If
    End Sub
    Private Sub DrawBoardingMap(batch As DrawingBatch)
        Dim r = Box(487, 61, 207, 174)

        batch.FillRectangle(r, Color.FromArgb(18, 35, 43))
        batch.PushClip(r)
        ' The preview follows a hovered visible row and falls back to the keyboard selection
        ' otherwise.
        Dim n = selected
        For i = 0 To rows.Length - 1
            If rows(i).Visible AndAlso rows(i).IsHovered Then
                n = (selected \ rows.Length) * rows.Length + i
            End If
        Next
        ' With no passengers, only the carrier marker is drawn.
        Dim u = If(passengers.Length = 0, Nothing, passengers(n))
        Dim tile = Math.Max(1, CInt(44 * scale))
        Dim center = New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)
        ' Covers up to a 7 by 7 window of hexes centred on the carrier, clamped to the map edges.
        For y = Math.Max(0, carrier.Row - 3) To Math.Min(map.Height - 1, carrier.Row + 3)
            For x = Math.Max(0, carrier.Column - 3) To Math.Min(map.Width - 1, carrier.Column + 3)
                ' Odd rows shift half a tile relative to even ones, measured against the carrier's
                ' row parity so the carrier stays centred, and rows sit 3/4 of a tile apart so the
                ' hexes interlock.
                Dim ux = center.X + (x - carrier.Column) * tile + ((y And 1) - (carrier.Row And 1)) * tile \ 2,
                    uy = center.Y + (y - carrier.Row) * tile * 3 \ 4,
                    r1 = New Rectangle(ux - tile \ 2, uy - tile \ 2, tile, tile),
                    k = map.TerrainAt(x, y)
                ' Every terrain except ocean uses the land base tile; forest adds trees inset by a
                ' fifth of a tile, and kinds ordered from Trail upward add route art.
                batch.DrawSprite(TerrainArt.TileSprite(0, If(k = TerrainKind.Sea, k, TerrainKind.Plains)), r1)
                If k = TerrainKind.Forest Then
                    batch.DrawSprite(TerrainArt.TreeSprite(0), Rectangle.Inflate(r1, -tile \ 5, -tile \ 5))
                End If
                If k >= TerrainKind.River Then
                    Dim route = HexMapView.RouteArtwork(x, y, k, map.Width, map.Height, AddressOf map.TerrainAt, map.RoadMask(x, y))
                    If route <> Nothing Then
                        batch.DrawSprite(route, r1)
                    End If
                End If

                Dim p = New Point(x, y)
                ' Other candidates get a small dot, while the previewed passenger gets a full
                ' marker instead.
                If passengers.Any(Function(other) other.Position = p) AndAlso (u Is Nothing OrElse u.Position <> p) Then
                    batch.FillRectangle(New Rectangle(ux - tile \ 12, uy - tile \ 12, tile \ 6, tile \ 6), Color.FloralWhite)
                End If
            Next
        Next
        ' When the passenger and the carrier share a hex, each marker moves a quarter tile apart
        ' so neither hides the other.
        Dim dock = u IsNot Nothing AndAlso u.Position = carrier.Position
        DrawMapMarker(batch, carrier, center.X - If(dock, tile \ 4, 0), center.Y, tile, Color.SkyBlue)
        If u IsNot Nothing Then
            Dim ux = center.X + (u.Column - carrier.Column) * tile + ((u.Row And 1) - (carrier.Row And 1)) * tile \ 2,
            uy = center.Y + (u.Row - carrier.Row) * tile * 3 \ 4
            DrawMapMarker(batch, u, ux + If(dock, tile \ 4, 0), uy, tile, Color.Gold)
        End If
        batch.PopClip()
        batch.DrawText("Transport", Box(493, 237, 1, 1).Location, "Segoe UI", 14 * scale, Color.SkyBlue)
        batch.DrawText("Passenger", Box(592, 237, 1, 1).Location, "Segoe UI", 14 * scale, Color.Gold)
    End Sub
    Private Shared Sub DrawMapMarker(batch As DrawingBatch, unit As PlayerUnitView, x As Integer, y As Integer, tile As Integer, markerColor As Color)
        ' The marker is three fifths of a tile wide, at least 2 pixels, with a 2-pixel border in
        ' its colour. First throws when every figure is destroyed, so the unit needs at least one
        ' intact figure.
        Dim n = Math.Max(2, tile * 3 \ 5), r = New Rectangle(x - n \ 2, y - n \ 2, n, n)
        batch.FillRectangle(Rectangle.Inflate(r, 2, 2), markerColor)
        batch.FillRectangle(r, Color.FromArgb(33, 48, 57))
        Dim e = unit.Figures.First(Function(f) Not f.IsDestroyed)
        batch.DrawSprite(76 + e.SpriteSetId, r)
    End Sub
    ''' <summary>
    ''' Overlay, panel, text and preview are drawn before the base call so the buttons land on top.
    ''' The caption is placed relative to cancel.Bounds, so it depends on an earlier layout.
    ''' </summary>
    Public Overrides Sub BuildDrawCommands(batch As DrawingBatch)
        batch.FillRectangle(Bounds, Color.FromArgb(170, 11, 18, 25))
        batch.FillRectangle(panel, Color.FromArgb(32, 51, 63))
        batch.FillRectangle(New Rectangle(panel.X, panel.Y, panel.Width, Math.Max(1, CInt(4 * scale))), Color.Wheat)
        batch.DrawText("Which unit should board?", Box(18, 12, 1, 1).Location, "Georgia", 24 * scale, Color.FloralWhite)
        batch.DrawText(carrier.Name & "    |    Load costs 25 AP", Box(18, 52, 1, 1).Location, "Segoe UI", 16 * scale, Color.Wheat)
        Dim caption = "Click a unit or use Up / Down and Enter."
        If passengers.Length = 0 Then
            ' An empty list replaces the help text with a hint that depends on whether the carrier
            ' is a cargo ship.
            caption = If(carrier.IsCargoShip, "Bring a friendly land unit to an adjacent shore.", "Bring a friendly unit of up to four onto this hex.")
            batch.DrawText("No eligible passengers", Box(18, 85, 1, 1).Location, "Segoe UI", 18 * scale, Color.WhiteSmoke)
        End If
        batch.DrawText(caption, New Point(panel.X + CInt(18 * scale), cancel.Bounds.Y - CInt(24 * scale)), "Segoe UI", 14 * scale, Color.Gainsboro)
        DrawBoardingMap(batch)
        MyBase.BuildDrawCommands(batch)
    End Sub
End Class
