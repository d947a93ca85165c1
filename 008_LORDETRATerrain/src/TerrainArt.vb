' Packs all terrain art into one integer sprite-id space where each family of sprites owns a
' block, most block starts chained from the previous start plus its size, and most encoders add a
' zoom level, edge, six-bit side mask or variant to their block start. Decoders and range tests
' recognise ids by the same bounds, while the terrain predicates, neighbour lookup and tints help
' choose and draw them.
Imports System.Drawing

''' <summary>
''' Values are used in arithmetic: Forest and Beach scale sprite bases, and River, Road, Bridge and
''' DestroyedBridge in this order index the four route blocks, so reordering members moves sprite
''' ids.
''' </summary>
Public Enum TerrainKind
    Sea
    Plains
    Forest
    Unknown 'No visual data
    Beach
    CrushedForest
    River
    Road
    Bridge
    DestroyedBridge
End Enum

Public Module TerrainArt

    ''' <summary>
    ''' Sea is ground kind 0 and every other kind 1; TileSprite interleaves them so levels 0 to 3
    ''' take ids 0 to 7, just below the first tree id 8.
    ''' </summary>
    Private Const GroundKindCount As Integer = 2
    Private Const FirstTreeSpriteId As Integer = TerrainKind.Forest * 4
    Private Const FirstZoomInTileSpriteId As Integer = TerrainKind.Beach * 32
    Private Const FirstUnderstorySpriteId As Integer = 16 * 16
    Private Const FirstContourSpriteId As Integer = 300
    Private Const FirstCliffSpriteId As Integer = FirstContourSpriteId + 6
    Private Const FirstReliefGroundId As Integer = FirstCliffSpriteId + 6
    Private Const FirstTallCliffSpriteId As Integer = FirstReliefGroundId + 8
    Private Const FirstScreeSpriteId As Integer = FirstTallCliffSpriteId + 6
    Private Const FirstPrismTextureId As Integer = FirstScreeSpriteId + 6
    Private Const FirstPrismGroundId As Integer = FirstPrismTextureId + 12
    ''' <summary>
    ''' Ten elevation bands of six levels fill ids 344 to 403, so beach tiles start at 404.
    ''' </summary>
    Private Const FirstBeachSpriteId As Integer = FirstPrismGroundId +
        10 * 6
    Public Const FirstWaterSpriteId As Integer = FirstBeachSpriteId + 6
    Public Const WaterPaletteRows As Integer = 64
    Public Const WaterSpriteCount As Integer = 64
    Private Const FirstUpperPrismGroundId As Integer =
        FirstWaterSpriteId + WaterSpriteCount
    Private Const FirstBeachBlendId As Integer = FirstUpperPrismGroundId + 960
    ''' <summary>
    ''' Crushed-ground ids run from 524288 to 1048575.
    ''' </summary>
    Private Const ReservedGroundIds As Integer = 1024 * 512
    Private Const FirstForestGroundId As Integer = 1024 * 1024 * 1024
    ''' <summary>
    ''' Four 4096-id route blocks follow, one per kind from River to DestroyedBridge; tall prism
    ''' textures take the six ids after them, hence the 6 in FirstGrassTuft.
    ''' </summary>
    Public Const FirstRouteSprite As Integer = FirstForestGroundId + 1024 * 1024
    Public Const FirstGrassTuft As Integer = FirstRouteSprite + 4 * 4096 + 6
    Public Const TuftVariants As Integer = 4
    Public Const FirstGrassPatch As Integer = FirstGrassTuft + 2 * TuftVariants
    Public Const PatchVariants As Integer = 16
    Public Const FirstMiniBush As Integer = FirstGrassPatch + 6 * PatchVariants
    Public Const FirstEstuary As Integer = FirstMiniBush + 32
    Public Const FirstMouthPlume As Integer = FirstEstuary + 6 * 64
    Public Const FirstShoreRocks As Integer = FirstMouthPlume + 64
    Public Const ShoreRockVariations As Integer = 4
    Public Const FirstWildlife As Integer = FirstShoreRocks + 6 * ShoreRockVariations
    Public Const WildlifeFrames As Integer = 4
    Public Const WildlifeSpriteCount As Integer = 8 * WildlifeFrames
    Public Const FirstShoreBank As Integer = FirstWildlife + WildlifeSpriteCount
    Public Const FirstSeaBed As Integer = FirstShoreBank + 24
    Public Const FirstDepthFade As Integer = FirstSeaBed + 5
    Public Const PastDepthFade As Integer = FirstDepthFade + 512
    Public Const FirstCoastWash As Integer = PastDepthFade
    Public Const CoastWashCount As Integer = 24
    Public Const LowestPrismColorBand As Integer = -3
    Public Const HighestPrismColorBand As Integer = 9
    Public Const TileCount As Integer = 18
    Public Const TreeWidth As Integer = 64
    Public Const TreeHeight As Integer = 96
    Public Const TreeFrameCount As Integer = 4
    Public Const PlantKindCount As Integer = 3
    Public Const PlantFrameCount As Integer = 4
    Public Const PlantSpriteCount As Integer = PlantKindCount * PlantFrameCount
    ''' <summary>
    ''' This evaluates to 263, the last bush id.
    ''' </summary>
    Public Const LastPlantSpriteId As Integer = FirstUnderstorySpriteId +
        (PlantKindCount - 1) * PlantFrameCount - 1

    Public ReadOnly FogTint As Color = Color.FromArgb(94, 43, 48, 52)

    Public Function ForestGroundSprite(groundId As Integer) As Integer
        Return TerrainArt.FirstForestGroundId + groundId
    End Function

    Public Function CrushedGroundSprite(groundId As Integer) As Integer
        Return TerrainArt.ReservedGroundIds + groundId
    End Function

    ''' <summary>
    ''' Inverts CrushedGroundSprite for ground ids 0 to 524287.
    ''' </summary>
    Public Function TryDecodeCrushedGround(spriteId As Integer,
        ByRef groundId As Integer) As Boolean
        If spriteId < ReservedGroundIds OrElse
            spriteId >= ReservedGroundIds + 1024 * 512 Then
            Return False
        End If

        groundId = spriteId - ReservedGroundIds
        Return True
    End Function

    Public Function TryDecodeForestGround(spriteId As Integer,
        ByRef groundId As Integer) As Boolean
        ' The 524288-id window stops short of FirstRouteSprite, so route ids never decode as
        ' forest ground.
        If spriteId < TerrainArt.FirstForestGroundId OrElse
            spriteId >= TerrainArt.FirstForestGroundId + 1024 * 512 Then
            Return False
        End If

        groundId = spriteId - TerrainArt.FirstForestGroundId
        Return True
    End Function

    Public Function IsRiver(kind As TerrainKind) As Boolean
        Return kind = TerrainKind.River OrElse
            kind = TerrainKind.DestroyedBridge
    End Function

    Public Function CarriesRoad(kind As TerrainKind) As Boolean
        Return kind = TerrainKind.Road OrElse
            kind = TerrainKind.Bridge
    End Function

    Public Function RiverChannel(kind As TerrainKind) As Boolean
        Return IsRiver(kind) OrElse kind = TerrainKind.Bridge
    End Function

    'Sea, rivers and their bridges all sit at the water table
    Public Function AtWaterLevel(kind As TerrainKind) As Boolean
        Return kind = TerrainKind.Sea OrElse RiverChannel(kind)
    End Function

    'Grass patches drawn from the habitat of the tile's terrain; beach patches
    'sit on one of the dry beach edges
    Public Function GrassPatchSprite(kind As TerrainKind, column As Integer,
        row As Integer, seed As Integer,
        Optional dryBeachEdges As Integer = 63) As Integer
        ' Sea, Unknown and any other unlisted kind return -1.
        Dim habitat As GrassHabitat
        Select Case kind
            Case TerrainKind.Plains : habitat = GrassHabitat.Meadow
            Case TerrainKind.Forest : habitat = GrassHabitat.Woodland
            Case TerrainKind.River, TerrainKind.Road, TerrainKind.Bridge,
                TerrainKind.DestroyedBridge : habitat = GrassHabitat.Verge
            Case TerrainKind.CrushedForest : habitat = GrassHabitat.Trampled
            Case TerrainKind.Beach : habitat = GrassHabitat.Dune
            Case Else : Return -1
        End Select

        Dim firstPatch As Integer = FirstGrassPatch +
            habitat * PatchVariants
        ' A 31-bit hash of seed, column and row makes the pick repeatable per tile; the masks keep
        ' h and hash non-negative, so Mod and And stay in range even for negative inputs.
        Dim h As Long = (CLng(seed) + column * 73856093L + row * 19349663L) And
            2147483647L
        h = ((h Xor (h >> 13)) * 1274126177L) And 2147483647L
        Dim hash As Integer = CInt(h Xor (h >> 16))

        ' Beach patches start at side hash Mod 6 and walk the sides in order until one is set in
        ' dryBeachEdges; the default 63 sets all six, so the first side wins, and a mask with none
        ' of the low six bits gives -1. With hash 14 and edges 0b001100 side 2 is tried first, is
        ' set, and gives firstPatch + 8 + 2.
        If kind = TerrainKind.Beach Then
            For i As Integer = 0 To 5
                Dim side As Integer = (hash Mod 6 + i) Mod 6
                If (dryBeachEdges And (1 << side)) <> 0 Then _
                    Return firstPatch + side * TuftVariants + (hash And 3)
            Next
            Return -1
        End If

        Return firstPatch + (hash And (PatchVariants - 1))
    End Function

    Public Function IsGrassPatch(spriteId As Integer) As Boolean
        ' The range ends with the Dune block, which spans six sides of four variants rather than
        ' 16 ids.
        Return spriteId >= FirstGrassPatch AndAlso
            spriteId < FirstGrassPatch + GrassHabitat.Dune * PatchVariants +
            6 * TuftVariants
    End Function

    Public Function IsShoreBank(sprite As Integer) As Boolean
        Return sprite >= FirstShoreBank AndAlso sprite < FirstSeaBed
    End Function

    Public Function IsEstuaryArt(id As Integer) As Boolean
        Return id >= FirstEstuary AndAlso id < FirstShoreRocks
    End Function

    Public Function IsRouteSprite(spriteId As Integer) As Boolean
        Return spriteId >= FirstRouteSprite AndAlso
            spriteId < FirstRouteSprite + 4 * 4096
    End Function

    Public Function RouteSprite(kind As TerrainKind, riverEdges As Integer,
        roadEdges As Integer) As Integer
        ' Kind picks the 4096-id block, riverEdges fills bits 6 to 11 and roadEdges bits 0 to 5;
        ' both must be 0 to 63 and kind River to DestroyedBridge for IsRouteSprite to recognise
        ' the result. Bridge with river mask 9 and road mask 18 gives FirstRouteSprite + 8192 +
        ' 576 + 18.
        Return FirstRouteSprite + ((kind - TerrainKind.River) << 12) +
            (riverEdges << 6) + roadEdges
    End Function

    Public Function DirtRoadSprite(edges As Integer, x As Integer,
        y As Integer) As Integer
        ' Xor binds looser than the arithmetic, so products and quotients are formed first; the
        ' low two bits pick one of four variants, which RouteSprite stores in the river-edge slot.
        ' At x 2, y 1 this is 102 Xor 37 = 67, variant 3.
        Dim [variant] As Integer = (x * 51 Xor y * 37 Xor x \ 3 Xor y \ 2) And 3
        Return RouteSprite(TerrainKind.Road, [variant], edges)
    End Function

    Public Function DisplayName(kind As TerrainKind) As String
        If kind = TerrainKind.DestroyedBridge Then Return "Destroyed bridge"
        Return If(kind = TerrainKind.CrushedForest, "Crushed forest",
            kind.ToString())
    End Function

    Public Function TileSprite(level As Integer, kind As TerrainKind) As Integer
        ' Crushed forest reuses the plains tile moved into the crushed-ground block, and forest
        ' draws plains ground; at level 1 these give 524291 and 3.
        If kind = TerrainKind.CrushedForest Then
            Return CrushedGroundSprite(TileSprite(level, TerrainKind.Plains))
        ElseIf kind = TerrainKind.Forest Then
            Return TileSprite(level, TerrainKind.Plains)
        ElseIf kind = TerrainKind.Beach Then
            Return FirstBeachSpriteId + level - HexTileGeometry.ClosestZoomLevel
        End If

        Dim groundKind As Integer = If(kind <> TerrainKind.Sea, 1, 0)
        If level < 0 Then
            ' Level -1 maps to 128 or 129 and level -2 to 130 or 131; levels 0 to 3 below map to 0
            ' through 7.
            Return FirstZoomInTileSpriteId + (-level - 1) * 2 + groundKind
        End If
        Return level * 2 + groundKind
    End Function

    Public Function WaterSprite(seaEdges As Integer) As Integer
        Return FirstWaterSpriteId + seaEdges
    End Function

    Public Function IsWaterSprite(spriteId As Integer) As Boolean
        Return (spriteId >= FirstWaterSpriteId AndAlso
            spriteId < FirstUpperPrismGroundId) OrElse
            (spriteId >= FirstCoastWash AndAlso
            spriteId < FirstCoastWash + CoastWashCount)
    End Function

    Public Function BeachBlendSprite(level As Integer, grassSprite As Integer,
        sandSide As Boolean, edges As Integer) As Integer
        ' Each grass sprite owns six frames, one per zoom level, of 128 ids each: bit 6 flags the
        ' sand side and bits 0 to 5 hold the edge mask. Level -1, grass sprite 131, sand side and
        ' edges 5 give frame 787 and id 1434 + 100736 + 64 + 5 = 102239, which TryDecodeBeachBlend
        ' splits back into the same values.
        Dim frame As Integer = grassSprite * 6 + level -
            HexTileGeometry.ClosestZoomLevel
        Return FirstBeachBlendId + frame * 128 +
            If(sandSide, 64, 0) + edges
    End Function

    Public Function TryDecodeBeachBlend(id As Integer, ByRef level As Integer,
        ByRef grassSprite As Integer, ByRef sandSide As Boolean,
        ByRef edges As Integer) As Boolean
        ' Only grass sprites 0 to 491 decode; a round trip also needs level -2 to 3 and edges 0 to
        ' 63 when encoding.
        If id < FirstBeachBlendId OrElse
            id >= FirstBeachBlendId + 492 * 6 * 128 Then Return False

        Dim rel As Integer = id - FirstBeachBlendId
        edges = rel And 63
        sandSide = (rel And 64) <> 0
        Dim frame As Integer = rel \ 128
        level = frame Mod 6 + HexTileGeometry.ClosestZoomLevel
        grassSprite = frame \ 6
        Return True
    End Function

    Public Function TreeSprite(frame As Integer) As Integer
        Return PlantSprite(PlantKind.Tree, frame)
    End Function

    Public Function ContourSprite(edge As Integer) As Integer
        Return FirstContourSpriteId + edge
    End Function

    Public Function CliffSprite(edge As Integer,
        Optional tall As Boolean = False) As Integer
        Return If(tall, FirstTallCliffSpriteId, FirstCliffSpriteId) + edge
    End Function

    Public Function ScreeSprite(edge As Integer) As Integer
        Return FirstScreeSpriteId + edge
    End Function

    Public Function ReliefGroundSprite(level As Integer) As Integer
        Return FirstReliefGroundId + level - HexTileGeometry.ClosestZoomLevel
    End Function

    Public Function PrismTexture(edge As Integer, rock As Boolean,
        Optional tall As Boolean = False) As Integer
        ' Tall textures ignore rock and use the six ids right after the route blocks.
        If tall Then Return FirstRouteSprite + 4 * 4096 + edge
        Return FirstPrismTextureId + If(rock, 6, 0) + edge
    End Function

    Public Function PrismGroundSprite(level As Integer,
        elevation As Integer) As Integer
        ' Elevations 7, 8 and 9 or higher get their own bands after the water ids; anything up to
        ' 6 is clamped at -3 and shifted to bands 0 to 9. Elevation 2 at level 0 falls in band 5,
        ' giving 344 + 30 + 2 = 376.
        If elevation > 6 Then
            Return FirstUpperPrismGroundId + (Math.Min(9, elevation) -
                7) * 6 + level - HexTileGeometry.ClosestZoomLevel
        End If

        Dim elevationLevel As Integer = Math.Max(LowestPrismColorBand,
            Math.Min(HighestPrismColorBand,
            elevation)) - LowestPrismColorBand
        Return FirstPrismGroundId + elevationLevel * 6 + level -
            HexTileGeometry.ClosestZoomLevel
    End Function

    Public Function ElevationTint(height As Integer) As Color
        If height = 0 Then Return Color.Transparent

        ' Alpha grows 14 per unit of height from 18 and caps at 100, reached from height 6;
        ' positive and negative heights differ only in RGB.
        Dim alpha As Integer = CInt(Math.Min(100,
            18 + 14 * Math.Abs(CDbl(height))))
        If height > 0 Then Return Color.FromArgb(alpha, 224, 208, 137)
        Return Color.FromArgb(alpha, 53, 109, 124)
    End Function

    'Sides of a tile are enumerated 0..5 starting at the north-east, each
    'shared by two tiles
    Public Function NeighborAcrossEdge(column As Integer, row As Integer,
        edge As Integer) As Point
        ' Odd rows sit half a tile to the right, so diagonal neighbours shift one column on odd
        ' rows, and row And 1 treats negative odd rows as odd too. From (3, 2) edge 0 gives (3,
        ' 1), and from (3, 1) edge 3 leads back to (3, 2); any edge other than 0 to 4 is taken as
        ' 5.
        Dim shift As Integer = row And 1

        Select Case edge
            Case 0 : Return New Point(column + shift, row - 1)
            Case 1 : Return New Point(column + 1, row)
            Case 2 : Return New Point(column + shift, row + 1)
            Case 3 : Return New Point(column + shift - 1, row + 1)
            Case 4 : Return New Point(column - 1, row)
            Case Else : Return New Point(column + shift - 1, row - 1)
        End Select
    End Function

    Public Function PlantSprite(kind As PlantKind, frame As Integer) As Integer
        ' Frames past the tree frame count map to distinct odd negative ids: -1 for a tree at
        ' frame 4, -3 and -5 for the other kinds, then -7 onward for frame 5.
        If frame >= TreeFrameCount Then
            Return -1 - 2 * ((frame - TreeFrameCount) * PlantKindCount + kind)
        End If
        If kind = PlantKind.Tree Then Return FirstTreeSpriteId + frame
        Return FirstUnderstorySpriteId +
            (kind - 1) * PlantFrameCount + frame
    End Function

    Public Function RememberedPlantSprite(kind As PlantKind,
        frame As Integer) As Integer
        ' Counts down from Integer.MaxValue, three ids per frame, so each non-negative frame and
        ' kind gets its own id.
        Return Integer.MaxValue - frame * PlantKindCount - kind
    End Function

    Public Function PlantWidth(kind As PlantKind) As Integer
        Select Case kind
            Case PlantKind.SmallTree : Return 32
            Case PlantKind.Bush : Return 40
            Case Else : Return TreeWidth
        End Select
    End Function

    Public Function PlantHeight(kind As PlantKind) As Integer
        Select Case kind
            Case PlantKind.SmallTree : Return 48
            Case PlantKind.Bush : Return 24
            Case Else : Return TreeHeight
        End Select
    End Function
End Module
