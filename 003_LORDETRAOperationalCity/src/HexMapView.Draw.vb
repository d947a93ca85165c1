' Draws the map in passes and answers picks on it. Draw rebuilds per-map caches (coast and route
' tables, sea layers, fog and the sorted plant list) when the map or projection object changes. It
' then runs DrawMap either straight onto the batch or onto an off-screen layer scaled into the
' viewport. DrawMap paints ground tiles, places units, interleaves plants with depth-sorted
' actors, and then overlays effects, markers, flags, badges, previews and the selection outline.
' Each clickable rectangle goes into pendingUnitHits; CommitDisplayedFrame swaps it into
' displayedUnitHits, which TryPickHex searches before testing hex shapes.
Imports System.Drawing
Imports LORDETRA.Core
Imports LORDETRA.Terrain

Partial Friend NotInheritable Class HexMapView
    ''' <summary>
    ''' Used both as the boulder lift above the ground and as one wildlife kind's sprite size.
    ''' </summary>
    Private Const UnitGroundOffset As Integer = 15
    ''' <summary>
    ''' When set, the selected unit's outline is drawn in gold instead of SelectionColor.
    ''' </summary>
    Public Property FlashSelectedOutline As Boolean
    ''' <summary>
    ''' Formation spacing is in level-0 world units, the space Project scales by tile size over
    ''' 128. Row spacing is capped so a formation's total depth stays within
    ''' MaximumFormationDepth.
    ''' </summary>
    Private Const MemberColumnSpacing As Double = 35
    Private Const MaximumMemberRowSpacing As Double = 32
    Private Const MaximumFormationDepth As Double = 64

    Private ReadOnly buildings As New Dictionary(Of Point, VictoryFlagView)
    Private preparedFlags As IReadOnlyList(Of VictoryFlagView)
    Private data As PlayerView
    ''' <summary>
    ''' Nothing until the first CommitDisplayedFrame, and TryPickHex refuses picks until then.
    ''' </summary>
    Private displayedPlayer As Integer?
    ''' <summary>
    ''' The player current at the last Draw; it is promoted to displayedPlayer only when that
    ''' frame is committed.
    ''' </summary>
    Private proposedPlayer As Integer
    Private currentProjection As SurfaceProjection
    ''' <summary>
    ''' The map object the coast, route and sea tables were built for. Draw compares it by
    ''' reference.
    ''' </summary>
    Private preparedMap As PlayerMapView
    Private plantProjection As SurfaceProjection
    ''' <summary>
    ''' Hit lists are double-buffered: Draw fills pending while picking reads displayed, so a
    ''' click never sees a half-built list.
    ''' </summary>
    Private pendingUnitHits As New List(Of UnitHit)
    Private displayedUnitHits As New List(Of UnitHit)
    Private ReadOnly spriteHitTest As Func(Of Integer, Size, Point, Boolean)
    ''' <summary>
    ''' Sorted by world Y and then X for merging with actors and for binary search. Remembered
    ''' marks plants on fogged hexes.
    ''' </summary>
    Private worldPlants() As (Placement As PlantPlacement, Remembered As Boolean)
    Private ReadOnly animationFrameCount As Func(Of Integer, Integer, Integer)
    Private ReadOnly mapLayer As New DrawingBatch
    Private ReadOnly fog As New HexFogView
    ''' <summary>
    ''' Filled by DrawGround with each Visible tile and drawn as fog unit markers after the
    ''' landscape pass.
    ''' </summary>
    Private ReadOnly uncertainUnitTiles As New List(Of TilePlacement)
    ''' <summary>
    ''' Per-hex six-bit edge masks where bit n means edge n. beachEdges marks sea-facing edges
    ''' of sand or low dirt, rockyEdges marks sea cells' edges facing low land, and bankEdges
    ''' marks land edges facing sea. crestEdges and toeEdges split cliff edges by whether the
    ''' cell is higher than its neighbour.
    ''' </summary>
    Private beachEdges As Integer(,)
    Private rockyEdges As Byte(,)
    Private bankEdges As Byte(,)
    Private crestEdges As Byte(,)
    Private toeEdges As Byte(,)
    Private seaPaint As WaterLayers(,)
    Private ReadOnly wildlife As New List(Of LandscapeActor)
    ''' <summary>
    ''' Blend edges between beach cells and ordinary land; each pair is set on both hexes.
    ''' </summary>
    Private sandGrassEdges As Integer(,)
    ''' <summary>
    ''' True when any hex has nonzero elevation. It switches ground art to per-elevation prism
    ''' sprites.
    ''' </summary>
    Private hasRelief As Boolean
    Private routeArt As Integer(,)

    ''' <summary>
    ''' Id is 0 for buildings. A SpriteId of 0 skips the pixel test, and an empty ClipBounds
    ''' means the hit is not clipped.
    ''' </summary>
    Private Structure UnitHit
        Public ReadOnly Id As Integer
        Public ReadOnly Cell As Point
        Public ReadOnly Bounds As Rectangle
        Public ReadOnly SpriteId As Integer
        Public ReadOnly ClipBounds As Rectangle

        Public Sub New(id As Integer, cell As Point, bounds As Rectangle, Optional spriteId As Integer = 0, Optional clipBounds As Rectangle = Nothing)
            Me.Id = id
            Me.Cell = cell
            Me.ClipBounds = clipBounds
            Me.Bounds = bounds
            Me.SpriteId = spriteId
        End Sub
    End Structure

    Private Structure TilePlacement
        Public ReadOnly Column As Integer
        Public ReadOnly Row As Integer
        Public ReadOnly Bounds As Rectangle

        Public Sub New(column As Integer, row As Integer, bounds As Rectangle)
            Me.Column = column
            Me.Row = row
            Me.Bounds = bounds
        End Sub
    End Structure

    ''' <summary>
    ''' Per-frame snapshot of one unit. IndividualCount counts living figures, while Individuals
    ''' receives every figure, destroyed ones included. SpriteBounds accumulates the bounds of
    ''' non-dying members as they are placed.
    ''' </summary>
    Private NotInheritable Class UnitPlacement
        Public ReadOnly FacesLeft As Boolean
        Public ReadOnly DeckPassenger As Integer?
        Public ReadOnly RegimeColor As Color
        Public ReadOnly Id As Integer
        Public ReadOnly PlayerId As Integer
        Public ReadOnly Cell As Point
        Public ReadOnly IndividualCount As Integer
        Public ReadOnly ActionPoints As Integer
        Public ReadOnly Individuals As New List(Of IndividualPlacement)
        Public IsMoving As Boolean
        Public Flies As Boolean
        Public Immersion As Double
        Public SpriteBounds As Rectangle

        Public Sub New(unit As PlayerUnitView)
            ' Only cargo ships get a deck passenger sprite set, drawn on top of each ship
            ' figure.
            If unit.IsCargoShip Then DeckPassenger = unit.CargoSpriteSet
            Me.Flies = unit.Flies
            Me.FacesLeft = unit.FacesLeft
            Me.RegimeColor = unit.RegimeColor
            Me.Id = unit.Id
            Me.PlayerId = unit.PlayerId
            Me.Cell = unit.Position
            Me.IndividualCount = unit.LivingIndividualCount
            Me.ActionPoints = unit.ActionPoints
        End Sub
    End Class

    ''' <summary>
    ''' IsVisible is true for living figures and for destroyed ones still showing blood. Bounds
    ''' and the other mutable fields are written during placement and drawing and read by later
    ''' passes of the same frame.
    ''' </summary>
    Private NotInheritable Class IndividualPlacement
        Public ReadOnly Unit As UnitPlacement
        Public ReadOnly Id As Integer
        Public ReadOnly SpriteSetId As Integer
        Public ReadOnly IsVisible As Boolean
        Public ReadOnly BloodProgress As Double?
        Public Bounds As Rectangle
        Public BaseDepth As Integer
        Public InBase As Boolean
        Public ClipBounds As Rectangle
        Public DeckSpriteId As Integer
        Public DeckBounds As Rectangle
        Public DrawnSpriteId As Integer
        Public ReadOnly MountId As Integer?

        Public Sub New(unit As UnitPlacement, id As Integer, spriteSetId As Integer, isVisible As Boolean, bloodProgress As Double?, mountId As Integer?)
            Me.Unit = unit
            Me.Id = id
            Me.SpriteSetId = spriteSetId
            Me.IsVisible = isVisible
            Me.BloodProgress = bloodProgress
            Me.MountId = mountId
        End Sub
    End Class

    ''' <summary>
    ''' An actor is one of three things: a figure when Member is set, a wildlife sprite when
    ''' IsWildlife is true, or otherwise one building layer at Cell with its art number in
    ''' Layer.
    ''' </summary>
    Private Structure LandscapeActor
        Friend Depth As Integer
        Friend Bounds As Rectangle
        Friend Member As IndividualPlacement
        Friend Cell As Point
        Friend Layer As Integer
        Friend IsWildlife As Boolean
    End Structure

    ''' <summary>
    ''' Bed is the base sprite, the two fade sprites are 0 when absent, and ShoreEdges masks
    ''' edges facing dry land.
    ''' </summary>
    Private Structure WaterLayers
        Public Bed As Integer
        Public FirstFade As Integer
        Public SecondFade As Integer
        Public ShoreEdges As Integer
    End Structure

    ''' <summary>
    ''' The six hex corners in the 128-unit tile square, going clockwise on screen from the top.
    ''' Edge n runs from rim(n) to rim(n+1).
    ''' </summary>
    Private Shared ReadOnly rim() As Point = {
        New Point(64, 0),
        New Point(128, 32),
        New Point(128, 96),
        New Point(64, 128),
        New Point(0, 96),
        New Point(0, 32)}

    Public Sub Draw(batch As DrawingBatch,
                    layout As RenderLayout,
                    camera As Point,
                    treeCycle As Double?,
                    idleSeconds As Double,
                    animation As UnitAnimationClass,
                    selectedUnitId As Integer,
                    hoverOrder As UnitOrderClass,
                    preview As PlayerOrderPreview,
                    Optional sightPreview As PlayerSightPreview = Nothing,
                    Optional selectedHex As Point? = Nothing)
        ' Cleared before any early return, so committing an aborted frame leaves no stale
        ' hits.
        pendingUnitHits.Clear()
        proposedPlayer = data.CurrentPlayerId
        If layout Is Nothing OrElse layout.MapViewport.Width = 0 OrElse layout.MapViewport.Height = 0 Then Return

        ' A finished animation is treated as none, so poses and positions fall back to idle
        ' placement.
        If animation IsNot Nothing AndAlso animation.IsComplete Then animation = Nothing
        PrepareBuildings()
        ' The projection is refreshed before the plant check, because plants are rebuilt
        ' whenever the projection object differs from plantProjection.
        If Projection.Map IsNot data.Map Then currentProjection = New SurfaceProjection(data.Map)
        If preparedMap IsNot data.Map Then
            preparedMap = data.Map
            PrepareCoast()
            fog.SetMap(preparedMap)
        End If
        If plantProjection IsNot Projection Then
            plantProjection = Projection
            worldPlants = PrepareWorldPlants(preparedMap)
        End If
        If layout.IsNative Then
            DrawMap(batch, layout.MapViewport, camera, layout.TileGeometry, treeCycle, idleSeconds,
                    animation, selectedUnitId, hoverOrder, preview, sightPreview, selectedHex)
        Else
            ' The scaled path draws into a buffer of MapBufferSize, cleared to MapColor,
            ' starting at the layout's map origin, and then stretches the buffer into
            ' MapDestination.
            mapLayer.Reset()
            mapLayer.Clear(MapColor)
            Dim mapBounds = New Rectangle(Point.Empty, layout.MapBufferSize)
            DrawMap(mapLayer, mapBounds, layout.MapOrigin(camera), layout.TileGeometry, treeCycle, idleSeconds,
                    animation, selectedUnitId, hoverOrder, preview, sightPreview, selectedHex)
            batch.DrawScaledLayer(mapBounds.Size, layout.MapDestination(camera), layout.MapViewport, mapLayer)
        End If
    End Sub

    ''' <summary>
    ''' Call once a drawn frame is actually shown. The lists are swapped and the old displayed
    ''' list is reused as the next pending list, which Draw clears.
    ''' </summary>
    Public Sub CommitDisplayedFrame()
        displayedPlayer = proposedPlayer
        Dim completed = displayedUnitHits
        displayedUnitHits = pendingUnitHits
        pendingUnitHits = completed
    End Sub

    ''' <summary>
    ''' On success it sets cell. badgeId is the unit id when a figure or action-point badge was
    ''' hit, and 0 for buildings or bare ground. It returns False if no frame has been committed
    ''' for the current player or the point lies outside the viewport.
    ''' </summary>
    Friend Function TryPickHex(layout As RenderLayout,
                               camera As Point,
                               surface As SurfaceProjection,
                               screenPoint As Point,
                               ByRef cell As Point,
                               ByRef badgeId As Integer) As Boolean
        badgeId = 0
        If Not displayedPlayer.HasValue OrElse displayedPlayer.Value <> data.CurrentPlayerId OrElse
           Not layout.MapViewport.Contains(screenPoint) Then Return False
        Dim worldX As Double
        Dim worldY As Double
        If layout.IsNative Then
            ' Adding 0.5 samples the centre of the screen pixel in map coordinates.
            worldX = screenPoint.X - layout.MapViewport.X + camera.X + 0.5
            worldY = screenPoint.Y - layout.MapViewport.Y + camera.Y + 0.5
        Else
            Dim destination = layout.MapDestination(camera)
            Dim origin = layout.MapOrigin(camera)
            ' Maps a screen pixel into the buffer. With an 800-pixel buffer shown 1600 wide, a
            ' screen offset of 101 gives floor(101.5 × 0.5) = 50, then 50.5 after the centre
            ' offset.
            worldX = origin.X + Math.Floor((screenPoint.X - destination.X + 0.5) * layout.MapBufferSize.Width / destination.Width) + 0.5
            worldY = origin.Y + Math.Floor((screenPoint.Y - destination.Y + 0.5) * layout.MapBufferSize.Height / destination.Height) + 0.5
        End If
        Dim geometry = layout.TileGeometry
        Dim hitPoint = New Point(CInt(Math.Floor(worldX)), CInt(Math.Floor(worldY)))

        ' Searched from last to first because later entries were drawn on top, so the topmost
        ' hit wins.
        For index = displayedUnitHits.Count - 1 To 0 Step -1
            Dim hit = displayedUnitHits(index)
            If hit.Bounds.Contains(hitPoint) AndAlso
               (hit.ClipBounds.IsEmpty OrElse hit.ClipBounds.Contains(hitPoint)) Then
                ' The pixel test is relative to the hit's bounds. A transparent pixel lets the
                ' search go on to entries beneath.
                If hit.SpriteId <> 0 AndAlso spriteHitTest IsNot Nothing AndAlso
                   Not spriteHitTest(hit.SpriteId, hit.Bounds.Size, New Point(hitPoint.X - hit.Bounds.X, hitPoint.Y - hit.Bounds.Y)) Then Continue For
                cell = hit.Cell
                badgeId = hit.Id
                Return True
            End If
        Next
        Return TryPickGround(surface, geometry, worldX, worldY, cell)
    End Function

    ''' <summary>
    ''' Works in two passes. The first pass covers hexes with elevation, checking rows from one
    ''' below to two above the row under the point, lower rows first, since raised tiles shift
    ''' up on screen and nearer rows overlap farther ones. Adding CenterLift moves the point
    ''' into the tile's unlifted frame, and it is scaled into 128-unit space for the prism test.
    ''' </summary>
    Private Shared Function TryPickGround(surface As SurfaceProjection, geometry As HexTileGeometry,
                                          worldX As Double, worldY As Double, ByRef cell As Point) As Boolean
        Dim centerRow = CInt(Math.Floor(worldY / geometry.RowStep))
        For row = centerRow + 1 To centerRow - 2 Step -1
            If row < 0 OrElse row >= surface.Map.Height Then Continue For
            Dim localX = worldX - PlayerMapView.RowOffset(row, geometry)
            Dim column = CInt(Math.Floor(localX / geometry.Size))
            If column < 0 OrElse column >= surface.Map.Width Then Continue For
            If Not surface.Map.GroundElevationAt(column, row).HasValue Then Continue For
            Dim lowerY = worldY - row * geometry.RowStep + surface.CenterLift(column, row, geometry)
            Dim scale = 128.0 / geometry.Size
            If surface.PrismAt(column, row).ContainsPixel((localX - column * geometry.Size) * scale, lowerY * scale) Then
                cell = New Point(column, row)
                Return True
            End If
        Next
        ' The second pass covers hexes without elevation as flat hexagons of tile size. The
        ' condition excludes the corner triangles: with Size 128 and y = 10, only x from 44 to
        ' 84 is accepted.
        For row = centerRow To centerRow - 1 Step -1
            If row < 0 OrElse row >= surface.Map.Height Then Continue For
            Dim localX = worldX - PlayerMapView.RowOffset(row, geometry)
            Dim column = CInt(Math.Floor(localX / geometry.Size))
            If column < 0 OrElse column >= surface.Map.Width Then Continue For
            If surface.Map.GroundElevationAt(column, row).HasValue Then Continue For
            Dim y = worldY - row * geometry.RowStep
            Dim x = localX - column * geometry.Size
            If y < 0 OrElse y >= geometry.Size OrElse
               Math.Abs(x - geometry.HalfSize) > 2 * Math.Min(y, geometry.Size - y) Then Continue For
            cell = New Point(column, row)
            Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the hex centre in level-0 world units, the space Project scales to screen
    ''' pixels.
    ''' </summary>
    Friend Shared Function HexCenter(cell As Point) As Point
        Dim geometry As New HexTileGeometry(0)
        Return New Point(cell.X * geometry.Size + PlayerMapView.RowOffset(cell.Y, geometry) + geometry.HalfSize,
                         cell.Y * geometry.RowStep + geometry.HalfSize)
    End Function

    ''' <summary>
    ''' Paint order sets overlap: ground, then merged plants and actors under the daylight tint,
    ''' then volley and sight effects, fog unit markers, flags, badges, order preview, selected
    ''' hex and finally the selection outline on top.
    ''' </summary>
    Private Sub DrawMap(batch As DrawingBatch,
                        viewport As Rectangle,
                        camera As Point,
                        geometry As HexTileGeometry,
                        treeCycle As Double?,
                        idleSeconds As Double,
                        animation As UnitAnimationClass,
                        selectedUnitId As Integer,
                        hoverOrder As UnitOrderClass,
                        preview As PlayerOrderPreview,
                        sightPreview As PlayerSightPreview,
                        selectedHex As Point?)
        batch.PushClip(viewport)
        DrawGround(batch, viewport, camera, geometry, idleSeconds)
        Dim stacks As New Dictionary(Of Point, List(Of UnitPlacement))
        Dim units = PlaceUnits(viewport, camera, geometry, animation, stacks)
        Dim individuals As New List(Of IndividualPlacement)
        ' The margin keeps figures just outside the viewport whose sprites still reach into
        ' it.
        Dim visibleArea = Rectangle.Inflate(viewport, geometry.ScalePixels(48), geometry.ScalePixels(48))
        For Each unit In units
            For Each member In unit.Individuals
                If member.IsVisible AndAlso visibleArea.IntersectsWith(member.Bounds) Then individuals.Add(member)
            Next
        Next
        Dim hoverTarget As Point? = Nothing
        ' Only an attack hover marks a target cell, and DrawIndividual outlines enemies
        ' standing on it.
        If hoverOrder IsNot Nothing AndAlso hoverOrder.Kind = OrderKind.Attack Then hoverTarget = hoverOrder.Destination
        batch.SetSpriteTint(DaylightArt.Tint(data.Phase))
        DrawLandscape(batch, viewport, camera, geometry, treeCycle, animation, idleSeconds, individuals, selectedUnitId, hoverTarget)
        batch.SetSpriteTint(Nothing)
        Dim volley = animation?.BoulderVolley
        If volley IsNot Nothing Then
            Dim originHex = Project(Projection.Center(volley.FromHex), viewport, camera, geometry)
            Dim targetHex = Project(Projection.Center(volley.ToHex), viewport, camera, geometry)
            Dim boulderRadius = geometry.ScalePixels(45)
            Dim boulderLift = geometry.ScalePixels(UnitGroundOffset)
            ' An outgoing boulder starts two radii above the target hex when the volley's
            ' UnitId is 0, and otherwise one radius above the origin hex.
            If volley.OutgoingBoulder Then
                Dim artilleryStart As New Point(targetHex.X, targetHex.Y - boulderRadius * 2)
                Dim footmenStart As New Point(originHex.X, originHex.Y - boulderRadius)
                CombatEffects.DrawBoulder(batch, If(DirectCast(volley, UiHappening).UnitId = 0, artilleryStart, footmenStart),
                                          targetHex, animation.BoulderAge, boulderLift, boulderRadius)
            End If
            If volley.ReturningBoulder Then
                CombatEffects.DrawBoulder(batch, New Point(targetHex.X, targetHex.Y - boulderRadius),
                                          originHex, animation.BoulderAge, boulderLift, boulderRadius)
            End If
        End If
        If sightPreview IsNot Nothing Then
            Dim previewOriginHex = Project(Projection.Center(sightPreview.Origin), viewport, camera, geometry)
            Dim previewTargetHex = Project(Projection.Center(sightPreview.Target), viewport, camera, geometry)
            SightPreviewOverlay.Draw(batch, viewport, geometry.Size, previewOriginHex, previewTargetHex, sightPreview)
        End If
        For Each uncertain In uncertainUnitTiles
            fog.DrawUnitMarker(batch, uncertain.Bounds, uncertain.Column, uncertain.Row)
        Next
        DrawVictoryFlags(batch, viewport, camera, geometry, idleSeconds)
        DrawMarkers(batch, viewport, camera, geometry, units, stacks, selectedUnitId)
        ' The order preview is suppressed while a sight preview is shown.
        If sightPreview Is Nothing AndAlso hoverOrder IsNot Nothing AndAlso preview IsNot Nothing Then _
            DrawOrderPreview(batch, viewport, camera, geometry, stacks, hoverOrder, preview)
        If selectedHex.HasValue Then DrawSelectedHex(batch, viewport, camera, geometry, selectedHex.Value)
        ' The outline uses the exact sprite frames DrawIndividual recorded this frame, so it
        ' matches the animation. Dying members are left out.
        Dim selected As New List(Of SpritePlacement)
        For Each member In individuals
            If member.Unit.Id = selectedUnitId AndAlso Not member.BloodProgress.HasValue Then
                selected.Add(New SpritePlacement(member.DrawnSpriteId, member.Bounds, member.ClipBounds))
                If Not member.DeckBounds.IsEmpty Then
                    selected.Add(New SpritePlacement(member.DeckSpriteId, member.DeckBounds, member.ClipBounds))
                End If
            End If
        Next
        batch.DrawGroupOutline(selected, If(FlashSelectedOutline, Color.Gold, SelectionColor))
        batch.PopClip()
    End Sub

    ''' <summary>
    ''' Corners are pulled to 83% of their distance from the centre. Each edge is drawn as a
    ''' wide dark stroke under a thin SelectionColor stroke; with Size 128 the widths are 4 and
    ''' 2.
    ''' </summary>
    Private Sub DrawSelectedHex(batch As DrawingBatch,
                                viewport As Rectangle,
                                camera As Point,
                                geometry As HexTileGeometry,
                                cell As Point)
        Dim outline(5) As Point
        Dim centerHex = Project(Projection.Center(cell), viewport, camera, geometry)
        For corner = 0 To 5
            Dim cornerPoint = Projection.Corner(cell.X, cell.Y, corner, geometry)
            cornerPoint.Offset(viewport.X - camera.X, viewport.Y - camera.Y)
            outline(corner) = New Point(
                CInt(centerHex.X + 0.83 * (cornerPoint.X - centerHex.X)),
                CInt(centerHex.Y + 0.83 * (cornerPoint.Y - centerHex.Y)))
        Next
        For edge = 0 To 5
            Dim endPoint = outline(((edge + 1) Mod 6))
            MapOverlayStroke.DrawLine(batch, viewport, outline(edge), endPoint,
                                      Math.Max(2, geometry.Size \ 28), Color.FromArgb(72, 60, 42))
            MapOverlayStroke.DrawLine(batch, viewport, outline(edge), endPoint,
                                      Math.Max(1, geometry.Size \ 48), SelectionColor)
        Next
    End Sub

    ''' <summary>
    ''' Each flag draws Value pennants. Bases use larger pennants at x offsets −39, −10 and 19
    ''' scaled, with the second raised 8 more. Flags with a building place theirs above the
    ''' roof, and bare flags place theirs low and to the left. Each pennant gets a time offset
    ''' of 0.18 s per index so they ripple out of step.
    ''' </summary>
    Private Sub DrawVictoryFlags(batch As DrawingBatch,
                                 viewport As Rectangle,
                                 camera As Point,
                                 geometry As HexTileGeometry,
                                 seconds As Double)
        For Each flag In data.VictoryFlags
            Dim center = Project(Projection.Center(flag.Position), viewport, camera, geometry)
            Dim fogged = FoggedBuilding(flag)
            Dim badgeHeight = If(flag.HasBuilding, geometry.ScalePixels(If(flag.IsBase, 32, 23)), Math.Max(7, geometry.ScalePixels(40)))
            Dim pennantWidth = If(flag.HasBuilding, geometry.ScalePixels(If(flag.IsBase, 22, 15)), Math.Max(5, geometry.ScalePixels(29)))
            For index = 0 To flag.Value - 1
                Dim x = center.X + geometry.ScalePixels(If(flag.IsBase, -39 + index * 29, If(flag.HasBuilding, 0, -35)))
                Dim relativeY = If(flag.IsBase, -61 - If(index = 1, 8, 0), If(flag.HasBuilding, -70, 4))
                Dim y = center.Y + geometry.ScalePixels(relativeY) - badgeHeight
                If viewport.IntersectsWith(New Rectangle(x, y, pennantWidth + 4, badgeHeight)) Then
                    DrawPennant(batch, x, y, pennantWidth, badgeHeight, Math.Max(1, geometry.ScalePixels(2)),
                                flag, seconds + index * 0.18, fogged)
                End If
            Next

            ' Labels appear only for bases, or for any flag once tiles are at least 64 pixels.
            ' Width is estimated at 0.57 font sizes per character plus padding; 5 characters
            ' at size 13 give 48 pixels.
            If flag.MapLabel Is Nothing OrElse Not (flag.IsBase OrElse geometry.Size >= 64) Then Continue For
            Dim text = flag.MapLabel
            Dim fontSize = Math.Max(9, Math.Min(17, geometry.ScalePixels(13)))
            Dim width = CInt(Math.Ceiling(fontSize * (text.Length * 0.57 + 0.8)))
            Dim bounds = New Rectangle(center.X - width \ 2, center.Y - geometry.ScalePixels(If(flag.IsBase, 106, 93)) - fontSize - 4, width, fontSize + 4)
            If Not bounds.IntersectsWith(viewport) Then Continue For
            batch.FillRectangle(bounds, Color.FromArgb(201, 28, 37, 43))
            batch.DrawText(text, New Point(bounds.X + 3, bounds.Y), "Consolas", fontSize,
                            If(fogged, HexFogView.Shade(Color.FloralWhite), Color.FloralWhite))
        Next
    End Sub

    ''' <summary>
    ''' Draws a dark pole backing with an ivory pole, then three cloth strips, the middle one
    ''' darkened to three quarters. Each strip bobs by up to one stroke on a sine wave phased by
    ''' the flag's column and strip index.
    ''' </summary>
    Private Shared Sub DrawPennant(batch As DrawingBatch, x As Integer, y As Integer, width As Integer, height As Integer,
                                   stroke As Integer, flag As VictoryFlagView, seconds As Double, shaded As Boolean)
        batch.FillRectangle(New Rectangle(x, y, stroke * 2, height), MarkerBackground)
        batch.FillRectangle(New Rectangle(x, y, stroke, height - stroke),
                            If(shaded, HexFogView.Shade(Color.Ivory), Color.Ivory))
        For strip = 0 To 2
            ' Integer division splits the width into thirds without gaps; width 15 gives edges
            ' 0, 5, 10 and 15.
            Dim stripBounds = strip * width \ 3
            Dim nextBounds = (strip + 1) * width \ 3
            Dim stripColor = If(strip = 1,
                           Color.FromArgb(flag.Color.R * 3 \ 4, flag.Color.G * 3 \ 4, flag.Color.B * 3 \ 4),
                           flag.Color)
            Dim stripY = y + 2 * stroke + CInt(stroke * Math.Sin(seconds * 4 + flag.Position.X + strip))
            batch.FillRectangle(New Rectangle(x + stroke + stripBounds, stripY - stroke,
                                              nextBounds - stripBounds, height \ 2 + stroke), MarkerBackground)
            batch.FillRectangle(New Rectangle(x + stroke + stripBounds, stripY, nextBounds - stripBounds,
                                              Math.Max(1, height \ 2 - stroke)),
                                If(shaded, HexFogView.Shade(stripColor), stripColor))
        Next
    End Sub

    Private Sub DrawIndividual(batch As DrawingBatch,
                               member As IndividualPlacement,
                               animation As UnitAnimationClass,
                               idleSeconds As Double,
                               selectedUnitId As Integer,
                               targetHex As Point?)
        ' A dying figure draws only its blood spatter, and its DrawnSpriteId is left
        ' unchanged.
        If member.BloodProgress.HasValue Then
            CombatEffects.DrawBloodSpatter(batch, member.Bounds, member.Id, member.BloodProgress.Value, UnitArt.IsMachine(member.SpriteSetId))
            Return
        End If

        Dim pose = UnitSpriteAnimation.Idle
        Dim facesLeft = member.Unit.FacesLeft
        ' Movement takes precedence over firing. A firing pose counts if the animation reports
        ' it for the figure's own id or for its mount id.
        If member.Unit.IsMoving Then
            pose = UnitSpriteAnimation.Movement
        ElseIf animation IsNot Nothing AndAlso
               (animation.TryGetFiringPose(member.Unit.Id, member.Id, facesLeft) OrElse
                (member.MountId.HasValue AndAlso animation.TryGetFiringPose(member.Unit.Id, member.MountId.Value, facesLeft))) Then
            pose = UnitSpriteAnimation.Attack
        End If

        ' The frame count is read from the first frame of the chosen pose's sprite.
        Dim frameCount = animationFrameCount(UnitArt.GetSpriteId(member.SpriteSetId, pose, 0), 4)
        Dim frame As Integer
        Select Case pose
            Case UnitSpriteAnimation.Movement
                ' IsMoving is set only by PlaceUnits when the animation supplied a movement
                ' centre, so animation is not Nothing on the Move and Attack branches.
                frame = animation.MovementFrame(frameCount)
            Case UnitSpriteAnimation.Attack
                frame = animation.AttackFrame(frameCount)
            Case Else
                frame = UnitAnimationClass.IdleFrame(idleSeconds, frameCount)
        End Select
        Dim spriteId = UnitArt.GetFacingSpriteId(member.SpriteSetId, pose, frame, facesLeft)
        ' Stored so hit testing, plant obstruction and the selection outline use the very
        ' frame drawn.
        member.DrawnSpriteId = spriteId
        ' The target outline is drawn under the sprite, only for other players' units on the
        ' hovered attack cell and not for the selected unit.
        If member.Unit.Id <> selectedUnitId AndAlso targetHex.HasValue AndAlso
           member.Unit.Cell = targetHex.Value AndAlso member.Unit.PlayerId <> data.CurrentPlayerId Then
            batch.DrawSpriteOutline(spriteId, member.Bounds, TargetColor)
        End If
        batch.DrawSprite(spriteId, member.Bounds)
        ' The passenger uses the idle pose with at least one frame, facing the same way as the
        ' ship.
        If member.Unit.DeckPassenger.HasValue Then
            Dim passengerSpriteSetId = member.Unit.DeckPassenger.Value
            member.DeckBounds = UnitArt.DeckPassengerBounds(member.Bounds, member.SpriteSetId, facesLeft)
            Dim passengerFrames = Math.Max(1, animationFrameCount(UnitArt.GetSpriteId(passengerSpriteSetId, UnitSpriteAnimation.Idle, 0), 4))
            member.DeckSpriteId = UnitArt.GetFacingSpriteId(passengerSpriteSetId, UnitSpriteAnimation.Idle,
                                                             UnitAnimationClass.IdleFrame(idleSeconds, passengerFrames), facesLeft)
            batch.DrawSprite(member.DeckSpriteId, member.DeckBounds)
        End If
        If DayCycle.IsNight(data.Phase) Then DaylightArt.DrawAnimalEye(batch, member.Bounds, member.SpriteSetId, pose, frame, facesLeft)
    End Sub

    Private Sub DrawOrderPreview(batch As DrawingBatch,
                                 viewport As Rectangle,
                                 camera As Point,
                                 geometry As HexTileGeometry,
                                 stacks As Dictionary(Of Point, List(Of UnitPlacement)),
                                 order As UnitOrderClass,
                                 preview As PlayerOrderPreview)
        ' Draws nothing unless the preview asks for a map arrow and the ordering unit exists.
        If Not preview.ShowMapArrow Then Return
        Dim unit = data.GetUnit(order.UnitId)
        If unit Is Nothing Then Return
        Dim origin = Project(Projection.Center(unit.Position), viewport, camera, geometry)
        If order.Kind = OrderKind.Attack Then
            Dim targetStack As List(Of UnitPlacement) = Nothing
            Dim targetBounds As Rectangle
            If stacks.TryGetValue(order.Destination, targetStack) Then
                For Each target In targetStack
                    ' Only other players' units with placed sprites count. If none qualify, no
                    ' attack arrow is drawn at all.
                    If target.PlayerId = data.CurrentPlayerId OrElse target.SpriteBounds.IsEmpty Then Continue For
                    targetBounds = If(targetBounds.IsEmpty, target.SpriteBounds, Rectangle.Union(targetBounds, target.SpriteBounds))
                Next
                If Not targetBounds.IsEmpty Then
                    OrderPreviewOverlay.DrawAttack(batch, viewport, origin, targetBounds, preview)
                    Return
                End If
            End If
        ElseIf preview.Path.Count > 1 Then
            Dim source = Project(Projection.Center(preview.Path(0)), viewport, camera, geometry)
            For index = 1 To preview.Path.Count - 1
                Dim nextPoint = Project(Projection.Center(preview.Path(index)), viewport, camera, geometry)
                If index = preview.Path.Count - 1 Then
                    OrderPreviewOverlay.DrawMove(batch, viewport, source, nextPoint, preview)
                Else
                    MapOverlayStroke.DrawLine(batch, viewport, source, nextPoint, 4, MarkerBackground)
                    MapOverlayStroke.DrawLine(batch, viewport, source, nextPoint, 2,
                                              If(preview.Succeeded, OrderPreviewOverlay.MoveColor, OrderPreviewOverlay.BlockedColor))
                End If
                source = nextPoint
            Next
            Return
        Else
            Dim destination = Project(Projection.Center(order.Destination), viewport, camera, geometry)
            OrderPreviewOverlay.DrawMove(batch, viewport, origin, destination, preview)
        End If
    End Sub

    Private Shared Function CenterOf(bounds As Rectangle) As Point
        Return New Point(bounds.Left + bounds.Width \ 2, bounds.Top + bounds.Height \ 2)
    End Function

    ''' <summary>
    ''' Each visible hex is drawn in layers: base ground, sand, sea bed or blend; sea fades;
    ''' grass patches; banks; water; routes; rocky edges; sea shore edges; and cliff grass.
    ''' Wildlife for the hex is queued, and fog goes on last. Unknown hexes are skipped
    ''' entirely.
    ''' </summary>
    Private Sub DrawGround(batch As DrawingBatch,
                           viewport As Rectangle,
                           camera As Point,
                           geometry As HexTileGeometry,
                           idleSeconds As Double)
        uncertainUnitTiles.Clear()
        wildlife.Clear()
        Dim verticalMargin = geometry.ScalePixels(88) + 1
        ' The vertical margin widens the row range so tiles lifted by elevation, or whose cap
        ' reaches into view, are not cut off.
        Dim firstRow = Math.Max(0, (camera.Y - geometry.CapHeight - verticalMargin) \ geometry.RowStep)
        Dim lastRow = Math.Min(preparedMap.Height - 1,
                               (camera.Y + viewport.Height - 1 + verticalMargin) \ geometry.RowStep)
        ' Maps a 3.2-second cycle onto phases 0 to 63; 1.6 seconds gives 32.
        batch.WaterPhase = CInt(Math.Floor((idleSeconds Mod 3.2) * 64 / 3.2))

        For row = firstRow To lastRow
            Dim offset = PlayerMapView.RowOffset(row, geometry)
            Dim firstColumn = Math.Max(0, (camera.X - offset) \ geometry.Size)
            Dim lastColumn = Math.Min(preparedMap.Width - 1, (camera.X + viewport.Width - 1 - offset) \ geometry.Size)
            Dim rowTop = viewport.Y + row * geometry.RowStep - camera.Y
            For column = firstColumn To lastColumn
                Dim left = viewport.X + column * geometry.Size + offset - camera.X
                Dim lift = Projection.CenterLift(column, row, geometry)
                Dim tile = New Rectangle(left, rowTop - lift, geometry.Size, geometry.Size)
                Dim visibility = preparedMap.GetHexVisibility(column, row)
                If visibility = PlayerHexVisibility.Unexplored Then Continue For
                ' Visible tiles are recorded with their screen rectangle for the fog unit
                ' markers drawn after the landscape.
                If visibility = PlayerHexVisibility.UnitsVisible Then uncertainUnitTiles.Add(New TilePlacement(column, row, tile))

                Dim cellTerrain = preparedMap.TerrainAt(column, row)
                Dim groundId = TerrainArt.TileSprite(geometry.Level, TerrainKind.Plains)
                If hasRelief Then groundId = TerrainArt.PrismGroundSprite(geometry.Level, preparedMap.GroundElevationAt(column, row).Value)
                ' Low dirt bordering sea is treated as beach, as sand is.
                Dim beach = cellTerrain = TerrainKind.Beach OrElse (cellTerrain = TerrainKind.Road AndAlso beachEdges(column, row) <> 0)
                Dim baseId = If(beach, TerrainArt.TileSprite(geometry.Level, TerrainKind.Beach),
                                If(cellTerrain = TerrainKind.Sea, TerrainArt.TileSprite(geometry.Level, cellTerrain), groundId))
                ' A blend sprite replaces the base where beach meets ordinary land. Mud then
                ' swaps whichever base was chosen for its crushed variant.
                If sandGrassEdges(column, row) <> 0 Then baseId = TerrainArt.BeachBlendSprite(geometry.Level, groundId, beach, sandGrassEdges(column, row))
                If cellTerrain = TerrainKind.CrushedForest Then baseId = TerrainArt.CrushedGroundSprite(baseId)
                Dim waterId As Integer? = Nothing
                If cellTerrain = TerrainKind.Sea OrElse (beach AndAlso beachEdges(column, row) <> 0) Then waterId = TerrainArt.WaterSprite(beachEdges(column, row))
                Dim shape = Projection.PrismAt(column, row)
                ' Sea cells replace the base with their prepared bed sprite after the water
                ' sprite is picked.
                If cellTerrain = TerrainKind.Sea Then baseId = seaPaint(column, row).Bed
                batch.DrawPrismSprite(baseId, tile, shape)
                If cellTerrain = TerrainKind.Sea Then
                    With seaPaint(column, row)
                        If .FirstFade <> 0 Then batch.DrawSprite(.FirstFade, tile)
                        If .SecondFade <> 0 Then batch.DrawSprite(.SecondFade, tile)
                    End With
                End If
                ' Patches avoid blend edges if any exist, otherwise sea-facing edges:
                ' beachEdges 3 (edges 0 and 1) leaves 63 And Not 3 = 60.
                Dim grassAvoidance = If(sandGrassEdges(column, row) <> 0, sandGrassEdges(column, row), 63 And (Not beachEdges(column, row)))
                Dim patchId = TerrainArt.GrassPatchSprite(If(beach, TerrainKind.Beach, cellTerrain), column, row,
                                                          preparedMap.LandscapeSeed, grassAvoidance)
                If patchId >= 0 Then batch.DrawPrismSprite(patchId, tile, shape)
                ' A bank uses the shore code of the sea neighbour's opposite edge, which is
                ' the same code the rocky edge on that sea hex uses, so both halves of the
                ' coast pick the same variant.
                If bankEdges(column, row) <> 0 Then
                    For edge = 0 To 5
                        If (bankEdges(column, row) And (1 << edge)) <> 0 Then
                            Dim neighbor = TerrainArt.NeighborAcrossEdge(column, row, edge)
                            Dim neighborEdge = (edge + 3) Mod 6
                            batch.DrawPrismSprite(TerrainArt.FirstShoreBank + ShoreCode(neighbor.X, neighbor.Y, neighborEdge), tile, shape)
                        End If
                    Next
                End If
                If waterId.HasValue Then batch.DrawPrismSprite(waterId.Value, tile, shape)
                If routeArt(column, row) <> 0 Then batch.DrawPrismSprite(routeArt(column, row), tile, shape)
                Dim rocks = rockyEdges(column, row)
                If rocks <> 0 Then
                    For edge = 0 To 5
                        If (rocks And (1 << edge)) <> 0 Then
                            batch.DrawSprite(TerrainArt.FirstShoreRocks + ShoreCode(column, row, edge), tile)
                        End If
                    Next
                End If
                If cellTerrain = TerrainKind.Sea AndAlso seaPaint(column, row).ShoreEdges <> 0 Then
                    For edge = 0 To 5
                        If (seaPaint(column, row).ShoreEdges And (1 << edge)) <> 0 Then
                            batch.DrawSprite(TerrainArt.FirstCoastWash + ShoreCode(column, row, edge), tile)
                        End If
                    Next
                End If
                ' Cliff grass is skipped on building hexes.
                If (crestEdges(column, row) Or toeEdges(column, row)) <> 0 AndAlso
                   Not buildings.ContainsKey(New Point(column, row)) Then
                    DrawCliffGrass(batch, column, row, tile, geometry, shape)
                End If
                ' Wildlife appears only on Visible or better hexes and only in daytime.
                If visibility >= PlayerHexVisibility.UnitsVisible AndAlso Not DayCycle.IsNight(data.Phase) Then _
                    PlaceWildlife(column, row, cellTerrain, tile, geometry, idleSeconds)
                fog.DrawHex(batch, geometry, tile, column, row, shape, DaylightArt.Tint(data.Phase))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds a route sprite id from six-bit edge masks. It returns 0 for sea without a river
    ''' mouth, a mouth sprite for rivers with a single channel into the sea, and otherwise a
    ''' dirt-road or route sprite from river links and road links filtered by roadMask.
    ''' </summary>
    Friend Shared Function RouteArtwork(column As Integer, row As Integer, kind As TerrainKind,
                                        width As Integer, height As Integer,
                                        terrainAt As Func(Of Integer, Integer, TerrainKind),
                                        Optional roadMask As Integer = 63) As Integer
        Dim riverMask = 0
        Dim roadLinks = 0
        Dim mouthMask = 0
        For edge = 0 To 5
            Dim neighborCell = TerrainArt.NeighborAcrossEdge(column, row, edge)
            If neighborCell.X < 0 OrElse neighborCell.X >= width OrElse
               neighborCell.Y < 0 OrElse neighborCell.Y >= height Then Continue For
            Dim neighbor = terrainAt(neighborCell.X, neighborCell.Y)
            ' River links are recorded only when this cell is itself a channel.
            If TerrainArt.RiverChannel(neighbor) Then
                If TerrainArt.RiverChannel(kind) Then riverMask = riverMask Or (1 << edge)
                ' A sea edge is a mouth when the river next to it reports this sea cell,
                ' through the opposite edge, as its mouth.
                If kind = TerrainKind.Sea AndAlso neighbor = TerrainKind.River AndAlso
                   MouthEdge(neighborCell, width, height, terrainAt) = (edge + 3) Mod 6 Then _
                    mouthMask = mouthMask Or (1 << edge)
            End If
            ' Rivers collect no road links; only non-river cells connect to roads and bridges.
            If kind = TerrainKind.River Then Continue For
            If TerrainArt.CarriesRoad(neighbor) OrElse neighbor = TerrainKind.Bridge Then _
                roadLinks = roadLinks Or (1 << edge)
        Next

        ' A sea cell with a mouth on edge 2 gets mouthMask 4 added to its base number.
        If kind = TerrainKind.Sea Then Return If(mouthMask = 0, 0, TerrainArt.FirstMouthPlume + mouthMask)
        If kind = TerrainKind.River Then
            Dim mouth = MouthEdge(New Point(column, row), width, height, terrainAt)
            ' Every river mask is below 64, so mouth × 64 + riverMask gives a distinct number
            ' for each mouth and mask pair.
            If mouth >= 0 Then Return TerrainArt.FirstEstuary + mouth * 64 + riverMask
        End If
        If kind = TerrainKind.Road Then Return TerrainArt.DirtRoadSprite(roadLinks And roadMask, column, row)
        Return TerrainArt.RouteSprite(kind, riverMask, roadLinks And roadMask)
    End Function

    ''' <summary>
    ''' Returns −1 unless exactly one neighbour is a channel and at least one is sea. It then
    ''' picks the sea edge most nearly opposite the channel; with the channel on edge 1 and sea
    ''' on edges 3 and 4, offset 3 gives edge 4.
    ''' </summary>
    Private Shared Function MouthEdge(cell As Point, width As Integer, height As Integer,
                                      terrainAt As Func(Of Integer, Integer, TerrainKind)) As Integer
        Dim channel = -1
        Dim ocean = 0
        For edge = 0 To 5
            Dim neighbor = TerrainArt.NeighborAcrossEdge(cell.X, cell.Y, edge)
            If neighbor.X < 0 OrElse neighbor.Y < 0 OrElse neighbor.X >= width OrElse neighbor.Y >= height Then Continue For
            Dim kind = terrainAt(neighbor.X, neighbor.Y)
            If TerrainArt.RiverChannel(kind) Then
                If channel >= 0 Then Return -1
                channel = edge
            ElseIf kind = TerrainKind.Sea Then
                ocean = ocean Or (1 << edge)
            End If
        Next
        If channel < 0 OrElse ocean = 0 Then Return -1
        Dim preferredOffsets = {3, 2, 4, 1, 5}
        For Each offset In preferredOffsets
            Dim candidate = (channel + offset) Mod 6
            If (ocean And (1 << candidate)) <> 0 Then Return candidate
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Precomputes every per-hex mask and sprite table in one pass over the map, then a second
    ''' pass adds sand-grass blends, which need beachEdges complete for neighbours too. Hexes
    ''' without elevation keep zero in all tables.
    ''' </summary>
    Private Sub PrepareCoast()
        ReDim routeArt(preparedMap.Width - 1, preparedMap.Height - 1)
        ReDim rockyEdges(preparedMap.Width - 1, preparedMap.Height - 1)
        ReDim bankEdges(preparedMap.Width - 1, preparedMap.Height - 1)
        ReDim crestEdges(preparedMap.Width - 1, preparedMap.Height - 1)
        ReDim toeEdges(preparedMap.Width - 1, preparedMap.Height - 1)
        ReDim seaPaint(preparedMap.Width - 1, preparedMap.Height - 1)
        hasRelief = False
        ReDim sandGrassEdges(preparedMap.Width - 1, preparedMap.Height - 1)
        ReDim beachEdges(preparedMap.Width - 1, preparedMap.Height - 1)
        For row = 0 To preparedMap.Height - 1
            For column = 0 To preparedMap.Width - 1
                Dim elevation = preparedMap.GroundElevationAt(column, row)
                If Not elevation.HasValue Then Continue For
                Dim cellTerrain = preparedMap.TerrainAt(column, row)
                If cellTerrain = TerrainKind.Sea Then seaPaint(column, row) = PrepareSeaPaint(column, row)
                If cellTerrain <> TerrainKind.Sea AndAlso cellTerrain <> TerrainKind.Beach Then
                    For edge = 0 To 5
                        If preparedMap.EdgeAt(column, row, edge) <> TerrainEdgeKind.Cliff Then Continue For
                        Dim neighbor = TerrainArt.NeighborAcrossEdge(column, row, edge)
                        ' An edge counts as crest when this hex is higher than its neighbour.
                        ' A neighbour without elevation counts as 0, and equal height counts
                        ' as toe.
                        If elevation.Value > preparedMap.GroundElevationAt(neighbor.X, neighbor.Y).GetValueOrDefault() Then
                            crestEdges(column, row) = crestEdges(column, row) Or CByte(1 << edge)
                        Else
                            toeEdges(column, row) = toeEdges(column, row) Or CByte(1 << edge)
                        End If
                    Next
                End If
                ' Banks arise only on elevation-1 ground, farm, mud or dirt facing sea. Each
                ' one also marks the matching opposite edge of the sea hex as rocky.
                If elevation.Value = 1 AndAlso
                   (cellTerrain = TerrainKind.Plains OrElse cellTerrain = TerrainKind.Forest OrElse
                    cellTerrain = TerrainKind.CrushedForest OrElse cellTerrain = TerrainKind.Road) Then
                    For edge = 0 To 5
                        Dim neighbor = TerrainArt.NeighborAcrossEdge(column, row, edge)
                        If neighbor.X >= 0 AndAlso neighbor.Y >= 0 AndAlso
                           neighbor.X < preparedMap.Width AndAlso neighbor.Y < preparedMap.Height AndAlso
                           preparedMap.TerrainAt(neighbor.X, neighbor.Y) = TerrainKind.Sea Then
                            bankEdges(column, row) = CByte(bankEdges(column, row) Or (1 << edge))
                            rockyEdges(neighbor.X, neighbor.Y) = CByte(rockyEdges(neighbor.X, neighbor.Y) Or (1 << ((edge + 3) Mod 6)))
                        End If
                    Next
                End If
                ' Route art goes to sea and to terrain kinds from River onward in the enum
                ' order.
                If cellTerrain >= TerrainKind.River OrElse cellTerrain = TerrainKind.Sea Then
                    routeArt(column, row) = RouteArtwork(column, row, cellTerrain, preparedMap.Width, preparedMap.Height,
                                                         AddressOf preparedMap.TerrainAt, preparedMap.RoadMask(column, row))
                End If
                If cellTerrain = TerrainKind.Beach OrElse (cellTerrain = TerrainKind.Road AndAlso elevation.Value = 0) Then
                    For edge = 0 To 5
                        Dim neighbor = TerrainArt.NeighborAcrossEdge(column, row, edge)
                        If neighbor.X >= 0 AndAlso neighbor.X < preparedMap.Width AndAlso
                           neighbor.Y >= 0 AndAlso neighbor.Y < preparedMap.Height AndAlso
                           preparedMap.TerrainAt(neighbor.X, neighbor.Y) = TerrainKind.Sea Then _
                            beachEdges(column, row) = beachEdges(column, row) Or (1 << edge)
                    Next
                End If
                hasRelief = hasRelief OrElse elevation.Value <> 0
            Next
        Next
        ' Only beach cells take part. A blend edge is added where a beach meets ground, farm,
        ' mud or dirt that is not itself a beach, and it is mirrored onto that neighbour.
        For row = 0 To preparedMap.Height - 1
            For column = 0 To preparedMap.Width - 1
                If preparedMap.TerrainAt(column, row) <> TerrainKind.Beach AndAlso beachEdges(column, row) = 0 Then Continue For
                For edge = 0 To 5
                    Dim neighbor = TerrainArt.NeighborAcrossEdge(column, row, edge)
                    If neighbor.X < 0 OrElse neighbor.X >= preparedMap.Width OrElse
                       neighbor.Y < 0 OrElse neighbor.Y >= preparedMap.Height Then Continue For
                    Select Case preparedMap.TerrainAt(neighbor.X, neighbor.Y)
                        Case TerrainKind.Plains, TerrainKind.Forest, TerrainKind.CrushedForest, TerrainKind.Road
                        Case Else
                            Continue For
                    End Select
                    If beachEdges(neighbor.X, neighbor.Y) <> 0 Then Continue For
                    sandGrassEdges(column, row) = sandGrassEdges(column, row) Or (1 << edge)
                    sandGrassEdges(neighbor.X, neighbor.Y) = sandGrassEdges(neighbor.X, neighbor.Y) Or (1 << ((edge + 3) Mod 6))
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Converts every plant on known hexes into level-0 world coordinates, raised by the
    ''' projection's lift at its spot. Plants on fogged hexes are marked remembered. The result
    ''' is sorted by Y and then X for DrawLandscape.
    ''' </summary>
    Private Function PrepareWorldPlants(map As PlayerMapView) As (Placement As PlantPlacement, Remembered As Boolean)()
        Dim geometry As New HexTileGeometry(0)
        Dim plants As New List(Of (Placement As PlantPlacement, Remembered As Boolean))
        For row = 0 To map.Height - 1
            Dim rowY = row * geometry.RowStep
            Dim rowOffset = PlayerMapView.RowOffset(row, geometry)
            For column = 0 To map.Width - 1
                Dim visibility = map.GetHexVisibility(column, row)
                If visibility = PlayerHexVisibility.Unexplored Then Continue For
                Dim tileX = column * geometry.Size + rowOffset
                For index = 0 To map.PlantCountAt(column, row) - 1
                    Dim plant = map.PlantAt(column, row, index)
                    Dim unliftedY = rowY + plant.Position.Y
                    Dim floatingPosition = New Point(
                        tileX + plant.Position.X,
                        unliftedY - CInt(Math.Round(Projection.LiftAt(column, row, plant.Position.X, plant.Position.Y))))
                    plants.Add((New PlantPlacement(floatingPosition, plant.Kind, plant.Phase),
                                visibility = PlayerHexVisibility.Explored))
                Next
            Next
        Next
        plants.Sort(Function(first, second) ComparePlants(first.Placement, second.Placement))
        Return plants.ToArray()
    End Function

    Private Shared Function ComparePlants(first As PlantPlacement, second As PlantPlacement) As Integer
        Dim result = first.Position.Y.CompareTo(second.Position.Y)
        If result = 0 Then result = first.Position.X.CompareTo(second.Position.X)
        Return result
    End Function

    ''' <summary>
    ''' Merges plants and actors in one sweep ordered by foot Y, so each plant draws after every
    ''' actor at or above its foot. A plant that overlaps recently drawn actors is drawn through
    ''' DrawObstructingPlant with those actors' sprites.
    ''' </summary>
    Private Sub DrawLandscape(batch As DrawingBatch,
                              viewport As Rectangle,
                              camera As Point,
                              geometry As HexTileGeometry,
                              treeCycle As Double?,
                              animation As UnitAnimationClass,
                              idleSeconds As Double,
                              individuals As List(Of IndividualPlacement),
                              selectedUnitId As Integer,
                              targetHex As Point?)
        Dim plantExtent = geometry.ScalePixels(TerrainArt.PlantHeight(PlantKind.Tree))
        Dim plantSprites(2) As Integer
        For index = 0 To plantSprites.Length - 1
            ' Holds each plant kind's animation frame count, indexed by kind.
            plantSprites(index) = animationFrameCount(TerrainArt.PlantSprite(CType(index, PlantKind), 0), 4)
        Next
        Dim actors = MakeActors(individuals, viewport, camera, geometry)
        Dim place = New Point(camera.X - viewport.X, camera.Y - viewport.Y)
        Dim nextActor = 0
        ' Turns the camera's screen Y into level-0 world units; with Size 64, camera Y 500
        ' becomes 1000.
        Dim visibleTop = camera.Y * 128 \ geometry.Size
        For plantIndex = FirstPlantAtOrBelow(visibleTop) To worldPlants.Length - 1
            Dim entry = worldPlants(plantIndex)
            Dim plant = entry.Placement
            Dim projected = Project(plant.Position, viewport, camera, geometry)
            ' Plants are sorted by Y, so once a plant's foot is more than the tallest plant
            ' height below the viewport, no later plant can show.
            If projected.Y - plantExtent >= viewport.Bottom Then Exit For
            Dim width = geometry.ScalePixels(TerrainArt.PlantWidth(plant.Kind))
            Dim height = geometry.ScalePixels(TerrainArt.PlantHeight(plant.Kind))
            Dim bounds = New Rectangle(projected.X - width \ 2, projected.Y - height, width, height)
            If Not viewport.IntersectsWith(bounds) Then Continue For
            Do While nextActor < actors.Count AndAlso actors(nextActor).Depth <= projected.Y
                DrawActor(batch, actors(nextActor), place, animation, idleSeconds, selectedUnitId, targetHex)
                nextActor += 1
            Loop
            Dim frame = 0
            If treeCycle.HasValue Then _
                frame = CInt(Math.Floor(((treeCycle.Value + plant.Phase / 256.0) Mod 1) * plantSprites(plant.Kind)))
            Dim spriteId = If(entry.Remembered, TerrainArt.RememberedPlantSprite(plant.Kind, frame),
                              TerrainArt.PlantSprite(plant.Kind, frame))
            Dim obstacles As List(Of SpritePlacement) = Nothing
            ' Drawn actors are scanned newest first, stopping once one lies more than 50
            ' scaled pixels above the plant's top. Wildlife and dying figures are ignored.
            For actorIndex = nextActor - 1 To 0 Step -1
                Dim obstacle = actors(actorIndex)
                If obstacle.IsWildlife Then Continue For
                If obstacle.Depth + geometry.ScalePixels(50) < bounds.Top Then Exit For
                If Not obstacle.Bounds.IntersectsWith(bounds) OrElse
                   (obstacle.Member IsNot Nothing AndAlso obstacle.Member.BloodProgress.HasValue) Then Continue For
                If obstacles Is Nothing Then obstacles = New List(Of SpritePlacement)
                If obstacle.Member Is Nothing Then
                    obstacles.Add(New SpritePlacement(obstacle.Layer, obstacle.Bounds, Nothing))
                Else
                    obstacles.Add(New SpritePlacement(obstacle.Member.DrawnSpriteId, obstacle.Bounds, obstacle.Member.ClipBounds))
                    If Not obstacle.Member.DeckBounds.IsEmpty Then
                        obstacles.Add(New SpritePlacement(obstacle.Member.DeckSpriteId, obstacle.Member.DeckBounds, obstacle.Member.ClipBounds))
                    End If
                End If
            Next
            If obstacles Is Nothing Then
                batch.DrawSprite(spriteId, bounds)
            Else
                batch.DrawObstructingPlant(spriteId, bounds, obstacles)
            End If
        Next
        For index = nextActor To actors.Count - 1
            DrawActor(batch, actors(index), place, animation, idleSeconds, selectedUnitId, targetHex)
        Next
    End Sub

    ''' <summary>
    ''' Lower-bound binary search for the first plant whose Y is at least worldY. It returns the
    ''' array length when every plant lies above.
    ''' </summary>
    Private Function FirstPlantAtOrBelow(worldY As Integer) As Integer
        Dim low = 0
        Dim high = worldPlants.Length
        Do While low < high
            Dim middle = low + (high - low) \ 2
            If worldPlants(middle).Placement.Position.Y < worldY Then low = middle + 1 Else high = middle
        Loop
        Return low
    End Function

    Private Function PlaceUnits(viewport As Rectangle,
                                camera As Point,
                                geometry As HexTileGeometry,
                                animation As UnitAnimationClass,
                                stacks As Dictionary(Of Point, List(Of UnitPlacement))) As List(Of UnitPlacement)
        Dim placements As New List(Of UnitPlacement)(data.Units.Count)
        For Each unit In data.Units
            Dim placement As New UnitPlacement(unit)
            Dim hasBlood = False
            ' Destroyed figures stay in Individuals as invisible placeholders unless they are
            ' still bleeding, so they keep their formation slot.
            For Each individual In unit.Figures
                Dim blood As Double? = Nothing
                If individual.IsDestroyed AndAlso animation IsNot Nothing Then blood = animation.BloodSpatterProgress(unit.Id, individual.Id)
                hasBlood = hasBlood OrElse blood.HasValue
                placement.Individuals.Add(New IndividualPlacement(placement, individual.Id, individual.SpriteSetId,
                                                                  Not individual.IsDestroyed OrElse blood.HasValue,
                                                                  blood, individual.MountId))
            Next
            ' A unit is kept while it has living figures or any figure still showing blood.
            If placement.IndividualCount > 0 OrElse hasBlood Then placements.Add(placement)
        Next
        ' Sorting by id keeps stack order stable between frames, and with it formation
        ' positions and badge order.
        placements.Sort(Function(first, second) first.Id.CompareTo(second.Id))

        For Each unit In placements
            If Not unit.Flies AndAlso LORDETRA.Terrain.TerrainArt.IsRiver(preparedMap.TerrainAt(unit.Cell.X, unit.Cell.Y)) Then unit.Immersion = 1
            Dim movementCenter As PointF
            ' A moving unit gets its own one-unit formation at the animated centre and joins
            ' no stack. DrawMarkers gives it badges separately, beside its sprites.
            If animation IsNot Nothing AndAlso animation.TryGetMovementCenter(unit.Id, movementCenter) Then
                If Not unit.Flies Then unit.Immersion = animation.Immersion(preparedMap)
                unit.IsMoving = True
                PlaceFormation(New UnitPlacement() {unit}, movementCenter, viewport, camera, geometry)
            Else
                Dim stack As List(Of UnitPlacement) = Nothing
                If Not stacks.TryGetValue(unit.Cell, stack) Then
                    stack = New List(Of UnitPlacement)
                    stacks.Add(unit.Cell, stack)
                End If
                stack.Add(unit)
            End If
        Next
        ' A stack on a building hex is garrisoned in the building box; any other stack forms
        ' up around the hex centre.
        For Each stack In stacks.Values
            Dim location = stack(0).Cell
            Dim flag As VictoryFlagView = Nothing
            If buildings.TryGetValue(location, flag) Then
                PlaceGarrison(stack, BaseBounds(location, viewport, camera, geometry), flag.Site)
            Else
                PlaceFormation(stack, HexCenter(location), viewport, camera, geometry)
            End If
        Next
        Return placements
    End Function

    ''' <summary>
    ''' Spreads the members of all stacked units into rows, taking each unit's first figure
    ''' before any second figure. Rows hold 3 when there are up to 6 members and 4 above that.
    ''' Positions are computed in level-0 world units relative to center and then lifted and
    ''' projected to the screen.
    ''' </summary>
    Private Sub PlaceFormation(stack As IReadOnlyList(Of UnitPlacement),
                               center As PointF,
                               viewport As Rectangle,
                               camera As Point,
                               geometry As HexTileGeometry)
        Dim totalMembers = 0
        Dim maxMembers = 0
        For Each unit In stack
            totalMembers += unit.Individuals.Count
            maxMembers = Math.Max(maxMembers, unit.Individuals.Count)
        Next
        ' Example with 8 members: 4 columns and 2 rows, row spacing min(32, 64) = 32, so
        ' formationY is −1 for the front row and 31 for the back.
        Dim columns = Math.Min(totalMembers, If(totalMembers <= 6, 3, 4))
        Dim rows = (totalMembers + columns - 1) \ columns
        Dim rowSpacing = Math.Min(MaximumMemberRowSpacing, MaximumFormationDepth / Math.Max(1, rows - 1))
        Dim width = geometry.ScalePixels(48)
        Dim height = geometry.ScalePixels(48)
        Dim geometry0 As New HexTileGeometry(0)
        Dim rank = 0
        For column = 0 To maxMembers - 1
            For Each unit In stack
                If column >= unit.Individuals.Count Then Continue For
                Dim member = unit.Individuals(column)
                If Not member.IsVisible Then
                    ' Invisible members still use up a rank, so survivors keep the places they
                    ' held.
                    rank += 1 : Continue For
                End If
                Dim depth = rank \ columns
                ' The per-row count comes from totalMembers, which includes invisible members.
                Dim visibleForDepth = Math.Min(columns, totalMembers - depth * columns)
                Dim formationY = 15 + (depth - (rows - 1) / 2.0) * rowSpacing
                ' Column spacing is capped by the hex's width at this row's height, less a
                ' 6-unit margin each side, so wide rows stay inside the hex.
                Dim inset = geometry0.HorizontalInset(geometry0.HalfSize + CInt(formationY))
                Dim availableWidth As Double = geometry0.Size - 2 * (inset + 6)
                Dim columnSpacing = Math.Min(If(columns = 4, 28, MemberColumnSpacing), availableWidth / Math.Max(1, visibleForDepth - 1))
                Dim memberX = (rank Mod columns - (visibleForDepth - 1) / 2.0) * columnSpacing
                Dim worldX = geometry0.HalfSize + memberX
                Dim worldYBase = geometry0.HalfSize + formationY
                ' A moving unit samples lift at its world position, while a stationary one
                ' samples it within its own cell.
                Dim lift = If(unit.IsMoving, Projection.LiftAtWorldPoint(center.X + memberX, center.Y + formationY), Projection.LiftAt(unit.Cell.X, unit.Cell.Y, worldX, worldYBase))
                Dim feet = Project(New PointF(CSng(center.X + memberX), CSng(center.Y + formationY - lift)), viewport, camera, geometry)
                ' Naval sprite sets and the two listed sets are drawn at double size, and only
                ' naval sets are pushed down a sixth.
                Dim isNaval = UnitArt.IsNaval(member.SpriteSetId) OrElse member.SpriteSetId = 11 OrElse member.SpriteSetId = 16
                Dim boundsWidth = If(isNaval, width * 2, width)
                Dim boundsHeight = If(isNaval, height * 2, height)
                member.Bounds = New Rectangle(feet.X - boundsWidth \ 2, feet.Y - boundsHeight, boundsWidth, boundsHeight)
                If UnitArt.IsNaval(member.SpriteSetId) Then member.Bounds.Offset(0, boundsHeight \ 6)
                ' Immersion sinks the figure and clips it at the feet line. At height 48 and
                ' immersion 1 it sinks 21 pixels and the lower part is hidden.
                If unit.Immersion > 0 Then
                    Dim sink = CInt(Math.Round(boundsHeight * 0.43 * unit.Immersion))
                    member.Bounds.Offset(0, sink)
                    member.ClipBounds = Rectangle.FromLTRB(member.Bounds.Left, member.Bounds.Top, member.Bounds.Right, feet.Y)
                End If
                If Not member.BloodProgress.HasValue Then
                    unit.SpriteBounds = If(unit.SpriteBounds.IsEmpty, member.Bounds, Rectangle.Union(unit.SpriteBounds, member.Bounds))
                End If
                rank += 1
            Next
        Next
    End Sub

    ''' <summary>
    ''' Scales world units by Size/128 and shifts by viewport minus camera; with Size 64, world
    ''' point (256, 128) lands at (128, 64) plus that shift.
    ''' </summary>
    Private Shared Function Project(world As PointF, viewport As Rectangle, camera As Point, geometry As HexTileGeometry) As Point
        Dim scale = geometry.Size / 128.0
        Return New Point(CInt(Math.Round(world.X * scale)) + viewport.X - camera.X,
                         CInt(Math.Round(world.Y * scale)) + viewport.Y - camera.Y)
    End Function

    Private Sub DrawMarkers(batch As DrawingBatch,
                            viewport As Rectangle,
                            camera As Point,
                            geometry As HexTileGeometry,
                            units As List(Of UnitPlacement),
                            stacks As Dictionary(Of Point, List(Of UnitPlacement)),
                            selectedUnitId As Integer)
        For Each stack In stacks
            Dim center = Project(HexCenter(stack.Key), viewport, camera, geometry)
            Dim isBase = buildings.ContainsKey(stack.Key)
            ' Garrison badges start just below the building box rather than below the figures.
            Dim slotTop = If(isBase, BaseBounds(stack.Key, viewport, camera, geometry).Bottom + 1, Integer.MinValue)
            DrawAPBadges(batch, viewport, camera, geometry, stack.Value, center.X, selectedUnitId, slotTop)
        Next
        For Each unit In units
            If unit.IsMoving Then DrawAPBadges(batch, viewport, camera, geometry, New UnitPlacement() {unit}, CenterOf(unit.SpriteBounds).X, selectedUnitId)
        Next
    End Sub

    ''' <summary>
    ''' Lays out one badge per unit with living figures, centred on centerX below the lowest
    ''' sprite, wrapping into rows. Every badge shown is registered as a hit for its unit.
    ''' </summary>
    Private Sub DrawAPBadges(batch As DrawingBatch,
                             viewport As Rectangle,
                             camera As Point,
                             geometry As HexTileGeometry,
                             stack As IReadOnlyList(Of UnitPlacement),
                             centerX As Integer,
                             selectedUnitId As Integer,
                             Optional minimumTop As Integer = Integer.MinValue)
        Dim linked As New List(Of UnitPlacement)(stack.Count)
        Dim top = minimumTop
        Dim maxActionPoints = 0
        For Each unit In stack
            If unit.IndividualCount = 0 Then Continue For
            linked.Add(unit)
            top = Math.Max(top, unit.SpriteBounds.Bottom + 1)
            maxActionPoints = Math.Max(maxActionPoints, unit.ActionPoints)
        Next
        If linked.Count = 0 Then Return

        Dim divisor = Math.Max(0, geometry.Level)
        ' The font halves per level but never drops below 7: 12 at level 0, 7 from level 1 on.
        Dim fontSize = Math.Max(7, 12 >> divisor)
        ' Every badge takes the width of the largest action-point value. Two digits at size 12
        ' give ceil(15.12) + 4 = 20.
        Dim badgeWidth = CInt(Math.Ceiling(maxActionPoints.ToString(Globalization.CultureInfo.InvariantCulture).Length * fontSize * 0.63)) + 4
        Dim stroke = Math.Max(1, 3 >> divisor)
        Dim badgeHeight = CInt(Math.Ceiling(fontSize * 1.15)) + stroke
        ' At Size 64 with 20-pixel badges, 66 \ 22 = 3 badges fit per row; at least two are
        ' allowed per row.
        Dim perRow = Math.Min(linked.Count, Math.Max(2, (geometry.Size + 2) \ (badgeWidth + 2)))
        For index = 0 To linked.Count - 1
            Dim row = index \ perRow
            Dim rowCount = Math.Min(perRow, linked.Count - row * perRow)
            Dim rowX = centerX - (rowCount * (badgeWidth + 2) - 2) \ 2
            Dim bounds = New Rectangle(rowX + (index Mod perRow) * (badgeWidth + 2),
                                       top + row * (badgeHeight + 2), badgeWidth, badgeHeight)
            If Not viewport.IntersectsWith(bounds) Then Continue For
            Dim unit = linked(index)
            Dim screenBounds = bounds
            ' Stored in camera-independent map coordinates, like figure hits.
            screenBounds.Offset(camera.X - viewport.X, camera.Y - viewport.Y)
            pendingUnitHits.Add(New UnitHit(unit.Id, unit.Cell, screenBounds))
            Dim teamColor = unit.RegimeColor
            Dim textColor = If(unit.Id = selectedUnitId, SelectionColor, Color.White)
            batch.FillRectangle(bounds, MarkerBackground)
            batch.FillRectangle(New Rectangle(bounds.X, bounds.Y, bounds.Width, stroke), teamColor)
            batch.DrawText(unit.ActionPoints.ToString(Globalization.CultureInfo.InvariantCulture),
                           New Point(bounds.X + 2, bounds.Y + stroke), "Consolas", fontSize, textColor)
        Next
    End Sub

    ''' <summary>
    ''' Gives four variants per edge, edge × 4 plus two hash bits, so edge 2 yields 8 to 11. It
    ''' depends only on the hex, edge and map seed.
    ''' </summary>
    Private Function ShoreCode(x As Integer, y As Integer, edge As Integer) As Integer
        Return edge * 4 + ((x * 19 Xor y * 43 Xor edge * 7 Xor preparedMap.LandscapeSeed) And 3)
    End Function

    ''' <summary>
    ''' Depth values are negated sea depths. Neighbours off the map or on lakes take the centre
    ''' value, and land that is not a river channel sets a shore bit. Bed uses the minimum
    ''' value, and each level above it up to the maximum yields a mask of edges at or beyond
    ''' that level, plus 64 for the centre. The first level goes to FirstFade and any later one
    ''' overwrites SecondFade.
    ''' </summary>
    Private Function PrepareSeaPaint(x As Integer, y As Integer) As WaterLayers
        Dim center = -preparedMap.SeaDepthAt(x, y)
        Dim neighborDepths(5) As Integer
        Dim shallowest = center
        Dim deepest = center
        Dim shore = 0
        For edge = 0 To 5
            Dim neighbor = TerrainArt.NeighborAcrossEdge(x, y, edge)
            neighborDepths(edge) = center
            If neighbor.X < 0 OrElse neighbor.Y < 0 OrElse
               neighbor.X >= preparedMap.Width OrElse neighbor.Y >= preparedMap.Height Then Continue For
            Select Case preparedMap.TerrainAt(neighbor.X, neighbor.Y)
                Case TerrainKind.Sea
                    neighborDepths(edge) = -preparedMap.SeaDepthAt(neighbor.X, neighbor.Y)
                    shallowest = Math.Min(shallowest, neighborDepths(edge))
                    deepest = Math.Max(deepest, neighborDepths(edge))
                Case TerrainKind.Unknown
                Case Else
                    If Not TerrainArt.RiverChannel(preparedMap.TerrainAt(neighbor.X, neighbor.Y)) Then shore = shore Or (1 << edge)
            End Select
        Next

        Dim result As WaterLayers
        result.Bed = TerrainArt.FirstSeaBed + shallowest
        result.ShoreEdges = shore
        For depth = shallowest + 1 To deepest
            Dim deepEdges = If(center >= depth, 64, 0)
            For edge = 0 To 5
                If neighborDepths(edge) >= depth Then deepEdges = deepEdges Or (1 << edge)
            Next
            Dim layer = TerrainArt.FirstDepthFade + (depth - 1) * 128 + deepEdges
            If depth = shallowest + 1 Then result.FirstFade = layer Else result.SecondFade = layer
        Next
        Return result
    End Function

    ''' <summary>
    ''' Puts two or three grass tufts along each cliff edge of the hex, picked by a hash of
    ''' cell, edge and seed. Each tuft sits partway along the rim edge, pulled slightly toward
    ''' the tile centre, more for toe edges, and is dropped onto the prism surface.
    ''' </summary>
    Private Sub DrawCliffGrass(batch As DrawingBatch,
                               x As Integer,
                               y As Integer,
                               tile As Rectangle,
                               geometry As HexTileGeometry,
                               shape As PrismShape)
        Dim edges = crestEdges(x, y) Or toeEdges(x, y)
        For edge = 0 To 5
            If (edges And (1 << edge)) = 0 Then Continue For
            Dim first = rim(edge)
            Dim second = rim(((edge + 1) Mod 6))
            Dim seed = ((x * 131 Xor y * 773 Xor edge * 97) Xor preparedMap.LandscapeSeed) And 65535
            Dim crest = (crestEdges(x, y) And (1 << edge)) <> 0
            For patch = 0 To 1 + (seed And 1)
                ' Patch 0 with hash bits 3 lands at 0.12 + 0.075 = 0.195 of the way along the
                ' edge, and each further patch adds 0.27.
                Dim distance = 0.12 + ((seed >> (3 * patch)) And 7) * 0.025 + 0.27 * patch
                Dim localX = first.X + (second.X - first.X) * distance
                Dim localY = first.Y + (second.Y - first.Y) * distance
                Dim contactDistance = If(crest, 0.024, 0.052)
                localX += (64 - localX) * contactDistance
                localY += (64 - localY) * contactDistance
                Dim width = Math.Max(2, geometry.ScalePixels(12 + ((seed >> (2 * patch)) And 7)))
                Dim height = Math.Max(2, width * 2 \ 3)
                Dim lower = tile.Y + geometry.ScalePixels(CInt(Math.Round(localY + shape.DropAt(localX, localY))))
                batch.DrawSprite(TerrainArt.FirstGrassTuft + ((seed + patch) And 3), New Rectangle(tile.X + geometry.ScalePixels(CInt(Math.Round(localX))) - width \ 2, lower - height + 1, width, height))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Places at most one animal per hex as a wildlife actor for this frame, only at tile sizes
    ''' of 32 or more. Land hexes must be ground or farm without a building; sea and river hexes
    ''' go to PlaceFish.
    ''' </summary>
    Private Sub PlaceWildlife(column As Integer, row As Integer, cellTerrain As TerrainKind, tile As Rectangle, geometry As HexTileGeometry, seconds As Double)
        If geometry.Size < 32 Then Return
        Dim aquatic = cellTerrain = TerrainKind.Sea OrElse cellTerrain = TerrainKind.River
        If Not aquatic AndAlso cellTerrain <> TerrainKind.Plains AndAlso cellTerrain <> TerrainKind.Forest Then Return
        Dim cell = New Point(column, row)
        If buildings.ContainsKey(cell) Then Return

        ' The hash is masked to 31 bits so its Mod results are non-negative. About one hex in
        ' six gets fish and one in seven gets a land animal.
        Dim hash = (preparedMap.LandscapeSeed + column * 73856093L + row * 19349663L) And 2147483647&
        hash = ((hash Xor (hash >> 13)) * 1274126177L) And 2147483647&
        If aquatic Then
            If hash Mod 6 <> 0 Then Return
            PlaceFish(column, row, cellTerrain, tile, geometry, seconds, hash)
            Return
        End If
        If hash Mod 7 <> 0 Then Return

        Dim kind = If((hash And 64) = 0, WildlifeKind.Rabbit, WildlifeKind.Songbird)
        If cellTerrain = TerrainKind.Forest AndAlso (hash And 128) = 0 Then kind = WildlifeKind.Butterfly
        Dim visitSeconds = seconds + (hash Mod 997) * 0.11
        ' Each animal returns every 13 to 21 seconds and shows only for the first 3.2, 5.8 or
        ' 6.7 seconds of the period, by kind. Its travel direction flips between periods with
        ' parity.
        Dim period = 13 + ((hash >> 7) Mod 9)
        Dim visitProgress = (visitSeconds Mod period)
        Dim highDuration = If(kind = WildlifeKind.Butterfly, 3.2, If(kind = WildlifeKind.Songbird, 5.8, 6.7))
        If visitProgress >= highDuration Then Return
        Dim fromLeft = (CLng(Math.Floor(visitSeconds / period)) + hash) And 1
        Dim travel = visitProgress / highDuration
        Dim travelDistance As Double
        Dim altitude As Double
        Dim frame As Integer
        Dim spriteSize As Integer
        Select Case kind
            Case WildlifeKind.Rabbit
                travelDistance = 37 * travel + 5 * Math.Sin(visitProgress * 3.2)
                altitude = 6 + 5 * Math.Sin(visitProgress * 2.6) + 2 * Math.Cos(visitProgress * 4.2)
                frame = CInt(Math.Floor(visitProgress * 9)) Mod 4
                spriteSize = 13
            Case WildlifeKind.Songbird
                Dim hoverProgress = Math.Max(0.0, Math.Min(3.0, (visitProgress - 1.1) * 1.23))
                Dim wingPhase = Math.Sin(Math.PI * (hoverProgress Mod 1))
                travelDistance = 14 * hoverProgress
                altitude = 7 * wingPhase
                frame = If(wingPhase > 0.75, 2, If(wingPhase > 0.18, 1, If(visitProgress > 4.5, 3, 0)))
                spriteSize = 18
            Case Else
                travelDistance = 62 * travel
                altitude = 19 + 18 * Math.Sin(Math.PI * travel) + 3 * Math.Sin(visitProgress * 5)
                frame = CInt(Math.Floor(visitProgress * 8)) Mod 4
                spriteSize = UnitGroundOffset
        End Select
        Dim x = If(fromLeft = 1, 87 - travelDistance, 37 + travelDistance)
        Dim y = (58 + ((hash >> 11) Mod 25)) + 3 * Math.Sin(Math.PI * travel)
        Dim shape = Projection.PrismAt(column, row)
        Dim drop = shape.DropAt(x, y)
        Dim screenX = tile.X + geometry.ScalePixels(CInt(Math.Round(x)))
        Dim screenY = tile.Y + geometry.ScalePixels(CInt(Math.Round(y + drop)))
        ' Size ramps up and down over the first and last 0.2 seconds of a visit.
        Dim fade = Math.Min(1, Math.Min(visitProgress, highDuration - visitProgress) * 5)
        Dim drawSize = Math.Max(1, geometry.ScalePixels(CInt(Math.Round(spriteSize * fade))))
        ' Sprites come four frames per direction, with two directions per kind.
        Dim spriteId = TerrainArt.FirstWildlife + ((CInt(kind) * 2 + If(fromLeft = 1, 1, 0)) * 4 + frame)
        wildlife.Add(New LandscapeActor With {.IsWildlife = True, .Layer = spriteId, .Depth = screenY, .Bounds = New Rectangle(screenX - drawSize \ 2, screenY - geometry.ScalePixels(CInt(Math.Round(altitude))) - drawSize, drawSize, drawSize)})
    End Sub

    ''' <summary>
    ''' A fish leaps for 3.1 seconds of every 21 to 37. In open water it crosses the tile
    ''' sideways. On a river it leaps from the centre toward the midpoint of an edge shared with
    ''' another channel, found from a hash-chosen start edge, and no fish appears if none
    ''' exists.
    ''' </summary>
    Private Sub PlaceFish(x As Integer, y As Integer, cellTerrain As TerrainKind, tile As Rectangle, geometry As HexTileGeometry, seconds As Double, hash As Long)
        Dim visitSeconds = seconds + (hash Mod 991) * 0.13
        Dim period = 21 + ((hash >> 7) Mod 17)
        Dim visitProgress = visitSeconds Mod period
        If visitProgress >= 3.1 Then Return

        Dim travel = visitProgress / 3.1
        Dim fromEast = (CLng(Math.Floor(visitSeconds / period)) + hash) And 1
        Dim startX = 28.0
        Dim endX = 100.0
        Dim baseY = 59 + CDbl((hash >> 9) Mod 14)
        Dim endY = baseY + 6
        If cellTerrain = TerrainKind.River Then
            Dim connected = False
            For offset = 0 To 5
                Dim edge = CInt((offset + hash) Mod 6)
                Dim neighbor = TerrainArt.NeighborAcrossEdge(x, y, edge)
                If neighbor.X >= 0 AndAlso neighbor.Y >= 0 AndAlso neighbor.X < preparedMap.Width AndAlso neighbor.Y < preparedMap.Height AndAlso LORDETRA.Terrain.TerrainArt.RiverChannel(preparedMap.TerrainAt(neighbor.X, neighbor.Y)) Then
                    Dim neighborCenter = rim(CInt((edge + 1) Mod 6))
                    Dim edgeCenter = rim(edge)
                    startX = 64
                    endX = 64
                    baseY = 64
                    endY = 64
                    endX += ((edgeCenter.X + neighborCenter.X) / 2.0 - endX) * 0.86
                    endY += ((edgeCenter.Y + neighborCenter.Y) / 2.0 - endY) * 0.86
                    connected = True
                    Exit For
                End If
            Next
            If Not connected Then Return
        End If
        Dim horizontalTravel = If(fromEast = 1, 1 - travel, travel)
        Dim localX = startX + (endX - startX) * horizontalTravel
        Dim localY = baseY + (endY - baseY) * horizontalTravel + 2 * Math.Sin(6 * travel)
        Dim flip = Math.Max(0.0, Math.Min(1.0, (travel - 0.25) / 0.35))
        ' Lift peaks at 17 units when flip is 0.5, at travel 0.425.
        Dim lift = 68 * flip * (1 - flip)
        Dim frame = If(travel < 0.25, 0, If(travel < 0.425, 1, If(travel < 0.6, 2, 3)))
        Dim fade = Math.Min(1, Math.Min(travel, 1 - travel) * 10)
        Dim width = Math.Max(1, geometry.ScalePixels(CInt(Math.Round(20 * fade))))
        Dim faceFacing = If(fromEast = 1, endX >= startX, endX < startX)
        ' Fish use the fourth pair of direction rows after the land animals, four frames each.
        Dim spriteId = TerrainArt.FirstWildlife + ((6 + If(faceFacing, 1, 0)) * 4 + frame)
        Dim depth = tile.Y + geometry.ScalePixels(CInt(Math.Round(localY)))
        wildlife.Add(New LandscapeActor With {.IsWildlife = True, .Layer = spriteId, .Depth = depth, .Bounds = New Rectangle(tile.X + geometry.ScalePixels(CInt(Math.Round(localX))) - width \ 2, depth - geometry.ScalePixels(CInt(Math.Round(lift))) - width \ 2, width, width)})
    End Sub

End Class
