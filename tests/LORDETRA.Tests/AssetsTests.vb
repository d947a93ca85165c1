''' <summary>
''' Checks that batches replayed through FrameCanvas put clipped fills, sprites and text on the
''' right pixels, and that terrain and unit sprites report visible pixels. The artwork is built
''' once, lazily, in a temp folder and shared by both tests.
''' </summary>
Public Class AssetsTests
    Private Shared ReadOnly Assets As New Lazy(Of WindowsBitmapAssets)(Function() New WindowsBitmapAssets(IO.Path.Combine(IO.Path.GetTempPath(), "LORDETRA.Tests.Art")))

    <Fact>
    Public Sub ReplayDrawsSpriteTextRectangleInsideClip()
        Dim batch As New DrawingBatch()
        batch.Clear(Color.Black)
        batch.PushClip(New Rectangle(0, 0, 100, 60))
        batch.FillRectangle(New Rectangle(50, 40, 100, 50), Color.Red)
        batch.PopClip()
        batch.DrawSprite(TerrainArt.TileSprite(0, TerrainKind.Plains), New Rectangle(0, 100, 128, 128))
        batch.DrawText("LORDETRA", New Point(140, 10), "Arial", 20, Color.White)
        Using image As New Bitmap(300, 240)
            WindowsDrawing.Replay(batch, New FrameCanvas(image, Assets.Value), Assets.Value)
            Dim filled = image.GetPixel(60, 50)
            ' The red fill is 50..150 × 40..90, cut by the clip to 50..100 × 40..60. So (60,50) is
            ' red, while (60,70) lies outside the clip and stays black.
            Assert.True(filled.R > 64 AndAlso filled.G = 0 AndAlso filled.B = 0)
            Assert.Equal(Color.Black.ToArgb(), image.GetPixel(60, 70).ToArgb())
            ' (64,164) is the centre of the sprite's 128×128 rectangle at (0,100).
            Assert.NotEqual(Color.Black.ToArgb(), image.GetPixel(64, 164).ToArgb())
            ' Counts columns 140..259 that have a bright-red pixel in rows 10..39. White text
            ' includes such pixels, so more than 10 columns must light up.
            Dim lit = Enumerable.Range(140, 120).Count(Function(x) Enumerable.Range(10, 30).Any(Function(y) image.GetPixel(x, y).R > 128))
            Assert.True(lit > 10)
        End Using
    End Sub

    <Fact>
    Public Sub BuildsTerrainTilesAndUnitSprites()
        Dim art = Assets.Value
        Dim size As New Size(64, 64)
        Assert.True(art.IsSpritePixelVisible(TerrainArt.TileSprite(1, TerrainKind.Sea), size, New Point(32, 32)))
        Assert.False(art.IsSpritePixelVisible(TerrainArt.TileSprite(1, TerrainKind.Sea), size, New Point(0, 0)))
        Dim unit = UnitArt.GetSpriteId(1, UnitSpriteAnimation.Movement, 0)
        ' n runs over all 4096 cells as x = n Mod 64, y = n \ 64. At least one cell of the unit
        ' frame must be visible.
        Assert.Contains(Enumerable.Range(0, 64 * 64), Function(n) art.IsSpritePixelVisible(unit, size, New Point(n Mod 64, n \ 64)))
    End Sub
End Class
