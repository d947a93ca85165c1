' Host for the modes that present through a DXGI swap chain bound to the window; Windows Forms
' never paints over it.
Public NotInheritable Class SwapChainHost
    Inherits WindowsHostBase

    Public Sub New(graphics As GraphicsEngine)
        MyBase.New(graphics)
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.Opaque, True)
        SetStyle(ControlStyles.OptimizedDoubleBuffer, False)
    End Sub
End Class
