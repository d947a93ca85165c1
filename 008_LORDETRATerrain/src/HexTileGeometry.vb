' Turns a zoom level into the pixel measures of one hex tile by halving or doubling the 128-pixel
' base once per step away from level 0, so level -2 gives 512 and level 3 gives 16.
'''<summary>Measures describing how one hex-tile is drawn at a given zoom
'''level, so that every part of the renderer lays tiles out on the same grid.
'''At higher zoom, lower level, the size grows beyond its base extent.</summary>
Public Structure HexTileGeometry

    Public Const ClosestZoomLevel As Integer = -2
    Public Const FarthestZoomLevel As Integer = 3
    Public Const ZoomLevelCount As Integer = FarthestZoomLevel - ClosestZoomLevel + 1

    'The base extent of a hex-tile at level 0, over which the sizes of
    'everything else are scaled
    Public Const BaseSize As Integer = 128

    Public ReadOnly Level As Integer   '0 baseline, lower is larger
    Public ReadOnly Size As Integer    'tile's bounding rectangle size
    Public ReadOnly HalfSize As Integer
    Public ReadOnly CapHeight As Integer
    Public ReadOnly RowStep As Integer

    Public Sub New(level As Integer)
        Me.Level = level
        ' At level 0 this gives Size 128, HalfSize 64, CapHeight 32 and RowStep 96.
        Size = ScaleAtLevel(BaseSize, level)
        HalfSize = Size \ 2
        CapHeight = Size \ 4
        RowStep = Size - CapHeight
    End Sub

    'A dimension measured in base-level pixels, scaled to this level's size
    Public Function ScalePixels(basePixels As Integer) As Integer
        Return ScaleAtLevel(basePixels, Level)
    End Function

    Private Shared Function ScaleAtLevel(basePixels As Integer, level As Integer) _
        As Integer
        ' Right shifts truncate, so level 1 turns 5 base pixels into 2.
        If level >= 0 Then
            Return basePixels >> level
        Else
            Return basePixels << -level
        End If
    End Function

    'Horizontal indentation of a hex row's edges at the given height within
    'the tile.
    Public Function HorizontalInset(row As Integer) As Integer
        ' Inset counts from the nearer of top and bottom and falls two pixels per row: at Size 128
        ' row 0 gives 63, row 10 gives 43, and rows 32 through 95 give 0.
        Dim distFromEdge As Integer = Math.Min(row, Size - 1 - row)
        Return Math.Max(0, HalfSize - 1 - 2 * distFromEdge)
    End Function
End Structure
