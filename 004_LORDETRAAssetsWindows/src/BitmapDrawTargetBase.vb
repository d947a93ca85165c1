' Abstract target that command replay draws onto: subclasses supply clearing, bitmap drawing and
' clip stacking, while water and scaled layers get default behaviour here.
Imports System.Drawing
Imports LORDETRA.Core
Imports LORDETRA.Terrain

Public MustInherit Class BitmapDrawTargetBase
    Public MustOverride Sub Clear(color As Color)
    Public MustOverride Sub DrawBitmap(image As Bitmap, destination As Rectangle, Optional opacity As Single = 1.0F)
    Public MustOverride Sub PushClip(bounds As Rectangle)
    Public MustOverride Sub PopClip()

    ''' <summary>
    ''' By default water is one plain draw of the bitmap the assets return for this pattern and
    ''' phase.
    ''' </summary>
    Public Overridable Sub DrawWater(pattern As Bitmap, destination As Rectangle, phase As Integer, assets As WindowsBitmapAssets)
        DrawBitmap(assets.GetWaterBitmap(pattern, phase), destination)
    End Sub

    Public Overridable Sub DrawScaledLayer(command As DrawCommand)
        Throw New InvalidOperationException("Only a frame canvas can draw a scaled layer.")
    End Sub
End Class
