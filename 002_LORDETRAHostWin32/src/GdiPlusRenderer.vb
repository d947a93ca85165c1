' The GDI+ mode: the frame bitmap is copied onto the window with Windows Forms graphics.
Public NotInheritable Class GdiPlusRenderer
    Inherits BitmapFrameRenderer

    Public Sub New(window As IntPtr, assets As WindowsBitmapAssets)
        MyBase.New(window, assets)
    End Sub

    Protected Overrides Sub Present(frame As Bitmap)
        Using screen = Control.FromHandle(Window).CreateGraphics()
            screen.DrawImageUnscaled(frame, 0, 0)
        End Using
    End Sub
End Class
