' Serves every bitmap the renderer draws. GetSprite maps a sprite id to one of several sources:
' lazily recoloured settlements, howling dogs, embedded scene and portrait PNGs, unit frames or
' terrain tiles. The other getters derive faded, tinted, outlined, masked, text, projected and
' water bitmaps from those sources and cache them in dictionaries keyed by their inputs. Permanent
' sprites stay in arrays and the scenes dictionary until Dispose. ClearGeneratedArtwork empties
' all derived caches together and bumps cacheGeneration, so earlier inventory rows stop previewing
' disposed images. TrimGeneratedArtwork enforces the count and pixel limits, and Rebuild swaps in
' new terrain and unit sets only after both have been built.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports System.Text
Imports LORDETRA.Terrain

Public NotInheritable Class WindowsBitmapAssets
Inherits LORDETRA.Core.ArtworkServiceBase
    ''' <summary>
    ''' Inventory row for a generated bitmap. It holds the bitmap only weakly, so a listing never
    ''' keeps a cache entry alive. It also records the cache generation that was current when the
    ''' row was made, so PreviewBitmap can refuse a bitmap that a later clear has disposed.
    ''' </summary>
    Private NotInheritable Class CachedPicture
    Inherits LORDETRA.Core.AssetEntry
        Friend ReadOnly Image As WeakReference(Of Bitmap)
        Friend ReadOnly Generation As Long

        Friend Sub New(name As String, group As String, picture As Bitmap, generation As Long)
            ' The detail text counts four bytes per pixel, widened to Long before multiplying; a
            ' 128 x 96 bitmap reads "128 x 96 px / 49,152 pixel bytes".
            MyBase.New(name, $"{picture.Width} x {picture.Height} px  /  {CLng(picture.Width) * picture.Height * 4:N0} pixel bytes", "", Nothing, group)
            Me.Image = New WeakReference(Of Bitmap)(picture)
            Me.Generation = generation
        End Sub

        ''' <summary>
        ''' Always true here; whether a preview image is actually returned is decided by
        ''' PreviewBitmap.
        ''' </summary>
        Public Overrides ReadOnly Property HasPreview As Boolean
            Get
                Return True
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Returns the bitmap to preview for an inventory row, or Nothing. Plain rows preview through
    ''' GetSprite when they carry a sprite id. Cached rows return their weak target only while their
    ''' generation still matches, because ClearGeneratedArtwork disposes every cached bitmap and
    ''' bumps the generation.
    ''' </summary>
    Friend Function PreviewBitmap(entry As LORDETRA.Core.AssetEntry) As Bitmap
        Dim picture = TryCast(entry, CachedPicture)
        If picture Is Nothing Then Return If(entry.Sprite.HasValue, GetSprite(entry.Sprite.Value), Nothing)

        Dim image As Bitmap = Nothing
        ' A stale generation or a collected target leaves image as Nothing.
        If picture.Generation = cacheGeneration Then picture.Image.TryGetTarget(image)
        Return image
    End Function

    ''' <summary>
    ''' With resident set, lists every in-memory cache bitmap by bitmap, each cache followed by a
    ''' summary row, then the permanent sprites and the resident parts of the terrain and unit sets.
    ''' Otherwise it lists the files and sheets those sets come from. Embedded scenes and portraits
    ''' appear in both modes, but only loaded ones when resident.
    ''' </summary>
    Public Overrides Function Inventory(resident As Boolean) As List(Of LORDETRA.Core.AssetEntry)
        Dim rows As New List(Of LORDETRA.Core.AssetEntry)
        If resident Then
            AddCache(rows, "Text bitmaps", textImages.Values)
            AddCache(rows, "Solid fills", solidImages.Values)
            AddCache(rows, "Opacity masks", opacityMasks.Values)
            AddCache(rows, "Selection outlines", spriteOutlines.Values)
            AddCache(rows, "Faded sprites", fadedSprites.Values)
            AddCache(rows, "Landscape tints", landscapeSprites.Values)
            AddCache(rows, "Projected surfaces", surfaces.Values)
            AddCache(rows, "Projected prisms", prisms.Values)
            ' Only each water tile's output bitmap is listed, not its index array.
            AddCache(rows, "Animated water", waterImages.Values.Select(Function(w) w.Image))
            ' Alpha arrays hold one byte per pixel, so their total length is their byte count.
            rows.Add(New LORDETRA.Core.AssetEntry("Hit-test masks", $"{spriteAlpha.Count} arrays  /  {spriteAlpha.Values.Sum(Function(a) a.LongLength):N0} bytes", "", Nothing, "Cache overview"))

            For i = 0 To settlementImages.Length - 1
                ' Inverts the slot mapping of SettlementSprite: slots 0 to 15 are sprites 176 to
                ' 191 and slots 16 to 19 are sprites 200 to 203.
                Dim sprite = If(i < 16, 176 + i, 200 + i - 16)
                If settlementImages(i) IsNot Nothing Then rows.Add(ResidentSprite("Settlements", sprite, settlementImages(i)))
            Next
            For i = 0 To howlingDogs.Length - 1
                ' Slot i holds sprite 122 + i, the same range GetSprite tests for dogs.
                If howlingDogs(i) IsNot Nothing Then rows.Add(ResidentSprite("Howling dogs", 122 + i, howlingDogs(i)))
            Next
            terrain.CollectResident(rows)
            ' The water palette belongs to the terrain set, so it is grouped under Terrain but
            ' still tagged with the generation for preview.
            rows.Add(New CachedPicture("Water palette", "Terrain", terrain.WaterPalette, cacheGeneration))
            AddCache(rows, "Ground blends", terrain.ResidentBlends)
            units.CollectResident(rows)
        Else
            rows.AddRange(terrain.Files)
            rows.AddRange(units.Sheets.Values)
        End If

        For Each scene In sceneNames
            AddEmbedded(rows, resident, $"GameScene.{scene.Value}.png", scene.Key, scenes.ContainsKey(scene.Key))
        Next
        For i = 0 To portraits.Length - 1
            ' Portrait slot i is sprite 76 + i, matching the portrait range in GetSprite.
            AddEmbedded(rows, resident, $"UnitPortrait.{PortraitNames(i)}.png", 76 + i, portraits(i) IsNot Nothing)
        Next
        ' The leader-head sheet is listed only as a source, never as resident, since no field here
        ' keeps it.
        If Not resident Then rows.Add(New LORDETRA.Core.AssetEntry("UnitSprites.LeaderHeads.png", "Used while generating leader sheets, then released.", GetType(WindowsBitmapAssets).Assembly.Location, Nothing, "Embedded art"))
        Return rows
    End Function

    ''' <summary>
    ''' Adds one row for an embedded PNG. The sprite id is attached only when the bitmap is already
    ''' loaded, so previewing an unloaded row through PreviewBitmap cannot trigger a load via
    ''' GetSprite.
    ''' </summary>
    Private Shared Sub AddEmbedded(rows As List(Of LORDETRA.Core.AssetEntry), residentOnly As Boolean, name As String, id As Integer, loaded As Boolean)
        If residentOnly AndAlso Not loaded Then Return

        rows.Add(New LORDETRA.Core.AssetEntry(name, If(loaded, $"Resident  /  sprite {id}", "Embedded  /  loaded on first use"),
            GetType(WindowsBitmapAssets).Assembly.Location, If(loaded, CType(id, Integer?), Nothing), "Embedded art"))
    End Sub

    Friend Shared Function ResidentSprite(group As String, id As Integer, image As Bitmap) As LORDETRA.Core.AssetEntry
        Return New LORDETRA.Core.AssetEntry($"{group} / sprite {id}", $"{image.Width} x {image.Height} px", "", id, group)
    End Function

    ''' <summary>
    ''' Adds one CachedPicture per bitmap, numbered from 1 within the cache, then a summary row
    ''' whose size counts four bytes per pixel divided by 1,048,576 for MiB; an empty cache still
    ''' gets a summary reading 0 bitmaps.
    ''' </summary>
    Private Sub AddCache(rows As List(Of LORDETRA.Core.AssetEntry), name As String, images As IEnumerable(Of Bitmap))
        Dim count = 0
        Dim bytes = 0L
        For Each image In images
            count += 1
            bytes += CLng(image.Width) * image.Height * 4
            rows.Add(New CachedPicture($"{name} / {count}", name, image, cacheGeneration))
        Next
        rows.Add(New LORDETRA.Core.AssetEntry(name, $"{count:N0} bitmaps  /  {bytes / 1048576.0:F2} MiB of pixels", "", Nothing, "Cache overview"))
    End Sub
    ''' <summary>
    ''' Embedded portrait resource names in sprite order; entry i is sprite 76 + i, so this table's
    ''' length sets both the portrait id range in GetSprite and the size of the portraits array.
    ''' </summary>
    Private Shared ReadOnly PortraitNames() As String = {
        "Infantry", "LizardousDog", "Truck", "MonstrousCondor",
        "Max", "Bob", "Karim", "Tarzan", "Brutus", "Cronos",
        "Rex", "Monstrosaurus", "HeavyHippo", "Char", "Lizi",
        "Arlie", "MegaRocky", "Riveter", "Dynamo", "CoilGun",
        "ForemanNine", "MissHertz", "LandingCraft", "PatrolCutter", "RaftTurtle", "ReptiloidOrca", "ReedBarge", "TuskRam",
        "GearFerry",
        "ArcMonitor"}
    ''' <summary>
    ''' Sprite ids served from embedded scene PNGs, each loaded on first request into scenes;
    ''' GetSprite checks this table before the portrait, unit and terrain ranges.
    ''' </summary>
    Private Shared ReadOnly sceneNames As New Dictionary(Of Integer, String) From {
        {112, "IslandShore"}, {113, "CoastalField"}, {114, "Base"},
        {115, "Mirage"}, {116, "VictoryGuard"},
        {117, "BaseFront"}, {118, "Chest"}, {119, "Coin"},
        {120, "Village"}, {121, "VillageFront"},
        {192, "JuniorGeneral"},
        {193, "BattlePlains"}, {194, "BattleForest"},
        {195, "BattleCrushed"}, {196, "BattleBeach"}, {197, "BattleSea"},
        {198, "Sandbags"}, {199, "MonstrousNewWorld"},
        {204, "IntroDawn"}, {205, "IntroDay"}, {206, "IntroNight"},
        {207, "IntroSun"}, {208, "IntroSunBlink"}, {209, "IntroMoon"},
        {210, "IntroCloud1"}, {211, "IntroCloud2"},
        {212, "IntroCloud3"}, {213, "IntroCloud4"},
        {214, "IntroSalute"}, {215, "IntroSpeech"}, {216, "IntroBang"},
        {217, "IntroRays"}, {218, "IntroRaysFading"},
        {219, "AzureHarbour"}, {220, "AzureMillers"}, {221, "AzureDockCrew"}}
    ''' <summary>
    ''' Lazily recoloured settlement sprites, indexed by the slot computed in SettlementSprite; a
    ''' trim leaves them, only Dispose releases them.
    ''' </summary>
    Private ReadOnly settlementImages(19) As Bitmap
    ''' <summary>
    ''' Trim threshold for the combined count of text, solid, outline and faded bitmaps.
    ''' </summary>
    Private Const GeneratedCacheLimit = 256
    ''' <summary>
    ''' Trim threshold applied separately to landscape tints and to opacity masks.
    ''' </summary>
    Private Const MaskCacheLimit = 512
    ''' <summary>
    ''' Transparent border added on each side of an outline bitmap; it equals the two-pixel reach of
    ''' the kernel in CreateSpriteOutline, so the glow is never cut off.
    ''' </summary>
    Friend Const SpriteOutlineMargin = 2
    ' The colour of each settlement's pitched roof.
    Private Shared ReadOnly roofPaint() As Color = {
        Color.FromArgb(183, 130, 74), Color.FromArgb(184, 94, 79),
        Color.FromArgb(115, 146, 91), Color.FromArgb(203, 143, 89),
        Color.FromArgb(62, 148, 121), Color.FromArgb(107, 134, 161)}

    ''' <summary>
    ''' Builds and caches one settlement sprite. The slot splits into a style (slot \ 2, 0 to 9) and
    ''' a half (an odd slot is the front). Styles 0 to 5 recolour village sprites 120/121 with their
    ''' roof paint, and styles 6 to 9 recolour base sprites 114/117 with a fixed colour each. For
    ''' example, sprite 187 is slot 11: style 5, front, so it paints sprite 121 with the last roof
    ''' colour.
    ''' </summary>
    Private Function SettlementSprite(id As Integer) As Bitmap
        Dim index = If(id >= 200, 16 + id - 200, id - 176)
        If settlementImages(index) IsNot Nothing Then Return settlementImages(index)

        Dim style = index \ 2
        Dim front = (index And 1) <> 0
        Dim isBase = style >= roofPaint.Length
        Dim source = GetSprite(If(isBase, If(front, 117, 114), If(front, 121, 120)))
        ' Works on a premultiplied 32bpp copy, so the shared source sprite is only read, never
        ' modified.
        Dim image = source.Clone(New Rectangle(Point.Empty, source.Size), PixelFormat.Format32bppPArgb)
        ' Styles 6 and 7 take the two fixed base colours here; styles 8 and 9 replace them on the
        ' next lines.
        Dim paint = If(isBase, If(style = 6, Color.FromArgb(92, 171, 211), Color.FromArgb(199, 101, 77)), roofPaint(Math.Min(style, 5)))
        If style = 8 Then paint = LORDETRA.Core.UnitArt.HippoColor
        If style = 9 Then paint = Color.FromArgb(65, 155, 144)
        For y = 0 To image.Height - 1
            For x = 0 To image.Width - 1
                Dim pixel = source.GetPixel(x, y)
                ' Fully transparent pixels keep their cloned value.
                If pixel.A = 0 Then Continue For

                Dim amount As Double
                If isBase Then
                    ' The outer test is a diamond centred on (64, 61) whose vertical half-width is
                    ' half its horizontal one. Pixels outside it, and every front pixel, take the
                    ' strong 0.83 blend; the rest take 0.27.
                    Dim outer = Math.Abs(x - 64) + 2 * Math.Abs(y - 61) > 97
                    amount = If(front OrElse outer, 0.83, 0.27)
                Else
                    ' AndAlso binds tighter than OrElse, so the roof is the band above y 67 from x
                    ' 43 rightward, or anything above y 99 outside columns 59 to 79.
                    Dim roof = y < 67 AndAlso x >= 43 OrElse y < 99 AndAlso (x < 59 OrElse x > 79)
                    ' Skips greenish pixels on the back sprite, where green nearly matches or
                    ' exceeds red and clearly exceeds blue. It also skips, on either sprite,
                    ' pixels dark in both red and green. Skipped pixels keep their original
                    ' colour.
                    If Not front AndAlso pixel.G >= pixel.R - 6 AndAlso pixel.B < pixel.G - 18 OrElse pixel.R < 78 AndAlso pixel.G < 75 Then Continue For
                    amount = If(front, 0.43, If(roof, 0.83, 0.27))
                End If
                ' A weighted brightness scaled so a grey of 145 gives light 1.0; brighter pixels
                ' push the paint above its own value, which Painted then clamps.
                Dim light = (pixel.R * 0.32 + pixel.G * 0.54 + pixel.B * 0.14) / 145.0
                image.SetPixel(x, y, Color.FromArgb(pixel.A, Painted(pixel.R, paint.R, light, amount),
                    Painted(pixel.G, paint.G, light, amount), Painted(pixel.B, paint.B, light, amount)))
            Next
        Next
        ' Roof ornaments go only on back village sprites, after recolouring, so they keep their
        ' own colours.
        If Not front AndAlso Not isBase Then DrawRoofDetail(image, style)
        ' Back sprites of style 9 get two dark posts at x 46 and 76, with copper bands every four
        ' rows and a light cap.
        If style = 9 AndAlso Not front Then
            Using layer = Graphics.FromImage(image)
                Using copper As New SolidBrush(Color.FromArgb(201, 142, 72))
                    For Each x In {46, 76}
                        layer.FillRectangle(Brushes.DarkSlateGray, x, 33, 5, 21)
                        For y = 33 To 46 Step 4
                            layer.FillRectangle(copper, x - 2, y, 9, 2)
                        Next
                        layer.FillRectangle(Brushes.LightCyan, x + 1, 30, 3, 3)
                    Next
                End Using
            End Using
        End If
        ' Cached for the life of the object; ClearGeneratedArtwork does not touch this array.
        settlementImages(index) = image
        Return image
    End Function

    ''' <summary>
    ''' Blends the original channel toward the paint scaled by the pixel's light, clamped at 255.
    ''' Example: original 145, paint 183, light 1.0 and amount 0.83 give 145 x 0.17 + 183 x 0.83 =
    ''' 176.54, which CInt rounds to 177.
    ''' </summary>
    Private Shared Function Painted(original As Integer, paint As Integer, light As Double, amount As Double) As Integer
        Return CInt(Math.Min(255.0, original * (1.0 - amount) + paint * light * amount))
    End Function

    ''' <summary>
    ''' Draws a fixed ornament for village styles 0 to 5 in sprite pixel coordinates, using the
    ''' style's roof colour as the accent; other styles draw nothing. The accent brush reads
    ''' roofPaint(style) before the Select, so callers must pass a style below 6, as
    ''' SettlementSprite does.
    ''' </summary>
    Private Shared Sub DrawRoofDetail(image As Bitmap, style As Integer)
        Using layer = Graphics.FromImage(image)
            Using dark As New SolidBrush(Color.FromArgb(76, 58, 47)),
                  sage As New SolidBrush(Color.FromArgb(222, 194, 143)),
                  accent As New SolidBrush(roofPaint(style))
                Select Case style
                    Case 0
                        For i = 0 To 3
                            Dim x = 65 + i * 5
                            Dim y = 27 - i * 2
                            layer.FillPolygon(sage, {New Point(x, y), New Point(x + 2, y),
                                New Point(x + 19, y + 26), New Point(x + 17, y + 27)})
                        Next
                    Case 1
                        layer.FillRectangle(dark, 50, 58, 2, 17)
                        layer.FillRectangle(dark, 39, 58, 13, 2)
                        layer.FillRectangle(sage, 39, 60, 2, 4)
                        layer.FillRectangle(sage, 46, 60, 2, 4)
                        layer.FillRectangle(accent, 36, 64, 13, 6)
                        layer.FillRectangle(accent, 46, 62, 3, 3)
                        layer.FillRectangle(accent, 48, 65, 4, 2)
                        layer.FillRectangle(dark, 38, 70, 2, 2)
                        layer.FillRectangle(dark, 45, 70, 2, 2)
                    Case 2
                        layer.FillPolygon(dark, {New Point(16, 72), New Point(18, 48),
                            New Point(22, 33), New Point(21, 48), New Point(20, 71)})
                        For Each tip In {New Point(5, 42), New Point(11, 31),
                            New Point(21, 25), New Point(33, 30), New Point(38, 41)}
                            ' Each leaf is a triangle from the shared point (21, 36) through a
                            ' point halfway toward its tip, raised to at most y 32.
                            layer.FillPolygon(accent, {New Point(21, 36),
                                New Point((21 + tip.X) \ 2, Math.Min(32, tip.Y - 3)), tip})
                        Next
                    Case 3
                        For i = 0 To 5
                            Dim x = 44 + i * 4
                            ' Six slanted quads four pixels apart, alternating accent and light
                            ' colours.
                            layer.FillPolygon(If(i Mod 2 = 0, accent, sage),
                                {New Point(x, 57), New Point(x + 4, 57),
                                New Point(x + 2, 63), New Point(x - 2, 63)})
                        Next
                    Case 4
                        layer.FillRectangle(dark, 59, 18, 11, 9)
                        layer.FillRectangle(sage, 62, 19, 2, 6)
                        layer.FillPolygon(accent, {New Point(55, 19), New Point(64, 9), New Point(73, 19)})
                        layer.FillRectangle(sage, 64, 5, 1, 6)
                    Case 5
                        For Each x In {59, 66}
                            layer.FillRectangle(dark, x, 12, 4, 18)
                            layer.FillRectangle(accent, x, 13, 2, 15)
                            layer.FillRectangle(sage, x - 1, 11, 6, 2)
                        Next
                End Select
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Rendered text keyed by string, font family, pixel size and ARGB colour.
    ''' </summary>
    Private ReadOnly textImages As New Dictionary(Of (Text As String, Family As String, Size As Single, Color As Integer), Bitmap)
    Private ReadOnly solidImages As New Dictionary(Of Integer, Bitmap)
    Private ReadOnly opacityMasks As New Dictionary(Of (Mask As LORDETRA.Core.OpacityMask, Color As Integer), Bitmap)
    ''' <summary>
    ''' Single-sprite outlines use a Nothing variant, while group outlines use sprite 0 and a layout
    ''' string, so the two kinds never share a key.
    ''' </summary>
    Private ReadOnly spriteOutlines As New Dictionary(Of (Sprite As Integer, Size As Size, Color As Integer, [Variant] As String), Bitmap)
    ''' <summary>
    ''' Per-size alpha masks used for hit tests, occlusion and outlines; they hold no handles, so a
    ''' clear simply drops them.
    ''' </summary>
    Private ReadOnly spriteAlpha As New Dictionary(Of (SpriteId As Integer, Size As Size), Byte(,))
    Private ReadOnly fadedSprites As New Dictionary(Of (SpriteId As Integer, Fade As Integer), Bitmap)
    Private ReadOnly landscapeSprites As New Dictionary(Of (SpriteId As Integer, Color As Integer, Faded As Boolean), Bitmap)
    ''' <summary>
    ''' Keyed by the source bitmap reference, so a different bitmap with the same pixels gets its
    ''' own entry; height is absent because GetSurface derives it from width and warp.
    ''' </summary>
    Private ReadOnly surfaces As New Dictionary(Of (Pattern As Bitmap, Width As Integer, Warp As LORDETRA.Core.HexSurfaceWarp, Light As LORDETRA.Core.SurfaceLighting), Bitmap)
    ''' <summary>
    ''' Running pixel total of water, surface, prism and group-outline bitmaps, counted toward the
    ''' trim limit and reset only when the caches are cleared.
    ''' </summary>
    Private surfacePixels As Long
    Private ReadOnly prisms As New Dictionary(Of (Source As Bitmap, Width As Integer, Prism As LORDETRA.Core.PrismShape), Bitmap)
    ' Each water tile is stored as the palette index for every pixel and
    ' animated by rotating the palette's 64 rows of 256 colours that
    ' those indices point at.
    Private ReadOnly waterImages As New Dictionary(Of Bitmap, WaterImage)
    ''' <summary>
    ''' The palette is 256 columns by 64 rows; index 64 x 256 = 16,384 is reserved for transparent
    ''' pixels.
    ''' </summary>
    Private Const PaletteColumns = 256
    Private Const TransparentWaterIndex = PaletteColumns * 64
    ''' <summary>
    ''' The palette's pixels, read on the first phase change and dropped on a clear so that a
    ''' rebuilt palette is read again.
    ''' </summary>
    Private waterColors() As Integer
    ''' <summary>
    ''' Sized one past the palette so the transparent index has a slot. Rotation fills only the
    ''' first 16,384 entries, so that last slot stays 0, which is a fully transparent premultiplied
    ''' pixel.
    ''' </summary>
    Private ReadOnly currentWaterColors(TransparentWaterIndex) As Integer
    ''' <summary>
    ''' Phase the rotated colours were built for; -1 forces the first call to build them.
    ''' </summary>
    Private palettePhase As Integer = -1
    ''' <summary>
    ''' Shared scratch buffer, grown to the largest tile seen and reused across tiles.
    ''' </summary>
    Private waterScratch() As Integer = System.Array.Empty(Of Integer)()
    ''' <summary>
    ''' Incremented by every clear; compared by PreviewBitmap.
    ''' </summary>
    Private cacheGeneration As Long
    Private terrain As TerrainTileSet
    Private units As UnitSpriteSet
    Private ReadOnly directory As String
    Private ReadOnly scenes As New Dictionary(Of Integer, Bitmap)
    ''' <summary>
    ''' Five lazily built dog sprites for ids 122 to 126.
    ''' </summary>
    Private ReadOnly howlingDogs(4) As Bitmap
    Private ReadOnly portraits(PortraitNames.Length - 1) As Bitmap

    ''' <summary>
    ''' Taken from the current terrain set, so it changes after Rebuild.
    ''' </summary>
    Public ReadOnly Property WaterPalette As Bitmap
        Get
            Return terrain.WaterPalette
        End Get
    End Property

    ''' <summary>
    ''' Precomputed palette lookup for one water pattern plus the bitmap it is rendered into; Phase
    ''' records which palette phase that bitmap currently shows.
    ''' </summary>
    Private NotInheritable Class WaterImage
        Public ReadOnly Indices() As UShort
        Public ReadOnly Image As Bitmap
        Public Phase As Integer = -1

        Public Sub New(pattern As Bitmap)
            Dim pixels = TerrainTileBuilder.ReadPixels(pattern)
            ReDim Indices(pixels.Length - 1)
            For i = 0 To pixels.Length - 1
                Dim value = pixels(i)
                ' Any pixel with zero alpha maps to the reserved transparent index.
                If (value And &HFF000000) = 0 Then
                    Indices(i) = TransparentWaterIndex
                Else
                    ' The index is row x 256 + column: the pattern keeps the palette column in
                    ' bits 16 to 23 and the row in bits 8 to 15, so row 3 and column 10 give 778.
                    Dim column = (value >> 16) And &HFF
                    Dim row = (value >> 8) And &HFF
                    Indices(i) = CUShort(row * PaletteColumns + column)
                End If
            Next
            ' The output bitmap is allocated once and overwritten in place for each new phase.
            Image = New Bitmap(pattern.Width, pattern.Height, PixelFormat.Format32bppPArgb)
        End Sub
    End Class

    ''' <summary>
    ''' Resolves the directory to a full path once, so Rebuild writes to the same place. The terrain
    ''' set is loaded or built first, then the unit set; if the unit set fails, the loaded terrain
    ''' set is disposed before the exception propagates.
    ''' </summary>
    Public Sub New(Optional directory As String = Nothing)
        Me.directory = IO.Path.GetFullPath(If(directory, TerrainTileBuilder.DefaultDirectory))
        terrain = TerrainTileBuilder.LoadOrBuild(Me.directory)
        Try
            units = UnitSpriteBuilder.LoadOrBuild(Me.directory)
        Catch
            terrain.Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Resolves a sprite id by range in this order: settlements (176 to 191, 200 to 203), howling
    ''' dogs (122 to 126), scene ids in sceneNames, portraits (76 to 105), unit frames, then terrain
    ''' for everything else. Settlement, dog, scene and portrait bitmaps are built on first request
    ''' and kept until Dispose.
    ''' </summary>
    Friend Function GetSprite(spriteId As Integer) As Bitmap

        If spriteId >= 200 AndAlso spriteId <= 203 OrElse spriteId >= 176 AndAlso spriteId <= 191 Then Return SettlementSprite(spriteId)
        ' Subtracting a Long makes the difference a Long, so a very negative id cannot overflow
        ' before the range test.
        Dim dogIndex = spriteId - 122L
        If dogIndex >= 0 AndAlso dogIndex < howlingDogs.Length Then
            Dim index = CInt(dogIndex)
            If howlingDogs(index) Is Nothing Then
                Dim outline As Integer
                ' Dog 0 uses outline 1 and dogs 1 to 4 use outlines 7 to 10; index 3 gives 7 + 3 -
                ' 1 = 9.
                If index = 0 Then outline = 1 Else outline = 7 + index - 1
                howlingDogs(index) = UnitSpriteBuilder.CreateHowlingDog(outline)
            End If
            Return howlingDogs(index)
        End If

        Dim sceneName As String = Nothing
        If sceneNames.TryGetValue(spriteId, sceneName) Then
            Dim image As Bitmap = Nothing
            If scenes.TryGetValue(spriteId, image) Then Return image

            Using original = GetType(WindowsBitmapAssets).Assembly.GetManifestResourceStream($"GameScene.{sceneName}.png")
                ' Cloned into premultiplied 32bpp so the kept image no longer depends on the
                ' resource stream, which closes when the Using blocks end.
                Using embedded As New Bitmap(original)
                    image = embedded.Clone(New Rectangle(Point.Empty, embedded.Size),
                        PixelFormat.Format32bppPArgb)
                End Using
            End Using
            scenes.Add(spriteId, image)
            Return image
        ElseIf spriteId >= 76 AndAlso spriteId < 76 + portraits.Length Then
            Dim index = spriteId - 76
            If portraits(index) Is Nothing Then
                Using original = GetType(WindowsBitmapAssets).Assembly.GetManifestResourceStream($"UnitPortrait.{PortraitNames(index)}.png")
                    Using embedded As New Bitmap(original)
                        portraits(index) = embedded.Clone(New Rectangle(Point.Empty, embedded.Size), PixelFormat.Format32bppPArgb)
                    End Using
                End Using
            End If
            Return portraits(index)
        ElseIf LORDETRA.Core.UnitArt.IsUnitSpriteId(spriteId) Then
            Return units.Frame(spriteId)
        End If

        Return terrain.GetBitmap(spriteId)
    End Function

    ''' <summary>
    ''' Returns the water pattern coloured for the given phase. The first call for a pattern
    ''' precomputes its palette indices. The rotated palette is rebuilt only when the phase differs
    ''' from the last one built, so tiles drawn in the same phase share one rotation. A tile already
    ''' showing this phase is returned without touching its pixels.
    ''' </summary>
    Public Function GetWaterBitmap(pattern As Bitmap, phase As Integer) As Bitmap
        Dim image As WaterImage = Nothing
        If Not waterImages.TryGetValue(pattern, image) Then
            image = New WaterImage(pattern)
            waterImages.Add(pattern, image)
            ' Counted as one and a half times its pixel count toward the trim limit.
            surfacePixels += image.Indices.Length * 3L \ 2
        End If
        If image.Phase = phase Then Return image.Image

        If palettePhase <> phase Then
            If waterColors Is Nothing Then waterColors = TerrainTileBuilder.ReadPixels(WaterPalette)
            ' Rotates the 64 palette rows: row r takes source row (phase + r) mod 64, so at phase
            ' 5 row 0 shows source row 5 and row 60 shows source row 1.
            For row = 0 To PaletteColumns * 64 \ PaletteColumns - 1
                Dim source = (phase + row) Mod (PaletteColumns * 64 \ PaletteColumns)
                Array.Copy(waterColors, source * PaletteColumns, currentWaterColors, row * PaletteColumns, PaletteColumns)
            Next
            palettePhase = phase
        End If
        ' The buffer grows but does not shrink until a clear.
        If waterScratch.Length < image.Indices.Length Then ReDim waterScratch(image.Indices.Length - 1)
        For i = 0 To image.Indices.Length - 1
            waterScratch(i) = currentWaterColors(image.Indices(i))
        Next

        Dim bitmap = image.Image
        Dim data = bitmap.LockBits(New Rectangle(Point.Empty, bitmap.Size), ImageLockMode.WriteOnly,
                                   PixelFormat.Format32bppPArgb)
        Try
            ' When rows are tightly packed, one copy writes the whole tile; otherwise each row is
            ' copied to its own stride offset.
            If data.Stride = bitmap.Width * 4 Then
                Marshal.Copy(waterScratch, 0, data.Scan0, image.Indices.Length)
            Else
                For y = 0 To bitmap.Height - 1
                    Marshal.Copy(waterScratch, y * bitmap.Width, data.Scan0 + y * data.Stride, bitmap.Width)
                Next
            End If
        Finally
            bitmap.UnlockBits(data)
        End Try
        ' Set only after a successful write, so a failed copy is retried on the next call.
        image.Phase = phase
        Return bitmap
    End Function

    ''' <summary>
    ''' Projects a source pattern into a warped hexagon of the given width and caches it. bounds is
    ''' rewritten on every call, cache hits included, to the projected image's vertical extent. With
    ''' width 64 and all warps zero, width \ 4 is 16 and width x 3 \ 4 is 48. So topExtent = 0 and
    ''' bottomExtent = 64, and bounds keeps its top with height 64.
    ''' </summary>
    Friend Function GetSurface(source As Bitmap, ByRef bounds As Rectangle, warp As LORDETRA.Core.HexSurfaceWarp,
                               light As LORDETRA.Core.SurfaceLighting) As Bitmap
        Dim width = bounds.Width
        Dim topExtent = Math.Min(-warp.Top, Math.Min(width \ 4 - warp.UpperLeft, width \ 4 - warp.UpperRight))
        Dim bottomExtent = Math.Max(width - warp.Bottom, Math.Max(width * 3 \ 4 - warp.LowerLeft,
            width * 3 \ 4 - warp.LowerRight))
        bounds = New Rectangle(bounds.X, bounds.Y + topExtent, width, bottomExtent - topExtent)

        Dim key = (source, width, warp, light)
        Dim image As Bitmap = Nothing
        If surfaces.TryGetValue(key, image) Then Return image

        image = TerrainTileBuilder.ProjectSurface(source, width, topExtent, bounds.Height, warp, light)
        surfaces.Add(key, image)
        surfacePixels += CLng(image.Width) * image.Height
        Return image
    End Function

    ''' <summary>
    ''' Returns the cached prism for this source, width and shape, resizing bounds to the image
    ''' while keeping its location. paintEdges is not part of the key, so the first call for a key
    ''' decides whether edges are painted.
    ''' </summary>
    Friend Function GetPrism(source As Bitmap, ByRef bounds As Rectangle, shape As LORDETRA.Core.PrismShape,
                             paintEdges As Boolean) As Bitmap
        Dim key = (source, bounds.Width, shape)
        Dim image As Bitmap = Nothing
        If Not prisms.TryGetValue(key, image) Then
            image = TerrainTileBuilder.ProjectPrism(source, bounds.Width, shape, paintEdges, terrain)
            prisms.Add(key, image)
            surfacePixels += CLng(image.Width) * image.Height
        End If
        bounds = New Rectangle(bounds.Location, image.Size)
        Return image
    End Function

    ''' <summary>Asks whether the pixel at position <paramref name="pixel"/>
    ''' of a sprite of the given <paramref name="dimensions"/> is part of
    ''' that sprite.</summary>
    Public Overrides Function IsSpritePixelVisible(spriteId As Integer, dimensions As Size, pixel As Point) As Boolean
        ' Points outside the sprite's rectangle answer false without building a mask.
        If Not New Rectangle(Point.Empty, dimensions).Contains(pixel) Then Return False

        ' Uses the mask sampled at exactly these dimensions; any nonzero alpha counts as visible.
        Return GetSpriteAlpha(spriteId, dimensions)(pixel.X, pixel.Y) > 0
    End Function

    ''' <summary>
    ''' defaultCount is passed through to whichever set owns the id: the unit set for unit ids, the
    ''' terrain set otherwise.
    ''' </summary>
    Public Overrides Function GetAnimationFrameCount(firstSpriteId As Integer, defaultCount As Integer) As Integer
        If LORDETRA.Core.UnitArt.IsUnitSpriteId(firstSpriteId) Then
            Return units.GetFrameCount(firstSpriteId, defaultCount)
        End If
        Return terrain.GetFrameCount(firstSpriteId, defaultCount)
    End Function

    ''' <summary>
    ''' True when an opaque pixel of the sprite at bounds lies under an opaque pixel of any
    ''' foreground placement, within that placement's clip when it has one. Each mask is sampled at
    ''' its drawn size and indexed from its own origin. The search stops at the first shared pixel.
    ''' </summary>
    Friend Function IsSpriteOccluded(spriteId As Integer, bounds As Rectangle,
                                     foreground As IReadOnlyList(Of LORDETRA.Core.SpritePlacement)) As Boolean
        Dim mask = GetSpriteAlpha(spriteId, bounds.Size)
        For Each placement In foreground
            Dim overlap = Rectangle.Intersect(bounds, placement.Bounds)
            If Not placement.Clip.IsEmpty Then overlap.Intersect(placement.Clip)
            ' Placements that miss the sprite, or whose clip removes the overlap, are skipped.
            If overlap.Width <= 0 OrElse overlap.Height <= 0 Then Continue For

            Dim foregroundMask = GetSpriteAlpha(placement.SpriteId, placement.Bounds.Size)
            For y = overlap.Top To overlap.Bottom - 1
                For x = overlap.Left To overlap.Right - 1
                    If mask(x - bounds.X, y - bounds.Y) <> 0 AndAlso
                       foregroundMask(x - placement.Bounds.X, y - placement.Bounds.Y) <> 0 Then Return True
                Next
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Tints a sprite toward tint by tint.A / 255 and optionally halves its opacity, caching by id,
    ''' ARGB and fade. A tint with zero alpha changes nothing, so it reuses the plain or
    ''' half-opacity sprite instead of adding an entry here.
    ''' </summary>
    Friend Function LandscapeSprite(id As Integer, tint As Color, faded As Boolean) As Bitmap
        If tint.A = 0 Then Return If(faded, GetHalfOpacitySprite(id), GetSprite(id))

        Dim key = (id, tint.ToArgb(), faded)
        Dim image As Bitmap = Nothing
        If landscapeSprites.TryGetValue(key, image) Then Return image

        Dim source = GetSprite(id)
        image = New Bitmap(source.Width, source.Height, PixelFormat.Format32bppPArgb)
        Dim strength = tint.A / 255F
        ' The fifth row of a GDI+ colour matrix is a translation, so each channel becomes c x (1 -
        ' s) + s x tint / 255. With tint alpha 128 (s about 0.5), a red of 200 toward a tint red
        ' of 0 becomes about 100. Matrix33 at 0.5 halves alpha when faded.
        Dim matrix As New ColorMatrix() With {
            .Matrix00 = 1 - strength, .Matrix11 = 1 - strength, .Matrix22 = 1 - strength,
            .Matrix40 = strength * tint.R / 255, .Matrix41 = strength * tint.G / 255,
            .Matrix42 = strength * tint.B / 255, .Matrix33 = If(faded, 0.5F, 1)}
        Using layer = Graphics.FromImage(image), attributes As New ImageAttributes()
            ' SourceCopy writes the transformed pixels rather than blending them onto the blank
            ' bitmap; nearest-neighbour sampling with a half-pixel offset keeps the one-to-one
            ' copy from smearing edges.
            layer.CompositingMode = CompositingMode.SourceCopy
            layer.InterpolationMode = InterpolationMode.NearestNeighbor
            layer.PixelOffsetMode = PixelOffsetMode.Half
            attributes.SetColorMatrix(matrix)
            layer.DrawImage(source, New Rectangle(Point.Empty, image.Size),
                            0, 0, image.Width, image.Height, GraphicsUnit.Pixel, attributes)
        End Using
        landscapeSprites.Add(key, image)
        Return image
    End Function
    ''' <summary>
    ''' Step 16 of 32 is half opacity, sharing the faded-sprite cache.
    ''' </summary>
    Friend Function GetHalfOpacitySprite(spriteId As Integer) As Bitmap
        Return GetFadedSprite(spriteId, 16)
    End Function

    ''' <summary>
    ''' Copies a sprite with its alpha multiplied by fadeStep / 32, so 16 gives half and 32 full
    ''' opacity. The result is cached per id and step, and the new bitmap is disposed if drawing
    ''' fails.
    ''' </summary>
    Friend Function GetFadedSprite(spriteId As Integer, fadeStep As Integer) As Bitmap
        Dim key = (spriteId, fadeStep)
        Dim image As Bitmap = Nothing
        If fadedSprites.TryGetValue(key, image) Then Return image

        Dim source = GetSprite(spriteId)
        image = New Bitmap(source.Width, source.Height, PixelFormat.Format32bppPArgb)
        Try
            Using layer = Graphics.FromImage(image),
                attributes As New ImageAttributes()
                layer.CompositingMode = CompositingMode.SourceCopy
                layer.InterpolationMode = InterpolationMode.NearestNeighbor
                layer.PixelOffsetMode = PixelOffsetMode.Half
                attributes.SetColorMatrix(New ColorMatrix() With {.Matrix33 = CSng(fadeStep / 32)})
                layer.DrawImage(source, New Rectangle(Point.Empty, source.Size), 0, 0, source.Width, source.Height, GraphicsUnit.Pixel, attributes)
            End Using
            fadedSprites.Add(key, image)
            Return image
        Catch
            image.Dispose()
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds and caches a sprite's alpha channel resampled to dimensions, indexed (x, y). Each
    ''' target pixel samples the source at its centre: a 64-pixel sprite drawn at width 32 maps x 0
    ''' to floor(0.5 x 2) = 1 and x 31 to floor(31.5 x 2) = 63. The sample therefore stays inside
    ''' the source for any size.
    ''' </summary>
    Private Function GetSpriteAlpha(spriteId As Integer, dimensions As Size) As Byte(,)
        Dim key = (spriteId, dimensions)
        Dim alpha As Byte(,) = Nothing
        If spriteAlpha.TryGetValue(key, alpha) Then Return alpha

        Dim sprite = GetSprite(spriteId)
        alpha = New Byte(dimensions.Width - 1, dimensions.Height - 1) {}
        For y = 0 To dimensions.Height - 1
            Dim sourceY = CInt(Math.Floor((y + 0.5) * sprite.Height / dimensions.Height))
            For x = 0 To dimensions.Width - 1
                Dim sourceX = CInt(Math.Floor((x + 0.5) * sprite.Width / dimensions.Width))
                alpha(x, y) = sprite.GetPixel(sourceX, sourceY).A
            Next
        Next
        spriteAlpha.Add(key, alpha)
        Return alpha
    End Function
    ''' <summary>
    ''' Outline of one sprite at its drawn size, built from its cached alpha mask and cached per
    ''' sprite, size and colour.
    ''' </summary>
    Friend Function GetSpriteOutline(spriteId As Integer, dimensions As Size, color As Color) As Bitmap
        Dim key = (spriteId, dimensions, color.ToArgb(), CStr(Nothing))
        Dim image As Bitmap = Nothing
        If spriteOutlines.TryGetValue(key, image) Then Return image

        image = CreateSpriteOutline(GetSpriteAlpha(spriteId, dimensions), dimensions, color)
        spriteOutlines.Add(key, image)
        Return image
    End Function

    ''' <summary>
    ''' Outlines several sprites as one shape. The cache key lists each member's sprite, offset from
    ''' bounds, size and clip relative to the member, so the same arrangement at another screen
    ''' position reuses the bitmap. Member masks merge by per-pixel maximum inside their clips.
    ''' Every visible member must lie inside bounds, since the offsets index the merged array
    ''' directly.
    ''' </summary>
    Friend Function GetGroupOutline(members As IReadOnlyList(Of LORDETRA.Core.SpritePlacement), bounds As Rectangle, color As Color) As Bitmap
        Dim key = New StringBuilder()
        For Each placement In members
            Dim member = placement.Bounds
            key.Append(placement.SpriteId).Append(","c).Append(member.X - bounds.X).Append(","c).Append(member.Y - bounds.Y) _
                .Append(","c).Append(member.Width).Append(","c).Append(member.Height)
            If Not placement.Clip.IsEmpty Then
                key.Append("/"c).Append(placement.Clip.X - member.X).Append(","c).Append(placement.Clip.Y - member.Y).Append(","c).Append(placement.Clip.Size)
            End If
            key.Append("|"c)
        Next

        ' Sprite 0 and a non-null layout string keep group keys apart from single-sprite keys,
        ' which carry a Nothing variant.
        Dim cacheKey As (Integer, Size, Integer, String) = (0, bounds.Size, color.ToArgb(), key.ToString())
        Dim image As Bitmap = Nothing
        If spriteOutlines.TryGetValue(cacheKey, image) Then Return image

        Dim alpha(bounds.Width - 1, bounds.Height - 1) As Byte
        For Each placement In members
            Dim member = placement.Bounds
            Dim offsetX = member.X - bounds.X
            Dim offsetY = member.Y - bounds.Y
            Dim memberAlpha = GetSpriteAlpha(placement.SpriteId, member.Size)
            ' An empty clip means the member is unclipped.
            Dim visible = If(placement.Clip.IsEmpty, member, Rectangle.Intersect(placement.Clip, member))
            ' The loops run in member-local coordinates over the visible part only.
            For y = visible.Top - member.Top To visible.Bottom - member.Top - 1
                For x = visible.Left - member.Left To visible.Right - member.Left - 1
                    alpha(offsetX + x, offsetY + y) = Math.Max(alpha(offsetX + x, offsetY + y), memberAlpha(x, y))
                Next
            Next
        Next

        image = CreateSpriteOutline(alpha, bounds.Size, color)
        spriteOutlines.Add(cacheKey, image)
        surfacePixels += CLng(image.Width) * image.Height
        Return image
    End Function

    ''' <summary>
    ''' Builds a glow around a coverage mask, padded by SpriteOutlineMargin on each side. Each
    ''' uncovered pixel takes the strongest coverage in its 5 x 5 neighbourhood, the outer ring
    ''' divided by 3, scaled by the outline colour's alpha. At full colour alpha, a pixel one step
    ''' from a 255 pixel gets 255 and one two steps away gets 85. Covered pixels stay transparent,
    ''' so the outline never paints over the sprite.
    ''' </summary>
    Private Shared Function CreateSpriteOutline(sprite As Byte(,), dimensions As Size, outlineColor As Color) As Bitmap
        Dim width = dimensions.Width + SpriteOutlineMargin * 2
        Dim height = dimensions.Height + SpriteOutlineMargin * 2
        Dim buffer(width - 1, height - 1) As Integer
        For y = 0 To dimensions.Height - 1
            For x = 0 To dimensions.Width - 1
                buffer(x + SpriteOutlineMargin, y + SpriteOutlineMargin) = sprite(x, y)
            Next
        Next

        Dim outline = New Bitmap(width, height, PixelFormat.Format32bppPArgb)
        Try
            For y = 0 To height - 1
                For x = 0 To width - 1
                    If buffer(x, y) > 0 Then Continue For

                    Dim strongest = 0
                    For neighborY = Math.Max(0, y - 2) To Math.Min(height - 1, y + 2)
                        For neighborX = Math.Max(0, x - 2) To Math.Min(width - 1, x + 2)
                            Dim coverage = buffer(neighborX, neighborY)
                            If Math.Abs(neighborX - x) > 1 OrElse Math.Abs(neighborY - y) > 1 Then coverage \= 3
                            strongest = Math.Max(strongest, coverage)
                        Next
                    Next
                    Dim alpha = (strongest - buffer(x, y)) * outlineColor.A \ 255
                    If alpha > 0 Then outline.SetPixel(x, y, Color.FromArgb(alpha, outlineColor))
                Next
            Next
            Return outline
        Catch
            outline.Dispose()
            Throw
        End Try
    End Function
    ''' <summary>
    ''' One-pixel bitmap of a colour, cached by ARGB.
    ''' </summary>
    Friend Function GetSolid(color As Color) As Bitmap
        Dim key = color.ToArgb()
        Dim image As Bitmap = Nothing
        If solidImages.TryGetValue(key, image) Then Return image
        image = New Bitmap(1, 1, PixelFormat.Format32bppPArgb)
        image.SetPixel(0, 0, color)
        solidImages.Add(key, image)
        Return image
    End Function
    ''' <summary>
    ''' Fills a bitmap from the mask's coverage in premultiplied BGRA byte order: alpha = coverage x
    ''' color.A \ 255, and each colour channel is multiplied by alpha \ 255. Colour (200, 100, 50)
    ''' at full alpha with coverage 128 gives alpha 128 and bytes B 25, G 50, R 100. One row buffer
    ''' is reused and copied to each row's stride offset.
    ''' </summary>
    Friend Function GetMask(mask As LORDETRA.Core.OpacityMask, color As Color) As Bitmap
        Dim key = (mask, color.ToArgb())
        Dim image As Bitmap = Nothing
        If opacityMasks.TryGetValue(key, image) Then Return image
        image = New Bitmap(mask.Size.Width, mask.Size.Height, PixelFormat.Format32bppPArgb)
        Try
            Dim bitmapData = image.LockBits(New Rectangle(Point.Empty, image.Size), ImageLockMode.WriteOnly, PixelFormat.Format32bppPArgb)
            Try
                Dim row = New Byte(image.Width * 4 - 1) {}
                For y = 0 To image.Height - 1
                    For x = 0 To image.Width - 1
                        Dim offset = x * 4
                        Dim alpha = CInt(mask.CoverageAt(x, y)) * color.A \ 255
                        row(offset) = CByte(color.B * alpha \ 255)
                        row(offset + 1) = CByte(color.G * alpha \ 255)
                        row(offset + 2) = CByte(color.R * alpha \ 255)
                        row(offset + 3) = CByte(alpha)
                    Next
                    Marshal.Copy(row, 0, bitmapData.Scan0 + y * bitmapData.Stride, row.Length)
                Next
            Finally
                image.UnlockBits(bitmapData)
            End Try
            opacityMasks.Add(key, image)
            Return image
        Catch
            image.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Renders a string once per text, family, pixel size and colour. The size is measured on a
    ''' throwaway 1 x 1 bitmap with the same rendering hint. The image then gets two extra pixels
    ''' each way, and at least 1 x 1, so an empty string still yields a valid bitmap. Consolas uses
    ''' the typographic format, other families the default format.
    ''' </summary>
    Friend Function GetText(value As String, family As String, pixelSize As Single, color As Color) As Bitmap
        Dim key = (value, family, pixelSize, color.ToArgb())
        Dim image As Bitmap = Nothing
        If textImages.TryGetValue(key, image) Then Return image

        Using font As New Font(family, pixelSize, FontStyle.Regular, GraphicsUnit.Pixel), brush As New SolidBrush(color),
            format = If(family = "Consolas", StringFormat.GenericTypographic, StringFormat.GenericDefault)
            Dim measured As Size
            Using measurement As New Bitmap(1, 1, PixelFormat.Format32bppPArgb), layer = Graphics.FromImage(measurement)
                layer.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
                measured = Size.Ceiling(layer.MeasureString(value, font, PointF.Empty, format))
            End Using

            image = New Bitmap(Math.Max(1, measured.Width + 2), Math.Max(1, measured.Height + 2), PixelFormat.Format32bppPArgb)
            Try
                Using layer = Graphics.FromImage(image)
                    layer.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
                    layer.DrawString(value, font, brush, PointF.Empty, format)
                End Using
            Catch
                image.Dispose()
                Throw
            End Try
        End Using
        ' Added only after drawing succeeded; a failure disposes the partial bitmap instead.
        textImages.Add(key, image)
        Return image
    End Function

    ''' <summary>
    ''' Clears every generated cache at once when any limit is reached. The limits are 256 combined
    ''' text, solid, outline and faded bitmaps; 512 landscape tints or opacity masks; the
    ''' surfacePixels ceiling; or 16,777,216 terrain blend pixels. The renderer's artwork is cleared
    ''' first, and beach blends only when the blend count triggered the clear.
    ''' </summary>
    Public Sub TrimGeneratedArtwork(renderer As LORDETRA.Core.RendererBase)

        Dim cleanupBlends = terrain.BlendPixels >= 16777216
        If textImages.Count + solidImages.Count + spriteOutlines.Count + fadedSprites.Count >= GeneratedCacheLimit OrElse
           landscapeSprites.Count >= MaskCacheLimit OrElse opacityMasks.Count >= MaskCacheLimit OrElse
           surfacePixels >= 50331648 OrElse cleanupBlends Then
            renderer.ClearArtwork()
            ClearGeneratedArtwork()
            If cleanupBlends Then terrain.ClearBeachBlends()
        End If
    End Sub

    ''' <summary>
    ''' Disposes and empties every derived cache and bumps cacheGeneration so earlier inventory rows
    ''' stop previewing. It also resets the water state, so the palette is read and rotated afresh.
    ''' Settlement, dog, scene and portrait sprites are left alone.
    ''' </summary>
    Private Sub ClearGeneratedArtwork()
        cacheGeneration += 1
        For Each image In landscapeSprites.Values : image.Dispose() : Next
        landscapeSprites.Clear()
        For Each image In waterImages.Values : image.Image.Dispose() : Next
        waterImages.Clear()
        waterColors = Nothing
        palettePhase = -1
        waterScratch = System.Array.Empty(Of Integer)()
        For Each image In prisms.Values : image.Dispose() : Next
        prisms.Clear()
        For Each image In surfaces.Values : image.Dispose() : Next
        surfaces.Clear()
        surfacePixels = 0
        For Each image In textImages.Values : image.Dispose() : Next
        textImages.Clear()
        For Each image In solidImages.Values : image.Dispose() : Next
        solidImages.Clear()
        For Each mask In opacityMasks.Values : mask.Dispose() : Next
        opacityMasks.Clear()
        For Each mask In spriteOutlines.Values : mask.Dispose() : Next
        spriteOutlines.Clear()
        For Each image In fadedSprites.Values : image.Dispose() : Next
        fadedSprites.Clear()
        spriteAlpha.Clear()
    End Sub

    ''' <summary>
    ''' Builds a new terrain set and a new unit set and swaps them in only when both succeed. An
    ''' artwork load error returns a failure result with its message and keeps the current sets; any
    ''' other exception propagates. Either way, the finally block disposes a terrain set that was
    ''' built before the unit build failed.
    ''' </summary>
    Public Overrides Function Rebuild() As LORDETRA.Core.ArtworkRebuildResult

        Dim replacementTerrain As TerrainTileSet = Nothing
        Dim replacementUnits As UnitSpriteSet = Nothing

        Try
            replacementTerrain = TerrainTileBuilder.BuildAndSave(directory)
            replacementUnits = UnitSpriteBuilder.BuildAndSave(directory)
        Catch e As Exception When TerrainTileBuilder.IsArtworkLoadError(e)
            Return New LORDETRA.Core.ArtworkRebuildResult(False, e.Message)
        Finally
            If replacementUnits Is Nothing AndAlso replacementTerrain IsNot Nothing Then
                replacementTerrain.Dispose()
            End If
        End Try

        ' The generated bitmaps were derived from the old sets, so they are cleared before those
        ' sets are disposed and replaced.
        ClearGeneratedArtwork()
        terrain.Dispose()
        units.Dispose()
        terrain = replacementTerrain
        units = replacementUnits
        Return New LORDETRA.Core.ArtworkRebuildResult(True, Nothing)
    End Function

    ''' <summary>
    ''' Releases the permanent sprites, then all generated caches, then the two sets. The sets are
    ''' checked for Nothing first and set to Nothing afterwards, so a second call skips them.
    ''' </summary>
    Public Overrides Sub Dispose()
        For Each image In settlementImages
            If image IsNot Nothing Then image.Dispose()
        Next
        For Each image In howlingDogs
            If image IsNot Nothing Then image.Dispose()
        Next
        For Each image In scenes.Values : image.Dispose() : Next
        scenes.Clear()
        For i = 0 To portraits.Length - 1
            If portraits(i) IsNot Nothing Then portraits(i).Dispose()
            portraits(i) = Nothing
        Next
        ClearGeneratedArtwork()
        If terrain IsNot Nothing Then terrain.Dispose()
        terrain = Nothing
        If units IsNot Nothing Then units.Dispose()
        units = Nothing
    End Sub

End Class
