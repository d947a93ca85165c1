' GDI+ draw target over a frame bitmap: nearest-neighbour scaling keeps the pixel art sharp, clips
' nest by intersection, and a scaled layer is replayed onto its own bitmap and stretched into
' place.
Imports System.Drawing.Drawing2D

Public NotInheritable Class FrameCanvas
    Inherits BitmapDrawTargetBase
    Implements IDisposable

    Private ReadOnly canvas As Graphics
    Private ReadOnly assets As WindowsBitmapAssets
    ''' <summary>
    ''' Holds the region that was in force before each PushClip, so every PushClip needs a matching
    ''' PopClip.
    ''' </summary>
    Private ReadOnly clips As New Stack(Of Region)

    Public Sub New(image As Bitmap, assets As WindowsBitmapAssets)
        Me.assets = assets
        canvas = Graphics.FromImage(image)
        ' Nearest-neighbour sampling with half-pixel offset lines source pixels up with
        ' destination pixels, so scaled art keeps hard edges.
        canvas.InterpolationMode = InterpolationMode.NearestNeighbor
        canvas.PixelOffsetMode = PixelOffsetMode.Half
    End Sub

    Public Overrides Sub Clear(color As Color)
        canvas.Clear(color)
    End Sub

    Public Overrides Sub DrawBitmap(image As Bitmap, destination As Rectangle, Optional opacity As Single = 1.0F)
        WindowsDrawing.DrawGdiBitmap(canvas, image, destination, opacity)
    End Sub

    Public Overrides Sub PushClip(bounds As Rectangle)
        ' Intersect means a nested clip can only narrow. For example, pushing (0,0,100,60) and
        ' then (50,40,100,50) leaves 50..100 × 40..60 drawable.
        clips.Push(canvas.Clip)
        canvas.SetClip(bounds, CombineMode.Intersect)
    End Sub

    Public Overrides Sub PopClip()
        ' Restores the region saved by the matching PushClip, then disposes it.
        Using previous = clips.Pop()
            canvas.Clip = previous
        End Using
    End Sub

    Public Overrides Sub DrawScaledLayer(command As DrawCommand)
        ' The layer is rendered at its own LayerSize on a private canvas that shares the assets.
        ' It is then drawn clipped to command.Clip and stretched to command.Bounds with
        ' nearest-neighbour scaling.
        Using layer As New Bitmap(command.LayerSize.Width, command.LayerSize.Height, Imaging.PixelFormat.Format32bppPArgb),
              layerCanvas As New FrameCanvas(layer, assets)
            WindowsDrawing.Replay(command.Layer, layerCanvas, assets)
            PushClip(command.Clip)
            DrawBitmap(layer, command.Bounds)
            PopClip()
        End Using
    End Sub

    ''' <summary>
    ''' Frees only the Graphics. The bitmap belongs to whoever passed it in.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        canvas.Dispose()
    End Sub
End Class
