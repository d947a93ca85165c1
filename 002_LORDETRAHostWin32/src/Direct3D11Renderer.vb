' The Direct3D 11 mode: each frame bitmap is uploaded into the back buffer texture of 007's swap
' chain, which then presents it.
Imports System.Drawing.Imaging
Imports LORDETRA.Gfx.DXGI

Public NotInheritable Class Direct3D11Renderer
    Inherits BitmapFrameRenderer

    Private ReadOnly chain As DxgiSwapChain
    Private chainSize As Size

    Public Sub New(window As IntPtr, assets As WindowsBitmapAssets)
        MyBase.New(window, assets)
        ' The recorded size lets Present skip resizing while frames keep the window's size.
        chainSize = Control.FromHandle(window).ClientSize
        chain = New DxgiSwapChain(window, chainSize)
    End Sub

    Protected Overrides Sub Present(frame As Bitmap)
        ' This resize must happen before the back buffer is fetched, so the copied rows fit the
        ' buffer's dimensions.
        If frame.Size <> chainSize Then chainSize = frame.Size : chain.Resize(chainSize)
        Dim bits = frame.LockBits(New Rectangle(Point.Empty, frame.Size), ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppPArgb)
        Try
            Using backBuffer = chain.Chain.GetBackBuffer(Of SharpDX.Direct3D11.Texture2D)(0)
                ' Copies the whole locked bitmap into subresource 0 of the back buffer, using the
                ' bitmap stride as the row pitch. The slice pitch is 0 because the texture is 2D.
                chain.Device.ImmediateContext.UpdateSubresource(New SharpDX.DataBox(bits.Scan0, bits.Stride, 0), backBuffer, 0)
            End Using
        Finally
            frame.UnlockBits(bits)
        End Try
        ' The Present sits after the Try, so an exception from the copy leaves the Sub before
        ' presenting.
        chain.Present()
    End Sub

    Public Overrides Sub Dispose()
        chain.Dispose()
        MyBase.Dispose()
    End Sub
End Class
