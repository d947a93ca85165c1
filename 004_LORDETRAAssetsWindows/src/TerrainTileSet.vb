' Keeps a cache of terrain tile bitmaps keyed by integer sprite identifier, filled partly by
' registration calls and partly by GetBitmap, which renders any missing sprite from its identifier
' range or decoded form and stores it. Most rendered tiles go into the main dictionary, but
' beach-blended ground goes into a separate dictionary whose pixel total is tracked so it can be
' discarded and rebuilt. Renderers receive GetBitmap itself, so one request can recursively build
' the tiles it depends on. Water patterns use the colour ramp made by PrepareWaterPalette, and
' Dispose frees every bitmap the set holds, including ones handed to it.
Imports System.Drawing
Imports LORDETRA.Core
Imports LORDETRA.Terrain

''' <summary>
''' Terrain tile art cache, indexed by level and kind cell to sprite
''' identifier to bitmap. Sprites not yet registered are rendered on
''' first request, or blended with the beach transition, and the
''' result is memoised.
''' </summary>
Public NotInheritable Class TerrainTileSet
    Implements IDisposable

    ' Bitmaps keyed by sprite identifier; absent keys are rendered on
    ' demand by GetBitmap.
    Private ReadOnly bitmaps As New Dictionary(Of Integer, Bitmap)()

    ' Frame count of each animated sprite.
    Private ReadOnly frameCounts As New Dictionary(Of Integer, Integer)()

    ' Decoded pixel rows of the prism textures, keyed by sprite.
    Private ReadOnly prismTextures As New Dictionary(Of Integer, Integer())()

    ' Sampled sea colour ramp and baked palette strip.
    Private waterColors As Color()
    Private waterPaletteImage As Bitmap

    ' Tiles composited by blending, keyed by resulting sprite.
    Private ReadOnly blendedGround As New Dictionary(Of Integer, Bitmap)()

    ''' <summary>Asset files backing the bitmaps.</summary>
    Friend ReadOnly Files As New List(Of AssetEntry)()

    Friend ReadOnly Property WaterPalette As Bitmap
        Get
            Return waterPaletteImage
        End Get
    End Property

    ''' <summary>Resident bitmaps, listed as asset entries.</summary>
    Friend Sub CollectResident(result As List(Of AssetEntry))
        For Each entry In bitmaps
            ' Only the main dictionary is listed here; blended composites are reported separately
            ' through ResidentBlends.
            result.Add(WindowsBitmapAssets.ResidentSprite("Terrain", entry.Key, entry.Value))
        Next
    End Sub

    ''' <summary>Blended ground bitmaps, which live apart from the
    ''' dictionary so they can be discarded and rendered again.</summary>
    Friend ReadOnly Property ResidentBlends As IEnumerable(Of Bitmap)
        Get
            Return blendedGround.Values
        End Get
    End Property

    ''' <summary>Pixel volume of the blended ground bitmaps.</summary>
    Friend Property BlendPixels As Long

    ''' <summary>Registers a prism texture, keeping its pixel rows.</summary>
    Friend Sub AddPrismTexture(id As Integer, image As Bitmap)
        ' Dictionary.Add throws on a duplicate identifier, so each prism texture can be registered
        ' once only.
        bitmaps.Add(id, image)
        prismTextures.Add(id, TerrainTileBuilder.ReadPixels(image))
    End Sub

    ''' <summary>Pixel rows of a prism texture for one edge.</summary>
    Friend Function PrismTexturePixels(edge As Integer, rock As Boolean, tall As Boolean) As Integer()
        ' Throws KeyNotFoundException if the selected texture was never passed to AddPrismTexture;
        ' prism textures are not rendered on demand.
        Return prismTextures(TerrainArt.PrismTexture(edge, rock, tall))
    End Function

    ''' <summary>
    ''' Registers the frames of an animated plant, together with the
    ''' frames shown on remembered tiles.
    ''' </summary>
    Friend Sub SetPlantAnimation(kind As PlantKind, frames As Bitmap())
        For i = 0 To frames.Length - 1
            bitmaps.Add(TerrainArt.PlantSprite(kind, i), frames(i))
        Next

        For i = 0 To frames.Length - 1
            ' Each remembered frame is derived from the live frame with the same index, so both
            ' sprite sets have equal length.
            bitmaps.Add(TerrainArt.RememberedPlantSprite(kind, i), TerrainTileBuilder.RememberedPlant(frames(i)))
        Next

        ' The count is keyed by frame zero's identifier, which is the id GetFrameCount expects as
        ' its root.
        frameCounts.Add(TerrainArt.PlantSprite(kind, 0), frames.Length)
    End Sub

    ''' <summary>Frame count of the animated sprite rooted at the given identifier.</summary>
    Friend Function GetFrameCount(firstSpriteId As Integer, defaultCount As Integer) As Integer
        Dim count As Integer
        ' Sprites without a registered animation report the caller's default rather than failing.
        If Not frameCounts.TryGetValue(firstSpriteId, count) Then Return defaultCount
        Return count
    End Function

    ''' <summary>
    ''' Builds the sea colour ramp and the baked palette strip.
    ''' </summary>
    Friend Sub PrepareWaterPalette()
        ' The ramp is sampled from the first sea bed tile (offset 0 of the sea bed range),
        ' rendering it through GetBitmap if needed.
        waterColors = TerrainTileBuilder.SampleSeaColors(GetBitmap(TerrainArt.FirstSeaBed))
        waterPaletteImage = TerrainTileBuilder.CreateWaterPalette(waterColors)
    End Sub

    ''' <summary>
    ''' Gets or sets the bitmap of the tile of one level and kind.
    ''' </summary>
    Default Friend Property Tile(level As Integer, kind As TerrainKind) As Bitmap
        Get
            Return GetBitmap(TerrainArt.TileSprite(level, kind))
        End Get
        Set(value As Bitmap)
            ' Assignment through the indexer overwrites any existing entry instead of throwing as
            ' Add would.
            bitmaps(TerrainArt.TileSprite(level, kind)) = value
        End Set
    End Property

    ''' <summary>
    ''' Retrieves the bitmap of a sprite, rendering and memoising it on
    ''' first demand.
    ''' </summary>
    Friend Function GetBitmap(spriteId As Integer) As Bitmap
        Dim image As Bitmap = Nothing
        If bitmaps.TryGetValue(spriteId, image) Then Return image

        ' Blends are checked second because they are kept outside the main dictionary.
        If blendedGround.TryGetValue(spriteId, image) Then Return image

        ' Shore rocks and wildlife details.
        If spriteId >= TerrainArt.FirstShoreRocks AndAlso spriteId < TerrainArt.FirstShoreBank Then
            ' For example, offset 5 into the shore range gives ShoreRocks(5), while base plus 3 of
            ' the second range gives Wildlife(3); the first range covers 24 ids and the second 32.
            image = If(spriteId < TerrainArt.FirstWildlife,
                MapDetailArt.ShoreRocks(spriteId - TerrainArt.FirstShoreRocks),
                MapDetailArt.Wildlife(spriteId - TerrainArt.FirstWildlife))
            bitmaps.Add(spriteId, image)
            Return image
        End If

        If TerrainArt.IsShoreBank(spriteId) Then
            image = MapDetailArt.ShoreBank(spriteId - TerrainArt.FirstShoreBank)
        ElseIf spriteId >= TerrainArt.FirstSeaBed AndAlso spriteId < TerrainArt.FirstDepthFade Then
            ' Sea bed tiles.
            image = TerrainTileBuilder.SeaBed(spriteId - TerrainArt.FirstSeaBed, Tile(0, TerrainKind.Sea), Tile(0, TerrainKind.Beach))
        ElseIf spriteId >= TerrainArt.FirstDepthFade AndAlso spriteId < TerrainArt.PastDepthFade Then
            ' Depth fades of the water patterns.
            Dim fadedSpriteId = spriteId - TerrainArt.FirstDepthFade
            ' For example, spriteId base plus 130 gives fadedSpriteId 130, so it fades the sea bed
            ' tile at FirstSeaBed + 2 with step 2; the 512 ids map onto four source tiles with
            ' steps 0 to 127 each.
            image = TerrainTileBuilder.DepthFade(GetBitmap(TerrainArt.FirstSeaBed + 1 + fadedSpriteId \ 128), fadedSpriteId And 127)
        End If

        ' image is set only by one of the three branches above; otherwise it stays Nothing and the
        ' search continues.
        If image IsNot Nothing Then
            bitmaps.Add(spriteId, image)
            Return image
        End If

        ' Grass patch variants.
        If TerrainArt.IsGrassPatch(spriteId) Then
            ' Passing GetBitmap lets the painter fetch, and so recursively render, whatever other
            ' sprites it needs.
            image = GrassTileArt.PaintPatch(spriteId - TerrainArt.FirstGrassPatch, AddressOf GetBitmap)
            bitmaps.Add(spriteId, image)
            Return image
        End If

        ' Estuary art.
        If TerrainArt.IsEstuaryArt(spriteId) Then
            image = RouteTileArt.PaintEstuary(spriteId, AddressOf GetBitmap)
            bitmaps.Add(spriteId, image)
            Return image
        End If

        ' Procedural route tiles.
        If TerrainArt.IsRouteSprite(spriteId) Then
            ' Route identifiers are converted to offsets from FirstRouteSprite before painting.
            image = RouteTileArt.Paint(spriteId - TerrainArt.FirstRouteSprite, AddressOf GetBitmap, -1)
            bitmaps.Add(spriteId, image)
            Return image
        End If

        Dim groundSpriteId As Integer
        Dim level, textureId As Integer
        Dim repeats As Boolean
        Dim flipped As Integer

        ' Crushed and forest ground, optionally blended with the beach transition.
        Dim crushed = TerrainArt.TryDecodeCrushedGround(spriteId, groundSpriteId)
        ' With OrElse, the forest decode is tried only when the crushed decode fails;
        ' groundSpriteId comes from whichever one succeeded.
        If crushed OrElse TerrainArt.TryDecodeForestGround(spriteId, groundSpriteId) Then
            If TerrainArt.TryDecodeBeachBlend(groundSpriteId, level, textureId, repeats, flipped) Then
                Dim ground = If(crushed,
                    TerrainArt.CrushedGroundSprite(textureId),
                    TerrainArt.ForestGroundSprite(textureId))
                ' The sand tile of the decoded level provides the transition, and the crushed or
                ' forest ground for textureId is rendered first through GetBitmap.
                image = TerrainTileBuilder.BlendBeachGround(New HexTileGeometry(level), Tile(level, TerrainKind.Beach), GetBitmap(ground), repeats, flipped)
            Else
                ' Without a beach blend, the woodland tile is derived from the decoded ground
                ' sprite, which may itself be rendered recursively.
                image = TerrainTileBuilder.CreateWoodlandGround(GetBitmap(groundSpriteId), crushed)
            End If
        ElseIf TerrainArt.TryDecodeBeachBlend(spriteId, level, textureId, repeats, flipped) Then
            ' Unlike the branch above, the texture is read straight from the main dictionary, so
            ' it must already be registered or this throws.
            image = TerrainTileBuilder.BlendBeachGround(New HexTileGeometry(level), Tile(level, TerrainKind.Beach), bitmaps(textureId), repeats, flipped)
        End If

        If image IsNot Nothing Then
            blendedGround.Add(spriteId, image)
            ' Width times Height is computed as Long; a 72 by 72 tile adds 5184.
            BlendPixels += CLng(image.Width) * image.Height
            Return image
        End If

        If TerrainArt.IsWaterSprite(spriteId) Then
            Dim pattern = spriteId - TerrainArt.FirstWaterSpriteId

            ' Ids at or above FirstCoastWash sit past the depth fade range and become coast wash
            ' tiles; lower water ids become patterns.
            If spriteId >= TerrainArt.FirstCoastWash Then
                image = TerrainTileBuilder.CreateCoastWash(spriteId - TerrainArt.FirstCoastWash)
            Else
                ' The pattern is coloured with waterColors, which PrepareWaterPalette sets, so
                ' that call needs to come first.
                image = TerrainTileBuilder.CreateWaterPattern(pattern, GetBitmap(TerrainArt.FirstSeaBed), waterColors)
            End If

            bitmaps.Add(spriteId, image)
            Return image
        End If

        ' Reached when no range or decoder recognised the identifier.
        Throw New KeyNotFoundException($"Unknown terrain sprite {spriteId}.")
    End Function

    ''' <summary>
    ''' Registers a prepared transition bitmap.
    ''' </summary>
    Friend Sub AddTransition(spriteId As Integer, image As Bitmap)
        bitmaps.Add(spriteId, image)
    End Sub

    ''' <summary>
    ''' Discards the cached blended composites; they are rendered again
    ''' on demand.
    ''' </summary>
    Friend Sub ClearBeachBlends()
        ' Each blend is disposed before the clear, so a caller still holding one holds a disposed
        ' bitmap.
        For Each image In blendedGround.Values : image.Dispose() : Next
        blendedGround.Clear()
        BlendPixels = 0
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If waterPaletteImage IsNot Nothing Then waterPaletteImage.Dispose()
        ClearBeachBlends()

        ' Every bitmap in the main dictionary is disposed, including those handed in through the
        ' Tile setter, AddPrismTexture, SetPlantAnimation and AddTransition, so the set owns them.
        For Each image In bitmaps.Values : image.Dispose() : Next
        bitmaps.Clear()
        frameCounts.Clear()
    End Sub

End Class
