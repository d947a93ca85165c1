' Copies a GDI+ frame bitmap into Direct2D and draws it unscaled on a render target.
Imports System.Drawing.Imaging
Imports SharpDX.Direct2D1

Friend Module Direct2DFrames
    ''' <summary>
    ''' B8G8R8A8 premultiplied has the same byte layout as GDI+ Format32bppPArgb, so the locked rows
    ''' can be handed over without conversion.
    ''' </summary>
    Public ReadOnly FramePixels As New SharpDX.Direct2D1.PixelFormat(SharpDX.DXGI.Format.B8G8R8A8_UNorm, AlphaMode.Premultiplied)

    Public Sub Draw(target As RenderTarget, frame As System.Drawing.Bitmap)
        Dim bits = frame.LockBits(New Rectangle(Point.Empty, frame.Size), ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppPArgb)
        Try
            Using image As New SharpDX.Direct2D1.Bitmap(target, New SharpDX.Size2(frame.Width, frame.Height),
                    New SharpDX.DataPointer(bits.Scan0, bits.Stride * frame.Height), bits.Stride, New BitmapProperties(FramePixels))
                target.BeginDraw()
                ' The bitmap is drawn at the target's origin at full opacity. Callers size the
                ' target to the frame, so the bitmap is not scaled.
                target.DrawBitmap(image, 1.0F, BitmapInterpolationMode.NearestNeighbor)
                target.EndDraw()
            End Using
        Finally
            frame.UnlockBits(bits)
        End Try
    End Sub
End Module
