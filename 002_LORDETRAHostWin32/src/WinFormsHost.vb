' Host for the modes that put each frame on the window themselves, through GDI+ or a Direct2D
' window target.
Public NotInheritable Class WinFormsHost
    Inherits WindowsHostBase

    Public Sub New(graphics As GraphicsEngine)
        MyBase.New(graphics)
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.Opaque, True)
    End Sub
End Class
