' String ids naming the four render modes; each constant's value equals its own name.
Public Module WindowsRenderModeId
    Public Const GdiPlusWinForms As String = "GdiPlusWinForms"
    Public Const Direct2DWinForms As String = "Direct2DWinForms"
    Public Const Direct2DDxgi As String = "Direct2DDxgi"
    Public Const Direct3D11 As String = "Direct3D11"
End Module
