Public Class TerrainTests
    <Fact>
    Public Sub HexGeometryScalesWithZoomLevel()
        ' Size halves at each zoom step, so these imply 128 at level 0.
        Assert.Equal(512, New HexTileGeometry(-2).Size)
        Assert.Equal(16, New HexTileGeometry(3).Size)
        Dim base As New HexTileGeometry(0)
        Assert.Equal(96, base.RowStep)
        ' Insets are widest at the first and last rows and zero through the middle band, tracing
        ' the slanted hex edges.
        Assert.Equal({63, 43, 0, 0, 63}, {base.HorizontalInset(0), base.HorizontalInset(10), base.HorizontalInset(32),
            base.HorizontalInset(95), base.HorizontalInset(127)})
        ' At level 1 a 5-pixel length becomes 2, so the half pixel is dropped.
        Assert.Equal(2, New HexTileGeometry(1).ScalePixels(5))
    End Sub

    <Fact>
    Public Sub TerrainArtPicksTilesAndRoundTripsBeachBlends()
        Assert.Equal(524291, TerrainArt.TileSprite(1, TerrainKind.CrushedForest))
        Assert.Equal(TerrainArt.TileSprite(1, TerrainKind.Plains), TerrainArt.TileSprite(1, TerrainKind.Forest))
        Assert.Equal("Destroyed bridge", TerrainArt.DisplayName(TerrainKind.DestroyedBridge))

        ' Encodes four fields, then decodes them below to prove the round trip loses nothing.
        Dim id = TerrainArt.BeachBlendSprite(-1, 131, True, 5)
        Assert.Equal(102239, id)
        Dim level, grass, edges As Integer
        Dim sand As Boolean
        Assert.True(TerrainArt.TryDecodeBeachBlend(id, level, grass, sand, edges))
        Assert.Equal({-1, 131, 5}, {level, grass, edges})
        Assert.True(sand)
        ' An id of zero must not decode as a beach blend.
        Assert.False(TerrainArt.TryDecodeBeachBlend(id - 102239, level, grass, sand, edges))
    End Sub
End Class
