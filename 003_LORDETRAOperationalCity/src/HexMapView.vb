' Holds the view's shared setup and the building and garrison parts of map drawing. SetPlayerView
' attaches a PlayerView and rebuilds the surface projection. PrepareBuildings indexes each flag
' that carries a building by its hex, so later steps can look buildings up by cell. For each
' building hex, BaseBounds gives a box in screen pixels and PlaceGarrison lays the stationed
' figures into fixed slots inside it. MakeActors merges those figures, the wildlife list and each
' building's back and front art into one depth-sorted list. DrawActor paints that list and records
' the rectangles that picking later searches.
Imports System.Drawing
Imports LORDETRA.Core
Imports LORDETRA.Terrain

Partial Friend NotInheritable Class HexMapView
    ''' <summary>
    ''' Returns currentProjection, which SetPlayerView replaces and which Draw also replaces
    ''' whenever the map object held by data changes.
    ''' </summary>
    Public ReadOnly Property Projection As SurfaceProjection
        Get
            Return currentProjection
        End Get
    End Property

    ''' <summary>
    ''' Fill colour for the off-screen map buffer before it is scaled into the viewport.
    ''' </summary>
    Friend Shared ReadOnly MapColor As Color = Color.Black
    Private Shared ReadOnly SelectionColor As Color = Color.FromArgb(255, 224, 116)
    Private Shared ReadOnly TargetColor As Color = Color.FromArgb(255, 112, 127)
    ''' <summary>
    ''' Dark backing shared by pennants, action-point badges and intermediate path segments so
    ''' they stand out on any terrain.
    ''' </summary>
    Private Shared ReadOnly MarkerBackground As Color = Color.FromArgb(13, 28, 41)

    ''' <summary>
    ''' animationFrameCount turns a sprite id and a second integer into a frame count. When
    ''' spriteHitTest is Nothing, picking falls back to plain rectangle tests.
    ''' </summary>
    Public Sub New(data As PlayerView,
                   animationFrameCount As Func(Of Integer, Integer, Integer),
                   Optional spriteHitTest As Func(Of Integer, Size, Point, Boolean) = Nothing)
        Me.animationFrameCount = animationFrameCount
        Me.spriteHitTest = spriteHitTest
        SetPlayerView(data)
    End Sub

    ''' <summary>
    ''' The projection is rebuilt at once, but the coast tables, fog and plant list are rebuilt
    ''' only when Draw next sees a different map or projection object.
    ''' </summary>
    Public Sub SetPlayerView(data As PlayerView)
        Me.data = data
        currentProjection = New SurfaceProjection(data.Map)
    End Sub

    ''' <summary>
    ''' Rebuilds only when VictoryFlags is a different list object, since this is a reference
    ''' comparison. Changed contents in the same list keep the old dictionary. Flags without a
    ''' building are left out, so the keys are exactly the building hexes, and two building
    ''' flags on one hex would make Add throw.
    ''' </summary>
    Private Sub PrepareBuildings()
        If preparedFlags IsNot data.VictoryFlags Then
            preparedFlags = data.VictoryFlags
            buildings.Clear()
            For Each flag In preparedFlags
                If flag.HasBuilding Then buildings.Add(flag.Position, flag)
            Next
        End If
    End Sub

    Friend Shared Function BuildingArt(flag As VictoryFlagView, front As Boolean) As Integer
        Return BuildingArt(flag.Site, flag.Village, flag.FactionId, front)
    End Function

    ''' <summary>
    ''' Each art kind takes two consecutive numbers, back then front, with front adding 1. Field
    ''' sites give fixed pairs for regimes 3 and 4, kinds 6 and 7 for regimes 1 and 2 (so
    ''' 188/189 and 190/191), and 114/117 for any other regime. Other sites give 120/121 without
    ''' a village; otherwise kind is the village value minus 1, so village value 3 yields 180
    ''' back and 181 front.
    ''' </summary>
    Friend Shared Function BuildingArt(site As FlagSite, village As VillageIdentity, regimeId As Integer, front As Boolean) As Integer
        Dim kind As Integer
        If site = FlagSite.SupplyBase Then
            Select Case regimeId
                Case 4 : Return 202 + If(front, 1, 0)
                Case 3 : Return 200 + If(front, 1, 0)
                Case 1, 2 : kind = 6 + regimeId - 1
                Case Else : Return If(front, 117, 114)
            End Select
        ElseIf village = VillageIdentity.Unnamed Then
            Return If(front, 121, 120)
        Else
            kind = CInt(village) - 1
        End If
        Return 176 + 2 * kind + If(front, 1, 0)
    End Function

    ''' <summary>
    ''' The box is one tile wide, centred on the projected hex centre, and runs from 96 scaled
    ''' units above that centre down 160 units. Garrison slots and garrison badge placement are
    ''' measured inside this box.
    ''' </summary>
    Private Function BaseBounds(cell As Point, viewport As Rectangle, camera As Point, geometry As HexTileGeometry) As Rectangle
        Dim center = Project(Projection.Center(cell), viewport, camera, geometry)
        Return New Rectangle(center.X - geometry.HalfSize, center.Y - geometry.ScalePixels(96), geometry.Size, geometry.ScalePixels(160))
    End Function

    ''' <summary>
    ''' Figures are taken slot by slot across the stacked units, so the first figure of every
    ''' unit comes before any unit's second figure; invisible ones are skipped. Visible indices
    ''' 1 and 2 go to two side slots, and index 0 plus indices from 3 on fill a centred grid of
    ''' up to three per row. Positions use a 128-wide box space scaled by box width divided by
    ''' 128.
    ''' </summary>
    Private Sub PlaceGarrison(stack As List(Of UnitPlacement), box As Rectangle, site As FlagSite)
        Dim visible As New List(Of IndividualPlacement)
        Dim maxMembers = 0
        For Each unit In stack
            maxMembers = Math.Max(maxMembers, unit.Individuals.Count)
        Next

        For slot = 0 To maxMembers - 1
            For Each unit In stack
                If slot < unit.Individuals.Count AndAlso unit.Individuals(slot).IsVisible Then
                    visible.Add(unit.Individuals(slot))
                End If
            Next
        Next

        ' Grid size excludes the side-slot figures: 5 visible give a grid of 3, 2 give 1, 1
        ' gives 1, and 0 gives 0.
        Dim count = visible.Count - Math.Min(2, Math.Max(0, visible.Count - 1))
        Dim rows = CInt(Math.Ceiling(count / 3.0))
        Dim scale = box.Width / 128.0
        Dim column = 0
        For index = 0 To visible.Count - 1
            Dim member = visible(index)
            ' InBase makes MakeActors sort this figure by BaseDepth instead of by its bounds'
            ' bottom edge.
            member.InBase = True
            Dim memberX As Double
            Dim rowY As Double
            Dim diameter As Double
            ' Side-slot figures get a ClipBounds window, so only the part inside it is drawn
            ' and hit-tested. CrossingAxis sites use smaller figures and a smaller window than
            ' other sites.
            If index = 1 OrElse index = 2 Then
                memberX = If(index = 1, 26, 101)
                rowY = 138
                diameter = 37
                If site = FlagSite.Village Then
                    memberX = If(index = 1, 28, 98)
                    rowY = If(index = 1, 121, 125)
                    diameter = 32
                    Dim anchorWidth = Math.Max(1, CInt(Math.Round(18 * scale)))
                    Dim anchorHeight = Math.Max(1, CInt(Math.Round(17 * scale)))
                    member.ClipBounds = New Rectangle(
                        box.X + CInt(Math.Round((memberX - 9) * scale)),
                        box.Y + CInt(Math.Round((rowY - 24) * scale)),
                        anchorWidth,
                        anchorHeight)
                Else
                    Dim railX = If(index = 1, 10, 86)
                    member.ClipBounds = New Rectangle(
                        box.X + CInt(Math.Round(railX * scale)),
                        box.Y + CInt(Math.Round(97 * scale)),
                        Math.Max(1, CInt(Math.Round(32 * scale))),
                        Math.Max(1, CInt(Math.Round(44 * scale))))
                End If
            Else
                ' Example with a grid of 3: columns 0, 1 and 2 all see visibleInColumn 3,
                ' giving memberX 31, 64 and 97 at rowY 69. With a grid of 4 there are 2 rows,
                ' and the fourth figure sits alone at depth 1, centred at 64 with rowY 98.
                Dim depth = column \ 3
                Dim visibleInColumn = Math.Min(3, count - depth * 3)
                memberX = 64 + (column Mod 3 - (visibleInColumn - 1) / 2.0) * 33
                rowY = If(rows = 1, 69, 47 + 51 * depth / Math.Max(1, rows - 1))
                diameter = 42
                If site = FlagSite.Village Then
                    memberX = 64 + (column Mod 3 - (visibleInColumn - 1) / 2.0) * 22
                    rowY = If(rows = 1, 137, 121 + 24 * depth / Math.Max(1, rows - 1))
                    diameter = 35
                End If
                column += 1
            End If
            ' In box units the depth is 110 plus a fifth of rowY, about 119 to 138 for the row
            ' values used here. That places garrison figures after the building's back layer,
            ' keyed at box top plus 110, and before its front layer, keyed at box bottom minus
            ' 15.
            member.BaseDepth = box.Top + CInt(Math.Round((110 + rowY * 0.2) * scale))
            member.Bounds = New Rectangle(
                box.X + CInt(Math.Round((memberX - diameter / 2.0) * scale)),
                box.Y + CInt(Math.Round((rowY - diameter) * scale)),
                Math.Max(1, CInt(Math.Round(diameter * scale))),
                Math.Max(1, CInt(Math.Round(diameter * scale))))
            ' Dying figures still being drawn as blood are kept out of the unit's sprite
            ' bounds, which attack previews and badge placement read.
            If Not member.BloodProgress.HasValue Then
                With member.Unit
                    .SpriteBounds = If(.SpriteBounds.IsEmpty, member.Bounds, Rectangle.Union(.SpriteBounds, member.Bounds))
                End With
            End If
        Next
    End Sub

    ''' <summary>
    ''' Wildlife is added first and the two building layers come last, but the final order is
    ''' set only by the sort. A building contributes both layers only when its box touches the
    ''' viewport.
    ''' </summary>
    Private Function MakeActors(individuals As List(Of IndividualPlacement), viewport As Rectangle, camera As Point, geometry As HexTileGeometry) As List(Of LandscapeActor)
        Dim actors As New List(Of LandscapeActor)(individuals.Count + buildings.Count * 2)
        actors.AddRange(wildlife)
        For Each member In individuals
            actors.Add(New LandscapeActor With {
                       .Depth = If(member.InBase, member.BaseDepth, member.Bounds.Bottom),
                       .Bounds = member.Bounds,
                       .Member = member})
        Next
        For Each item In buildings
            Dim bounds = BaseBounds(item.Key, viewport, camera, geometry)
            If bounds.IntersectsWith(viewport) Then
                actors.Add(New LandscapeActor With {.Cell = item.Key, .Bounds = bounds, .Depth = bounds.Y + geometry.ScalePixels(110), .Layer = BuildingArt(item.Value, False)})
                actors.Add(New LandscapeActor With {.Cell = item.Key, .Bounds = bounds, .Depth = bounds.Bottom - geometry.ScalePixels(15), .Layer = BuildingArt(item.Value, True)})
            End If
        Next
        ' Ties on depth are broken by left edge and then by layer number, so actors at the
        ' same depth draw in a stable left-to-right order.
        actors.Sort(Function(left, right)
                        Dim depth = left.Depth.CompareTo(right.Depth)
                        If depth = 0 Then depth = left.Bounds.Left.CompareTo(right.Bounds.Left)
                        If depth = 0 Then depth = left.Layer.CompareTo(right.Layer)
                        Return depth
                    End Function)
        Return actors
    End Function

    ''' <summary>
    ''' offset is the camera minus the viewport origin. Shifting by it puts recorded hit
    ''' rectangles in camera-independent map pixels, the same space TryPickHex rebuilds from a
    ''' screen point.
    ''' </summary>
    Private Sub DrawActor(batch As DrawingBatch,
                          actor As LandscapeActor,
                          offset As Point,
                          animation As UnitAnimationClass,
                          seconds As Double,
                          selected As Integer,
                          target As Point?)
        ' Wildlife is drawn without a hit entry, so clicks on animals fall through to units or
        ' ground.
        If actor.IsWildlife Then
            batch.DrawSprite(actor.Layer, actor.Bounds)
            Return
        End If

        Dim bounds = actor.Bounds
        bounds.Offset(offset)
        ' A building swaps to the fog tint when fogged and restores the daylight tint
        ' afterwards. Its hit has Id 0, so a pick returns the cell with badgeId 0, and the
        ' layer sprite id lets the pixel test ignore transparent parts.
        If actor.Member Is Nothing Then
            Dim fogged = FoggedBuilding(buildings(actor.Cell))
            Dim tint = DaylightArt.Tint(data.Phase)
            If fogged Then batch.SetSpriteTint(HexFogView.SpriteTint(tint))
            batch.DrawSprite(actor.Layer, actor.Bounds)
            If fogged Then batch.SetSpriteTint(tint)
            pendingUnitHits.Add(New UnitHit(0, actor.Cell, bounds, actor.Layer))
            Return
        End If

        Dim member = actor.Member
        Dim memberClip = member.ClipBounds
        ' The clip is applied only while drawing the figure and is then moved into map
        ' coordinates, so the stored hit clip and bounds share one coordinate space.
        If Not memberClip.IsEmpty Then batch.PushClip(memberClip)
        DrawIndividual(batch, member, animation, seconds, selected, target)
        If Not memberClip.IsEmpty Then
            batch.PopClip()
            memberClip.Offset(offset)
        End If
        ' Dying figures get no hit entry. A deck passenger gets its own hit under the same
        ' unit id and clip.
        If Not member.BloodProgress.HasValue Then pendingUnitHits.Add(New UnitHit(member.Unit.Id, member.Unit.Cell, bounds, member.DrawnSpriteId, memberClip))
        If Not member.DeckBounds.IsEmpty Then
            Dim deckBounds = member.DeckBounds
            deckBounds.Offset(offset)
            pendingUnitHits.Add(New UnitHit(member.Unit.Id, member.Unit.Cell, deckBounds, member.DeckSpriteId, memberClip))
        End If
    End Sub

    ''' <summary>
    ''' Only another player's building can be fogged. Any hex visibility numerically at or below
    ''' Fogged counts, which relies on the enum's ordering.
    ''' </summary>
    Private Function FoggedBuilding(flag As VictoryFlagView) As Boolean
        Return flag.HasBuilding AndAlso flag.PlayerId <> data.CurrentPlayerId AndAlso
               CInt(preparedMap.GetHexVisibility(flag.Position.X, flag.Position.Y)) <= CInt(PlayerHexVisibility.Explored)
    End Function
End Class
