' Records a frame as a list of DrawCommand values in logical screen coordinates, for a renderer to
' replay in order. Each method appends at most one command, and several simplify first.
' Full-opacity fades, flat prisms, planar unlit surfaces and single unclipped group outlines fall
' back to simpler kinds, and invisible or empty requests record nothing. Reset empties the list
' between frames while keeping the same Commands view.
Imports System.Drawing

''' <summary>Stores neutral render commands in logical screen coordinates.</summary>
Public NotInheritable Class DrawingBatch
    ''' <summary>Defines the neutral opacity scale for sprite fades.</summary>
    Public Const OpacitySteps As Integer = 32

    ''' <summary>Gets the recorded drawing commands.</summary>
    Public ReadOnly Property Commands As IReadOnlyList(Of DrawCommand)

    ''' <summary>Gets or sets the phase used when a renderer presents water tiles as one contiguous animated surface.</summary>
    Public Property WaterPhase As Integer

    Private ReadOnly items As List(Of DrawCommand)

    Public Sub New()
        Me.items = New List(Of DrawCommand)
        ' Commands is a read-only view over items, not a copy, so it always reflects the current
        ' list, including additions made after it was read and any Reset.
        Me.Commands = Me.items.AsReadOnly()
    End Sub

    ''' <summary>Clears recorded commands while preserving command storage.</summary>
    Public Sub Reset()
        ' List.Clear keeps the allocated capacity, so a reused batch avoids regrowing each frame;
        ' WaterPhase also returns to 0.
        Me.items.Clear()
        Me.WaterPhase = 0
    End Sub

    ''' <summary>Records clearing the logical drawing to a solid color.</summary>
    Public Sub Clear(color As Color)
        Me.items.Add(New DrawCommand(DrawCommandKind.Clear, value:=color.ToArgb()))
    End Sub

    ''' <summary>Records drawing an original artwork sprite.</summary>
    ''' <remarks>The low-level identifier is intended for CPU artwork decoders such as SharedPNG.</remarks>
    Public Sub DrawSprite(spriteId As Integer, destination As Rectangle)
        Me.items.Add(New DrawCommand(DrawCommandKind.DrawSprite, destination, spriteId))
    End Sub

    ''' <summary>Records drawing an original artwork sprite with translucency.</summary>
    Public Sub DrawFadedSprite(spriteId As Integer, destination As Rectangle, opacity As Double)
        ' Opacity is clamped to 0..1, scaled by 32 and rounded by CInt to the nearest integer,
        ' with ties to even. For example, 0.5 gives 16. 0.99 gives 31.68, which rounds to 32 and
        ' draws an ordinary sprite. 0.01 gives 0.32, which rounds to 0 and records nothing.
        Dim fadeStep = CInt(Math.Min(1, Math.Max(0, opacity)) * OpacitySteps)
        If fadeStep = OpacitySteps Then
            Me.DrawSprite(spriteId, destination)
        ElseIf fadeStep > 0 Then
            Me.items.Add(New DrawCommand(DrawCommandKind.DrawFadedSprite, destination, spriteId, fadeStep))
        End If
    End Sub

    ''' <summary>Records drawing a backend-independent reporting asset.</summary>
    Public Sub DrawAssetPreview(entry As AssetEntry, destination As Rectangle)
        ' The entry is stored by reference in details and read back through Preview.
        Me.items.Add(New DrawCommand(DrawCommandKind.DrawAssetPreview, destination, details:=entry))
    End Sub

    ''' <summary>Records changing the tint applied to subsequent sprite and device-image commands.</summary>
    Public Sub SetSpriteTint(tint As Color)
        Me.items.Add(New DrawCommand(DrawCommandKind.SetSpriteTint, value:=tint.ToArgb()))
    End Sub

    ''' <summary>Records drawing a plant and its local environmental cast elements as one object.</summary>
    Public Sub DrawObstructingPlant(spriteId As Integer, bounds As Rectangle, behind As IReadOnlyList(Of SpritePlacement))
        ' The behind list is stored by reference and read back through OccludingSprites.
        Me.items.Add(New DrawCommand(DrawCommandKind.DrawObstructingPlant, bounds, spriteId, behind))
    End Sub

    ''' <summary>Records drawing an original artwork sprite on a hexagonal surface perspective.</summary>
    ''' <remarks>Planar, unlit surfaces remain neutral sprites while true perspective uses surface warping.</remarks>
    Public Sub DrawSurfaceSprite(spriteId As Integer, destination As Rectangle, warp As HexSurfaceWarp, Optional lighting As SurfaceLighting = Nothing)
        ' Omitted lighting is the all-zero default, so a call with a zero warp and no lighting
        ' records a plain DrawSprite.
        If warp.IsPlanar AndAlso lighting.IsNeutral Then
            Me.DrawSprite(spriteId, destination)
        Else
            ' Only lighting is passed, which leaves the surface mask Nothing for sprite commands.
            Me.items.Add(New DrawCommand(DrawCommandKind.DrawSurfaceSprite, destination, spriteId, New DrawCommand.SurfaceDetails(warp, lighting:=lighting)))
        End If
    End Sub

    ''' <summary>Records filling a surface opacity mask with a solid color.</summary>
    Public Sub FillSurfaceMask(mask As OpacityMask, destination As Rectangle, color As Color, warp As HexSurfaceWarp)
        ' A planar warp needs no surface mapping, so the fill becomes an ordinary FillOpacityMask.
        If warp.IsPlanar Then
            Me.FillMask(mask, destination, color)
        Else
            Me.items.Add(New DrawCommand(DrawCommandKind.FillSurfaceMask, destination, color.ToArgb(), New DrawCommand.SurfaceDetails(warp, mask, Nothing)))
        End If
    End Sub

    ''' <summary>Records drawing an original artwork sprite on a prism surface.</summary>
    Public Sub DrawPrismSprite(spriteId As Integer, destination As Rectangle, shape As PrismShape)
        ' Flat prisms become plain sprites. Other shapes use DrawPrismSurface with a Nothing mask,
        ' unlike FillPrismMask, which stores its mask.
        If shape.IsFlat Then
            Me.DrawSprite(spriteId, destination)
        Else
            Me.items.Add(New DrawCommand(DrawCommandKind.DrawPrismSurface, destination, spriteId, New DrawCommand.PrismDetails(shape, Nothing)))
        End If
    End Sub

    ''' <summary>Records filling the prism span of an opacity mask with a solid color.</summary>
    Public Sub FillPrismMask(mask As OpacityMask, destination As Rectangle, color As Color, shape As PrismShape)
        If shape.IsFlat Then
            Me.FillMask(mask, destination, color)
        Else
            Me.items.Add(New DrawCommand(DrawCommandKind.DrawPrismSurface, destination, color.ToArgb(), New DrawCommand.PrismDetails(shape, mask)))
        End If
    End Sub

    ''' <summary>Records drawing an outline around an original artwork sprite.</summary>
    Public Sub DrawSpriteOutline(spriteId As Integer, destination As Rectangle, color As Color)
        ' Zero-area destinations and fully transparent colors record nothing.
        If destination.Width > 0 AndAlso destination.Height > 0 AndAlso color.A <> 0 Then
            Me.items.Add(New DrawCommand(DrawCommandKind.DrawSpriteOutline, destination, spriteId, color.ToArgb()))
        End If
    End Sub

    ''' <summary>Records drawing one outline around a committed sprite group.</summary>
    Public Sub DrawGroupOutline(members As IReadOnlyList(Of SpritePlacement), color As Color)
        ' An empty group or a transparent color records nothing.
        If members.Count = 0 OrElse color.A = 0 Then Return
        ' A lone member without a clip is drawn as a single sprite outline, which still applies
        ' the zero-area check.
        If members.Count = 1 AndAlso members(0).Clip.IsEmpty Then
            Me.DrawSpriteOutline(members(0).SpriteId, members(0).Bounds, color)
            Return
        End If
        ' The command's bounds are the union of all member bounds. For example, members at
        ' (0,0,10,10) and (20,5,10,10) give (0,0,30,15).
        Dim footprint = members(0).Bounds
        For n = 1 To members.Count - 1
            footprint = Rectangle.Union(footprint, members(n).Bounds)
        Next
        Me.items.Add(New DrawCommand(DrawCommandKind.DrawGroupOutline, footprint, color.ToArgb(), members))
    End Sub

    ''' <summary>Records copying exposed pixels of a sprite into its foreground occluders.</summary>
    Public Sub RevealOccludedSprite(spriteId As Integer, destination As Rectangle, foreground As IReadOnlyList(Of SpritePlacement))
        ' Shorthand for keepClear set to False.
        Me.RevealOccludedSprite(spriteId, destination, foreground, False)
    End Sub

    ''' <summary>Records copying exposed pixels of a sprite into its foreground occluders.</summary>
    Public Sub RevealOccludedSprite(spriteId As Integer, destination As Rectangle, foreground As IReadOnlyList(Of SpritePlacement), keepClear As Boolean)
        ' Nothing is recorded for a zero-area destination or an empty foreground list.
        If destination.Width > 0 AndAlso destination.Height > 0 AndAlso foreground.Count <> 0 Then
            Me.items.Add(New DrawCommand(DrawCommandKind.RevealOccludedSprite, destination, spriteId, foreground, keepClear))
        End If
    End Sub

    ''' <summary>Records drawing a measured text string from its baseline origin.</summary>
    Public Sub DrawText(text As String, origin As Point, fontFamily As String, fontSize As Single, color As Color)
        ' Text commands carry the origin as a zero-size rectangle, and the string and font travel
        ' in TextDetails.
        Me.items.Add(New DrawCommand(DrawCommandKind.DrawText, New Rectangle(origin, Size.Empty), color.ToArgb(), New DrawCommand.TextDetails(text, fontFamily, fontSize)))
    End Sub

    ''' <summary>Records filling a rectangle with a solid color.</summary>
    Public Sub FillRectangle(bounds As Rectangle, color As Color)
        Me.items.Add(New DrawCommand(DrawCommandKind.FillRectangle, bounds, color.ToArgb()))
    End Sub

    ''' <summary>Records filling the non-transparent pixels of an opacity mask.</summary>
    Public Sub FillMask(mask As OpacityMask, destination As Rectangle, color As Color)
        Me.items.Add(New DrawCommand(DrawCommandKind.FillOpacityMask, destination, color.ToArgb(), mask))
    End Sub

    ''' <summary>Records entering a clipping region.</summary>
    Public Sub PushClip(bounds As Rectangle)
        ' Pushes and pops are recorded as separate commands in call order; nothing here checks
        ' that they pair up.
        Me.items.Add(New DrawCommand(DrawCommandKind.PushClip, bounds))
    End Sub

    ''' <summary>Records leaving the active clipping region.</summary>
    Public Sub PopClip()
        Me.items.Add(New DrawCommand(DrawCommandKind.PopClip))
    End Sub

    ''' <summary>Records drawing a translucent layer scaled from its logical size.</summary>
    Public Sub DrawScaledLayer(size As Size, destination As Rectangle, clip As Rectangle, layer As DrawingBatch)
        ' The layer batch is kept by reference, not copied, so resetting or extending it before
        ' rendering changes what this command draws.
        Me.items.Add(New DrawCommand(DrawCommandKind.DrawScaledLayer, destination, details:=New DrawCommand.LayerDetails(size, clip, layer)))
    End Sub
End Class
