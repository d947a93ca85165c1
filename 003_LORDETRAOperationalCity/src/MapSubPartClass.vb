' Hosts the hex map, keeping pointer gestures, the camera and frame state, and paints overlays
' over what HexMapView draws. BuildDrawCommands fills the proposed layout, camera and projection
' and draws the map through the view. It then adds the exchange outlines, the keyboard overlay and
' any speech callout, placed on screen by ToScreen. CommitDisplayedFrame must follow once that
' frame is shown, because TryPickHex and HandlePointer read only the displayed copies. A press
' opens a gesture that UpdateGesture turns into a camera drag, or that a release turns into a
' click or a target callback.
Imports System.Drawing
Imports LORDETRA.Core
Imports LORDETRA.Terrain

''' <summary> The map subpart. </summary>
''' <remarks> Draws the map and its overlays and turns pointer input into clicks,
''' targets and camera drags. </remarks>
Friend NotInheritable Class MapSubPartClass
    Inherits SubPartClass

    ''' <summary>
    ''' How far a press must travel before it reads as a drag (a few pixels of
    ''' hand tremor still counts as a click).
    ''' </summary>
    Private Const DragThreshold As Integer = 5

    ''' <summary>
    ''' hexClicked receives the picked hex, or Nothing, and its badge id; hexTargeted receives a hex
    ''' from a secondary click; the two Func arguments pass straight to HexMapView.
    ''' </summary>
    Public Sub New(data As PlayerView, camera As CameraController, hexClicked As Action(Of Point?, Integer), hexTargeted As Action(Of Point), animationFrameCount As Func(Of Integer, Integer, Integer), spriteHitTest As Func(Of Integer, Size, Point, Boolean))
        MyBase.New(True, True)
        Me.camera = camera
        Me.data = data
        Me.hexClicked = hexClicked
        Me.hexTargeted = hexTargeted
        view = New HexMapView(data, animationFrameCount, spriteHitTest)
    End Sub

    ''' <summary>
    ''' Both this subpart and its view switch together, since the overlays here read units and the
    ''' map size from data.
    ''' </summary>
    Public Sub SetPlayerView(data As PlayerView)
        Me.data = data
        view.SetPlayerView(data)
    End Sub

    Private ReadOnly camera As CameraController
    Private ReadOnly view As HexMapView
    Private data As PlayerView
    Private ReadOnly hexClicked As Action(Of Point?, Integer)
    Private ReadOnly hexTargeted As Action(Of Point)
    ' The press that opened a gesture: its place, which button was held, and whether
    ' the gesture grew into a drag.
    Private pressLocation As Point?
    Private pressButton As MouseButton
    ''' <summary>
    ''' Set once the pointer travels DragThreshold pixels from the press; it stays True until the
    ''' gesture ends.
    ''' </summary>
    Private dragged As Boolean
    ' The frame being built and the frame last displayed; hit testing reads the
    ' displayed one.
    Private proposedLayout As RenderLayout
    ''' <summary>
    ''' Rounded from ProposedPosition at draw time; ToScreen subtracts it from world points.
    ''' </summary>
    Private proposedCamera As Point
    Private displayedLayout As RenderLayout
    Private displayedCamera As Point
    ''' <summary>
    ''' Taken from the view after each Draw, so the Corner calls of the overlays match the frame
    ''' just drawn.
    ''' </summary>
    Private proposedProjection As SurfaceProjection
    Private displayedProjection As SurfaceProjection

    ''' <summary>
    ''' The camera position the next frame is drawn at.
    ''' </summary>
    Public Property ProposedPosition As PointF

    Public Property TreeCycle As Double?
    Public Property IdleSeconds As Double
    Public Property Animation As UnitAnimationClass
    ''' <summary>
    ''' Looked up in data for the direction hints; an id with no unit shows none.
    ''' </summary>
    Public Property SelectedUnitId As Integer
    Public Property SelectedHex As Point?

    Public Property HoverOrder As UnitOrderClass

    Public Property OrderPreview As PlayerOrderPreview

    Public Property SightPreview As PlayerSightPreview

    ''' <summary> The hexes outlined in green as landing hexes, or Nothing for
    ''' none. </summary>
    Public Property LandingHexes As Point()

    ''' <summary> Whether the keyboard overlay shows the shortcut keys. </summary>
    Public Property ShortcutHints As Boolean

    ''' <summary> Whether the target is sought by the keyboard, which highlights the
    ''' targeting line of the shortcut hints. </summary>
    Public Property AimingByKey As Boolean

    ''' <summary> Whether the <see cref="FlashCell" /> is flashed in the caution hue. </summary>
    Public Property FlashBlocked As Boolean

    ''' <summary> The hex that flashes until <see cref="FlashUntil" />. </summary>
    Public Property FlashCell As Point?
    ''' <summary>
    ''' The flash lasts while IdleSeconds is below this, and the time remaining sets its blink
    ''' phase.
    ''' </summary>
    Public Property FlashUntil As Double

    ''' <summary>
    ''' The surface projection of the last frame drawn.
    ''' </summary>
    Public ReadOnly Property Projection As SurfaceProjection
        Get
            ' Read from the view, so between Draw and CommitDisplayedFrame it already belongs to
            ' the proposed frame, not the one on screen.
            Return view.Projection
        End Get
    End Property

    ''' <summary>
    ''' Maps a pointer action on the screen to the map: a press opens a gesture,
    ''' which becomes a drag if the pointer travels or else a click on a hex.
    ''' </summary>
    Public Overrides Function HandlePointer(input As InputEvent) As Boolean
        ' Every path returns False, so no pointer event is reported as consumed.
        Select Case input.Kind
            Case InputEventKind.MousePressed
                ' A press takes no action of its own; it opens a gesture, which
                ' becomes a drag if the pointer travels or else a click.
                If pressLocation.HasValue OrElse displayedLayout Is Nothing OrElse Not displayedLayout.Viewport.Contains(input.Position) Then Return False
                pressLocation = input.Position
                pressButton = input.Button
                dragged = False
            Case InputEventKind.MouseMoved
                ' UpdateGesture returns at once when no gesture is open.
                UpdateGesture(input.Position)
            Case InputEventKind.MouseReleased
                ' A release must match the press that opened the gesture and the
                ' button that held it.
                If Not pressLocation.HasValue OrElse input.Button <> pressButton Then Return False
                ' The release point is applied first, so a release far from the press counts as a
                ' drag even with no move events in between.
                UpdateGesture(input.Position)
                ' The gesture is copied out and cleared before the callbacks run, so a callback
                ' sees no open gesture.
                Dim wasDrag = dragged
                Dim wasButton = pressButton
                pressLocation = Nothing
                pressButton = Nothing
                dragged = False
                If wasDrag Then
                    ' Only a primary drag began a camera drag, so only it ends one; a secondary
                    ' drag ends with no click at all.
                    If wasButton = MouseButton.Left Then camera.EndDrag(input.Position)
                    Return False
                End If
                Dim cell As Point = Nothing, badge As Integer = Nothing
                If TryPickHex(input.Position, cell, badge) Then
                    ' A secondary release targets the hex; any other clicks it.
                    If wasButton = MouseButton.Right Then hexTargeted(cell) Else hexClicked(cell, badge)
                ElseIf wasButton = MouseButton.Left Then
                    ' A primary release off any hex still clicks the map, with no hex.
                    If displayedLayout.Viewport.Contains(input.Position) Then hexClicked(Nothing, Nothing)
                End If
        End Select
        Return False
    End Function

    ''' <summary> Follows the pointer during a gesture: once it travels past the drag
    ''' threshold the gesture becomes a drag, and a primary drag pans the camera. </summary>
    Private Sub UpdateGesture(location As Point)
        If Not pressLocation.HasValue Then Return
        If Not dragged Then
            ' Distances are squared in Long, needing no square root and avoiding Integer overflow.
            ' Example: a move of (3,4) gives 25, not below 25, so it drags; (3,3) gives 18 and
            ' stays a click.
            Dim dx As Long = CLng(location.X) - pressLocation.Value.X
            Dim dy As Long = CLng(location.Y) - pressLocation.Value.Y
            If dx * dx + dy * dy < DragThreshold * DragThreshold Then Return
            dragged = True
            ' The drag is anchored at the press point, not the current one, so the travel below
            ' the threshold is still panned.
            If pressButton = MouseButton.Left Then camera.BeginDrag(pressLocation.Value)
        End If
        If pressButton = MouseButton.Left Then camera.MoveDrag(location)
    End Sub


    ''' <summary>
    ''' Drops any open gesture without firing a click and resets the camera's interaction too.
    ''' </summary>
    Public Overrides Sub ClearInteraction()
        MyBase.ClearInteraction()
        pressLocation = Nothing
        pressButton = Nothing
        dragged = False
        camera.ResetInteraction()
    End Sub

    ''' <summary> Finds the hex under a screen point in the displayed frame. </summary>
    ''' <returns>Whether a hex was found; the hex and its badge are passed back.
    ''' </returns>
    Public Function TryPickHex(position As Point, ByRef cell As Point, Optional ByRef badgeId As Integer = 0) As Boolean
        ' Picking uses the displayed layout, camera and projection, so it matches the screen even
        ' while a newer frame is being built.
        If displayedLayout Is Nothing OrElse Not MyBase.Bounds.Contains(position) Then Return False
        Return view.TryPickHex(displayedLayout, displayedCamera, displayedProjection, position, cell, badgeId)
    End Function

    Public Overrides Sub BuildDrawCommands(batch As DrawingBatch, outputBounds As Rectangle)
        ' The proposed layout and camera must be set before drawing, since ToScreen and the
        ' overlay helpers below read them.
        proposedLayout = camera.Layout
        proposedCamera = Point.Round(Me.ProposedPosition)
        ' The remaining time times 8, rounded, sets the blink phase shared with
        ' DrawKeyboardOverlay. Example: 0.3 s left gives 2.4, CInt 2, even, so lit; 0.1 s gives
        ' 0.8, CInt 1, dark. A blocked flash never lights this outline.
        view.FlashSelectedOutline = Not FlashBlocked AndAlso FlashCell.HasValue AndAlso IdleSeconds < FlashUntil AndAlso CInt((FlashUntil - IdleSeconds) * 8) Mod 2 = 0
        view.Draw(batch, proposedLayout, proposedCamera, Me.TreeCycle, Me.IdleSeconds, Animation, Me.SelectedUnitId, Me.HoverOrder, Me.OrderPreview, Me.SightPreview, Me.SelectedHex)
        ' Read after Draw so the overlays use the same projection as the map beneath them.
        proposedProjection = view.Projection
        ' Outline the hexes of an exchange under way.
        Dim shot = Animation?.ExchangeShot
        If proposedLayout IsNot Nothing AndAlso shot IsNot Nothing Then
            ' The attacker's hex is marked only when there is a unit apart from the target.
            If CType(shot, UiHappening).UnitId <> 0 AndAlso shot.FromHex <> shot.ToHex Then DrawExchangeHex(batch, shot.FromHex, Color.Wheat)
            DrawExchangeHex(batch, shot.ToHex, Color.Coral)
        End If
        ' The keyboard overlay is hidden while any unit animation runs; the speech callout comes
        ' last, so it lies on top.
        If proposedLayout IsNot Nothing AndAlso Animation Is Nothing Then DrawKeyboardOverlay(batch)
        If proposedLayout IsNot Nothing AndAlso Animation?.Speech IsNot Nothing Then DrawSpeech(batch, Animation.Speech)
    End Sub

    ''' <summary> The screen point a speech callout points at for a hex: its first
    ''' corner, lowered by half a tile. </summary>
    Private Function SpeakerPoint(cell As Point) As Point
        ' The anchor is corner 0 lowered by HalfSize world pixels, then mapped to the screen.
        Dim tile As HexTileGeometry = proposedLayout.TileGeometry
        Dim anchor As Point = proposedProjection.Corner(cell.X, cell.Y, 0, tile)
        anchor.Y = anchor.Y + tile.HalfSize
        Return ToScreen(anchor)
    End Function

    ''' <summary> Centers the camera on the speaker's hex, but only once the hex lies
    ''' off the map view. </summary>
    Friend Sub FocusSpeaker(line As UiUnitSpeech)
        ' Nothing happens before the first BuildDrawCommands has built a frame.
        If proposedLayout Is Nothing OrElse proposedProjection Is Nothing Then Return
        If proposedLayout.MapViewport.Contains(SpeakerPoint(line.Hex)) Then Return
        ' The camera centres on the hex centre from the view's projection, while the visibility
        ' test used the speaker point.
        camera.CenterOn(Projection.Center(line.Hex))
    End Sub

    ''' <summary> Draws a unit's speech as a callout beside the speaker, headed by the
    ''' name of the unit or of its living leader, with a tail toward the speaker. </summary>
    Private Sub DrawSpeech(batch As DrawingBatch, line As UiUnitSpeech)
        Dim viewport As Rectangle = proposedLayout.MapViewport
        Dim speaker As Point = SpeakerPoint(line.Hex)
        ' No callout when the speaker point is off the map view, when the view is under 36 by 40
        ' pixels, or when data has no such unit.
        If Not viewport.Contains(speaker) OrElse viewport.Width < 36 OrElse viewport.Height < 40 Then Return
        Dim unit As PlayerUnitView = data.GetUnit(line.UnitId)
        If unit Is Nothing Then Return

        Dim text = line.Text
        ' A leader that exists and is not destroyed lends its name; otherwise the unit's own name
        ' heads the callout.
        Dim name As String = If(unit.Leader IsNot Nothing AndAlso Not unit.Leader.IsDestroyed, unit.Leader?.Name, unit.Name)
        ' The base size is a sixty-third of the view width, held between 13 and 20. Example: a
        ' view 630 wide gives 10, raised to 13.
        Dim textSize As Single = CSng(Math.Min(20.0, Math.Max(13.0, viewport.Width / 63.0)))
        ' Shrinks the size so the longer string fits in the width less 24, estimating 0.65 of the
        ' size per character. Example: width 630 and 50 characters allow about 18.6, so 13 stays.
        textSize = CSng(Math.Min(textSize, (viewport.Width - 24) / (Math.Max(text.Length, name.Length) * 0.65)))
        Dim nameSize As Single = textSize * 0.8F
        ' Example at size 13: 40 characters give 338 plus 22 of padding, width 360, capped at the
        ' view width less 4; height is CInt(31.85) + 10 = 42.
        Dim width As Integer = Math.Min(viewport.Width - 4, CInt(Math.Ceiling(Math.Max(text.Length * textSize, name.Length * nameSize) * 0.65)) + 22)
        Dim height As Integer = CInt(textSize * 2.45) + 10
        Dim tail As Integer = 9
        ' The gap above the speaker grows with world scale but never exceeds 38; at scale 1 it is
        ' 23.
        Dim clearance As Integer = Math.Min(38, CInt(23 * proposedLayout.WorldScale))
        ' The callout goes above when it fits with 2 pixels to spare at the top; otherwise below,
        ' raised if needed to keep 2 pixels above the bottom.
        Dim above As Boolean = speaker.Y - clearance - height - tail >= viewport.Top + 2
        Dim top As Integer = If(above, speaker.Y - clearance - height - tail, Math.Min(viewport.Bottom - height - 2, speaker.Y + tail + 7))
        ' Centred on the speaker, then held 2 pixels inside each side of the view.
        Dim left As Integer = Math.Max(viewport.Left + 2, Math.Min(viewport.Right - width - 2, speaker.X - width \ 2))
        ' A shadowed balloon, framed and filled, with a tail toward the speaker.
        Dim bubble As New Rectangle(left, top, width, height)
        Dim frame As Color = Color.FromArgb(43, 35, 38), fill As Color = Color.FromArgb(255, 246, 214)
        ' Every early return comes before this push, so it always meets the PopClip at the end.
        batch.PushClip(viewport)
        ' A translucent shadow offset 3 right and 4 down, then the frame colour, then the fill
        ' inset 2, leaving a 2-pixel border.
        batch.FillRectangle(New Rectangle(left + 3, top + 4, width, height), Color.FromArgb(115, 18, 19, 23))
        batch.FillRectangle(bubble, frame)
        batch.FillRectangle(Rectangle.Inflate(bubble, -2, -2), fill)
        ' The tip stays at least tail+2 inside each end of the bubble, so the widest tail row
        ' stays within it.
        Dim tipX As Integer = Math.Max(left + tail + 2, Math.Min(bubble.Right - tail - 2, speaker.X))
        ' The tail narrows row by row from 19 pixels wide (reach 9) to 3. Each row is a
        ' frame-coloured line whose inner 2*reach-1 pixels are refilled, leaving a 1-pixel
        ' outline. Above the speaker the rows run down from bubble.Bottom - 2, over the lower
        ' frame, so the tail's fill opens into the bubble; below they run up from bubble.Top + 1.
        For rows As Integer = 0 To tail - 1
            Dim reach As Integer = tail - rows
            Dim rowY As Integer = If(above, bubble.Bottom - 2 + rows, bubble.Top + 1 - rows)
            batch.FillRectangle(New Rectangle(tipX - reach, rowY, 2 * reach + 1, 1), frame)
            If reach > 1 Then batch.FillRectangle(New Rectangle(tipX - reach + 1, rowY, 2 * reach - 1, 1), fill)
        Next
        batch.DrawText(name, New Point(left + 9, top + 3), "Consolas", nameSize, Color.FromArgb(126, 67, 45))
        ' The body sits under the name, lowered by 1.32 times the name size plus 2.
        batch.DrawText(text, New Point(left + 9, top + 5 + CInt(nameSize * 1.32)), "Consolas", textSize, frame)
        batch.PopClip()
    End Sub

    ''' <summary> Brings an exchange onto the screen when it is not already in view:
    ''' the camera centers between both hexes when they fit in the view together, and
    ''' otherwise on the defender. </summary>
    Friend Sub FocusExchange(shot As UiUnitFiring)
        ' Needs a shot and a frame already built.
        If shot Is Nothing OrElse proposedLayout Is Nothing OrElse proposedProjection Is Nothing Then Return
        Dim attacker As Point = Projection.Center(shot.FromHex)
        Dim defender As Point = Projection.Center(shot.ToHex)
        Dim viewport As Rectangle = proposedLayout.MapViewport
        Dim scale As Double = proposedLayout.WorldScale
        ' The camera stays put while both hexes sit well inside the view.
        Dim visible As Rectangle = Rectangle.Inflate(viewport, -Math.Min(36, viewport.Width \ 6), -Math.Min(36, viewport.Height \ 6))
        ' World points are scaled and offset by ProposedPosition, the camera of the next frame
        ' rather than the one on screen.
        Dim onScreen As Func(Of PointF, Point) = Function(p) New Point(viewport.X + CInt(Math.Round(p.X * scale) - ProposedPosition.X),
        viewport.Y + CInt(Math.Round(p.Y * scale) - ProposedPosition.Y))
        If visible.Contains(onScreen(defender)) AndAlso visible.Contains(onScreen(attacker)) Then Return
        ' When the scaled distance between the hexes fits the margin rectangle on both axes, the
        ' camera centres on their midpoint; otherwise on the defender alone.
        If Math.Abs(attacker.X - defender.X) * scale < visible.Width AndAlso Math.Abs(attacker.Y - defender.Y) * scale < visible.Height Then camera.CenterOn(New PointF((attacker.X + defender.X) / 2.0F, (attacker.Y + defender.Y) / 2.0F)) : Return
        camera.CenterOn(defender)
    End Sub

    ''' <summary> Outlines a hex on the screen in the given tint. </summary>
    Private Sub DrawExchangeHex(batch As DrawingBatch, cell As Point, tint As Color)
        Dim viewport As Rectangle = proposedLayout.MapViewport
        ' (corner + 1) Mod 6 wraps corner 5 back to 0 to close the outline; DrawLine clips to the
        ' viewport itself, so no clip push is needed.
        For corner = 0 To 5
            Dim fromPoint As Point = ToScreen(proposedProjection.Corner(cell.X, cell.Y, corner, proposedLayout.TileGeometry))
            Dim toPoint As Point = ToScreen(proposedProjection.Corner(cell.X, cell.Y, (corner + 1) Mod 6, proposedLayout.TileGeometry))
            MapOverlayStroke.DrawLine(batch, viewport, fromPoint, toPoint, 2, tint)
        Next
    End Sub

    ''' <summary> Draws the keyboard overlay: the landing hexes, the flashing target
    ''' hex (gold, or salmon when blocked), and, with shortcut hints on, the direction
    ''' digits around the selected unit and a key reference in the corner. </summary>
    Private Sub DrawKeyboardOverlay(batch As DrawingBatch)
        Dim flashing As Boolean = FlashCell.HasValue AndAlso IdleSeconds < FlashUntil
        ' Nothing to draw when no flash is live, hints are off and there are no landing hexes.
        If Not flashing AndAlso Not ShortcutHints AndAlso LandingHexes Is Nothing Then Return
        Dim viewport As Rectangle = proposedLayout.MapViewport
        ' Both early returns come before PushClip, keeping it paired with the PopClip at the end.
        If viewport.Width <= 0 OrElse viewport.Height <= 0 Then Return
        batch.PushClip(viewport)
        ' Outline each landing hex with a green band.
        If LandingHexes IsNot Nothing Then
            For Each tgt In LandingHexes
                For corner = 0 To 5
                    Dim fromPoint As Point = proposedProjection.Corner(tgt.X, tgt.Y, corner, proposedLayout.TileGeometry)
                    Dim toPoint As Point = proposedProjection.Corner(tgt.X, tgt.Y, (corner + 1) Mod 6, proposedLayout.TileGeometry)
                    MapOverlayStroke.DrawLine(batch, viewport, ToScreen(fromPoint), ToScreen(toPoint), 3, Color.PaleGreen)
                Next
            Next
        End If
        ' Flash the target hex, its stroke alternating between thick and thin.
        If flashing Then
            Dim flash As Point = FlashCell.Value
            Dim tint = If(FlashBlocked, Color.Salmon, Color.Gold)
            ' Same phase as the view's outline in BuildDrawCommands: an even phase draws 4 pixels,
            ' an odd one 2.
            Dim stroke = If(CInt((FlashUntil - IdleSeconds) * 8) Mod 2 = 0, 4, 2)
            For corner = 0 To 5
                Dim fromPoint As Point = proposedProjection.Corner(flash.X, flash.Y, corner, proposedLayout.TileGeometry)
                Dim toPoint As Point = proposedProjection.Corner(flash.X, flash.Y, (corner + 1) Mod 6, proposedLayout.TileGeometry)
                MapOverlayStroke.DrawLine(batch, viewport, ToScreen(fromPoint), ToScreen(toPoint), stroke, tint)
            Next
        End If
        Dim unit As PlayerUnitView = data.GetUnit(SelectedUnitId)
        If ShortcutHints AndAlso unit IsNot Nothing Then
            Dim tile As HexTileGeometry = proposedLayout.TileGeometry
            ' Each neighbouring hex on the map shows the digit of its direction key.
            For direction = 0 To 5
                ' Neighbours outside the map bounds get no label.
                Dim exclusion As Point = TerrainArt.NeighborAcrossEdge(unit.Position.X, unit.Position.Y, direction)
                If exclusion.X < 0 OrElse exclusion.Y < 0 OrElse exclusion.X >= data.Map.Width OrElse exclusion.Y >= data.Map.Height Then Continue For
                ' The label centres on corner 0 lowered by half a tile, the anchor SpeakerPoint
                ' also uses.
                Dim bound As Point = proposedProjection.Corner(exclusion.X, exclusion.Y, 0, tile)
                bound.Y += tile.HalfSize
                Dim boundingCenter = ToScreen(bound)
                Dim digit As String = (CInt(PlayScreenClass.DirectionKeys(direction)) - 96).ToString()
                ' The tile size is scaled from map buffer to output, times 0.43, and held to
                ' 10..20. Example: tile 40 and an output twice the buffer width give 34.4, CInt
                ' 34, capped at 20.
                Dim boundLength As Integer = Math.Max(10, Math.Min(20, CInt(tile.Size * proposedLayout.MapOutputSize.Width / proposedLayout.MapBufferSize.Width * 0.43)))
                Dim boundary As New Rectangle(boundingCenter.X - boundLength \ 2, boundingCenter.Y - boundLength \ 2, boundLength, boundLength)
                batch.FillRectangle(boundary, Color.FromArgb(20, 34, 45))
                batch.DrawText(digit, New Point(boundary.X + boundLength \ 4, boundary.Y), "Consolas", Math.Max(9, boundLength - 4), Color.White)
            Next
            ' The key reference sits in the top left corner of the map.
            Dim left As Integer = viewport.Left + 6, top As Integer = viewport.Top + 6
            batch.FillRectangle(New Rectangle(left, top, 247, 34), Color.FromArgb(20, 34, 45))
            batch.DrawText("5 / PgUp  Next    PgDn  Previous", New Point(left + 5, top), "Consolas", 12, Color.White)
            batch.DrawText("0  Target         Enter  Fire", New Point(left + 5, top + 16), "Consolas", 12, If(AimingByKey, Color.Gold, Color.LightGray))
        End If
        batch.PopClip()
    End Sub

    ''' <summary>
    ''' Converts a world point of the frame being drawn to screen coordinates.
    ''' </summary>
    Private Function ToScreen(world As Point) As Point
        ' At native scale a world point is only shifted by the camera and the viewport origin.
        If proposedLayout.IsNative Then
            Return New Point(world.X - proposedCamera.X + proposedLayout.MapViewport.Left, world.Y - proposedCamera.Y + proposedLayout.MapViewport.Top)
        End If
        ' Otherwise the offset from the scaled origin is stretched by destination size over buffer
        ' size. Example: a buffer 600 wide drawn 1200 wide turns 10 world pixels into 20.
        Dim scaledOrigin As Point = proposedLayout.MapOrigin(proposedCamera)
        Dim destination As Rectangle = proposedLayout.MapDestination(proposedCamera)
        Return New Point(destination.X + CInt(CDbl(world.X - scaledOrigin.X) * destination.Width / proposedLayout.MapBufferSize.Width),
        destination.Y + CInt(CDbl(world.Y - scaledOrigin.Y) * destination.Height / proposedLayout.MapBufferSize.Height))
    End Function

    ''' <summary>
    ''' Call once the frame from BuildDrawCommands is on screen; until then picks and press checks
    ''' keep using the earlier frame.
    ''' </summary>
    Public Sub CommitDisplayedFrame()
        ' The frame just built is now on screen; hit testing follows it.
        displayedLayout = proposedLayout
        displayedCamera = proposedCamera
        displayedProjection = proposedProjection
        view.CommitDisplayedFrame()
    End Sub
End Class
