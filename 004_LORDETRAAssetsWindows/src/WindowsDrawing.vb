' Replays a recorded drawing batch in order onto a bitmap draw target, turning each command into
' bitmaps fetched or built by the asset cache and drawn through the target's operations. A terrain
' tint command sets state that later landscape and polygon-sprite commands read, so command order
' matters. Clip pushes and pops are forwarded for the target to pair. DrawGdiBitmap is the GDI+
' draw with optional opacity.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports LORDETRA.Core
Imports LORDETRA.Terrain

Public Module WindowsDrawing
    ''' <summary>
    ''' The default ColorMatrix is identity and Matrix33 scales alpha, so 0.5 draws half
    ''' transparent; exactly 1.0 skips the attributes and draws directly.
    ''' </summary>
    Public Sub DrawGdiBitmap(canvas As Graphics, image As Bitmap, destination As Rectangle, opacity As Single)
        If opacity = 1.0F Then
            canvas.DrawImage(image, destination, 0, 0, image.Width, image.Height, GraphicsUnit.Pixel)
            Return
        End If

        Using attributes As New ImageAttributes()
            attributes.SetColorMatrix(New ColorMatrix() With {.Matrix33 = opacity})
            canvas.DrawImage(image, destination, 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, attributes)
        End Using
    End Sub

    Public Sub Replay(drawing As DrawingBatch, target As BitmapDrawTargetBase, assets As WindowsBitmapAssets)
        Dim commands = drawing.Commands
        ' Color.Empty has alpha 0, meaning no tint yet; a TerrainTint command replaces it, and it
        ' stays in force for every later command in the batch.
        Dim pendingTerrainTint As Color = Color.Empty
        For index = 0 To commands.Count - 1
            Dim command = commands(index)
            Select Case command.Kind
                Case DrawCommandKind.Clear
                    target.Clear(command.Color)
                Case DrawCommandKind.DrawAssetPreview
                    Dim preview = assets.PreviewBitmap(command.Preview)
                    If preview Is Nothing Then
                        Continue For
                    End If

                    Dim destination = command.Bounds
                    ' Fits the preview inside the bounds keeping aspect ratio, then centres it: a
                    ' 200x200 preview in 100x50 bounds scales by 0.25 to 50x50, placed 25 pixels
                    ' in from the left; Max keeps each side at least one pixel.
                    Dim scale = Math.Min(destination.Width / preview.Width, destination.Height / preview.Height)
                    Dim width = Math.Max(1, CInt(preview.Width * scale))
                    Dim height = Math.Max(1, CInt(preview.Height * scale))
                    target.DrawBitmap(preview, New Rectangle(destination.X + (destination.Width - width) \ 2,
                                                              destination.Y + (destination.Height - height) \ 2,
                                                              width,
                                                              height))
                Case DrawCommandKind.SetSpriteTint
                    pendingTerrainTint = command.Color
                Case DrawCommandKind.DrawObstructingPlant
                    ' The occlusion test result is passed to the lookup alongside the current
                    ' tint.
                    Dim tintedLayer = assets.LandscapeSprite(command.SpriteId, pendingTerrainTint, assets.IsSpriteOccluded(command.SpriteId, command.Bounds, command.OccludingSprites))
                    target.DrawBitmap(tintedLayer, command.Bounds)
                Case DrawCommandKind.DrawFadedSprite
                    ' Fade steps are out of 32: step 8 draws at 0.25 opacity, step 32 at full
                    ' opacity.
                    target.DrawBitmap(assets.GetSprite(command.SpriteId), command.Bounds, CSng(command.FadeStep / 32.0R))
                Case DrawCommandKind.DrawSurfaceSprite,
                     DrawCommandKind.DrawSprite,
                     DrawCommandKind.FillSurfaceMask,
                     DrawCommandKind.DrawPrismSurface
                    Dim surfaceBounds = command.Bounds
                    ' Only the two mask kinds use the command's mask, and water handling applies
                    ' only when there is no mask.
                    Dim mask = If(command.Kind = DrawCommandKind.DrawPrismSurface OrElse command.Kind = DrawCommandKind.FillSurfaceMask, command.Mask, Nothing)
                    Dim isWater = mask Is Nothing AndAlso TerrainArt.IsWaterSprite(command.SpriteId)
                    Dim surface = If(mask Is Nothing, assets.GetSprite(command.SpriteId), assets.GetMask(mask, command.Color))
                    ' A plain polygon sprite takes the current terrain tint unless it is water or
                    ' no tint with visible alpha has been set.
                    If command.Kind = DrawCommandKind.DrawSprite AndAlso Not isWater AndAlso pendingTerrainTint.A <> 0 Then
                        surface = assets.LandscapeSprite(command.SpriteId, pendingTerrainTint, False)
                    End If
                    ' PolygonSpriteSurface builds a prism, with gentleSlope true only for unmasked
                    ' art that is not water, route, grass patch, estuary or shore bank; Surface
                    ' and PolygonSpriteMask build a surface, dropping lighting for water;
                    ' PolygonSprite is drawn as fetched.
                    If command.Kind = DrawCommandKind.DrawPrismSurface Then
                        Dim gentleSlope = mask Is Nothing AndAlso Not isWater AndAlso
                            Not TerrainArt.IsRouteSprite(command.SpriteId) AndAlso
                            Not TerrainArt.IsGrassPatch(command.SpriteId) AndAlso
                            Not TerrainArt.IsEstuaryArt(command.SpriteId) AndAlso
                            Not TerrainArt.IsShoreBank(command.SpriteId)
                        surface = assets.GetPrism(surface, surfaceBounds, command.Prism, gentleSlope)
                    ElseIf command.Kind <> DrawCommandKind.DrawSprite Then
                        surface = assets.GetSurface(surface, surfaceBounds, command.Surface, If(isWater, Nothing, command.Lighting))
                    End If
                    If isWater Then
                        ' Every water command in one batch uses the same batch-wide phase.
                        target.DrawWater(surface, surfaceBounds, drawing.WaterPhase, assets)
                    Else
                        target.DrawBitmap(surface, surfaceBounds)
                    End If
                Case DrawCommandKind.DrawSpriteOutline,
                     DrawCommandKind.DrawGroupOutline
                    ' Group outlines take their colour from Color, single sprite outlines from
                    ' OutlineColor.
                    Dim outline = If(command.Kind = DrawCommandKind.DrawGroupOutline,
                        assets.GetGroupOutline(command.OutlineMembers, command.Bounds, command.Color),
                        assets.GetSpriteOutline(command.SpriteId, command.Bounds.Size, command.OutlineColor))
                    ' The outline is drawn 2 pixels larger on every side: 10x10 bounds at (5,5)
                    ' become 14x14 at (3,3).
                    Dim outlineBounds = Rectangle.Inflate(command.Bounds, 2, 2)
                    target.DrawBitmap(outline, outlineBounds)
                Case DrawCommandKind.RevealOccludedSprite
                    ' This command draws a unit only when it is occluded; KeepOccludedUnitClear
                    ' then picks the normal sprite over the half-opacity one.
                    If Not assets.IsSpriteOccluded(command.SpriteId, command.Bounds, command.OccludingSprites) Then
                        Continue For
                    End If

                    Dim unitSprite = If(command.KeepOccludedUnitClear, assets.GetSprite(command.SpriteId), assets.GetHalfOpacitySprite(command.SpriteId))
                    target.DrawBitmap(unitSprite, command.Bounds)
                Case DrawCommandKind.DrawText
                    Dim text = assets.GetText(command.Text, command.FontFamily, command.FontSize, command.Color)
                    ' Only the location of Bounds is used; the text bitmap is drawn at its own
                    ' size.
                    target.DrawBitmap(text, New Rectangle(command.Bounds.Location, text.Size))
                Case DrawCommandKind.FillRectangle
                    target.DrawBitmap(assets.GetSolid(command.Color), command.Bounds)
                Case DrawCommandKind.FillOpacityMask
                    target.DrawBitmap(assets.GetMask(command.Mask, command.Color), command.Bounds)
                Case DrawCommandKind.PushClip
                    target.PushClip(command.Bounds)
                Case DrawCommandKind.PopClip
                    target.PopClip()
                Case DrawCommandKind.DrawScaledLayer
                    ' The base target throws here, so this command needs a target that overrides
                    ' DrawScaledLayer.
                    target.DrawScaledLayer(command)
            End Select
        Next
    End Sub
End Module
