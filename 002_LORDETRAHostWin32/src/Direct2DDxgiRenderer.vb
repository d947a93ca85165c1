' The Direct2D on DXGI mode: Direct2D draws each frame bitmap on the back buffer of 007's swap
' chain, which then presents it.
Imports SharpDX.Direct2D1
Imports LORDETRA.Gfx.DXGI

''' <summary>
''' The frame is built once in the factory field initializer, before this constructor body runs. If
''' reading the client size or building the swap chain throws, the Catch disposes it, because the
''' caller never receives an object it could dispose.
''' </summary>
Public NotInheritable Class Direct2DDxgiRenderer
    Inherits BitmapFrameRenderer

    Private ReadOnly factory As New Factory()
    Private ReadOnly chain As DxgiSwapChain
    Private chainSize As Size

    Public Sub New(window As IntPtr, assets As WindowsBitmapAssets)
        MyBase.New(window, assets)
        Try
            ' The chain starts at the window's client size, so the first Present resizes only when
            ' the frame differs from it.
            chainSize = Control.FromHandle(window).ClientSize
            chain = New DxgiSwapChain(window, chainSize)
        Catch
            factory.Dispose()
            Throw
        End Try
    End Sub

    Protected Overrides Sub Present(frame As System.Drawing.Bitmap)
        ' DrawFrame sizes the frame to the window, so a resize since the last frame shows up here
        ' as a size mismatch.
        If frame.Size <> chainSize Then chainSize = frame.Size : chain.Resize(chainSize)
        ' A new Direct2D target is wrapped around back buffer 0 each frame and is disposed before
        ' chain.Present runs.
        Using surface = chain.Chain.GetBackBuffer(Of SharpDX.DXGI.Surface)(0),
              target As New RenderTarget(factory, surface, New RenderTargetProperties(Direct2DFrames.FramePixels))
            Direct2DFrames.Draw(target, frame)
        End Using
        chain.Present()
    End Sub

    ''' <summary>
    ''' The chain and factory are freed first, then the base frees the frame bitmap.
    ''' </summary>
    Public Overrides Sub Dispose()
        chain.Dispose()
        factory.Dispose()
        MyBase.Dispose()
    End Sub
End Class
