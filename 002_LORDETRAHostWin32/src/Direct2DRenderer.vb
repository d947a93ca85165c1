' The Direct2D window mode: each frame bitmap is copied into a Direct2D bitmap and drawn on a
' window render target.
Imports SharpDX.Direct2D1

Public NotInheritable Class Direct2DRenderer
    Inherits BitmapFrameRenderer

    ''' <summary>
    ''' As in the DXGI renderer, the factory exists before the Try, so a failed window target
    ''' creation disposes it before rethrowing.
    ''' </summary>
    Private ReadOnly factory As New Factory()
    Private ReadOnly target As WindowRenderTarget

    Public Sub New(window As IntPtr, assets As WindowsBitmapAssets)
        MyBase.New(window, assets)
        Try
            Dim size = Control.FromHandle(window).ClientSize
            ' The window target starts at the client size. Present keeps it in step with later
            ' frame sizes.
            target = New WindowRenderTarget(factory, New RenderTargetProperties(Direct2DFrames.FramePixels),
                New HwndRenderTargetProperties() With {.Hwnd = window, .PixelSize = New SharpDX.Size2(size.Width, size.Height)})
        Catch
            factory.Dispose()
            Throw
        End Try
    End Sub

    Protected Overrides Sub Present(frame As System.Drawing.Bitmap)
        ' Compares the pixel size axis by axis and resizes only on a mismatch. For example, a
        ' 1024×720 target with a 1280×720 frame resizes once, then draws unscaled.
        If target.PixelSize.Width <> frame.Width OrElse target.PixelSize.Height <> frame.Height Then
            target.Resize(New SharpDX.Size2(frame.Width, frame.Height))
        End If
        Direct2DFrames.Draw(target, frame)
    End Sub

    ''' <summary>
    ''' The target is freed before the factory that made it, then the base frees the frame.
    ''' </summary>
    Public Overrides Sub Dispose()
        target.Dispose()
        factory.Dispose()
        MyBase.Dispose()
    End Sub
End Class
