' Renderer base of every mode: the frame's batch is replayed with the shared CPU artwork onto a
' bitmap the size of the window, which the mode then puts on screen in its own way.
Imports System.Drawing.Imaging

Public MustInherit Class BitmapFrameRenderer
    Inherits RendererBase

    Protected ReadOnly Window As IntPtr
    Private ReadOnly assets As WindowsBitmapAssets
    Private frame As Bitmap
    Private drawSeconds As Double

    Protected Sub New(window As IntPtr, assets As WindowsBitmapAssets)
        Me.Window = window
        Me.assets = assets
    End Sub

    Public Overrides Function DrawFrame(size As Size, drawing As DrawingBatch) As Boolean
        If size.Width <= 0 OrElse size.Height <= 0 Then Return False
        Dim clock = Stopwatch.StartNew()
        If frame Is Nothing OrElse frame.Size <> size Then
            frame?.Dispose()
            frame = New Bitmap(size.Width, size.Height, PixelFormat.Format32bppPArgb)
        End If
        Using canvas As New FrameCanvas(frame, assets)
            WindowsDrawing.Replay(drawing, canvas, assets)
        End Using
        Present(frame)
        drawSeconds = clock.Elapsed.TotalSeconds
        Return True
    End Function

    ''' <summary>Puts the finished frame on the window.</summary>
    Protected MustOverride Sub Present(frame As Bitmap)

    ''' <summary>The artwork belongs to the shared assets; the frame holds none of it.</summary>
    Public Overrides Sub ClearArtwork()
    End Sub

    Public Overrides ReadOnly Property LastDrawSeconds As Double
        Get
            Return drawSeconds
        End Get
    End Property

    Public Overrides Sub Dispose()
        frame?.Dispose()
        frame = Nothing
    End Sub
End Class
