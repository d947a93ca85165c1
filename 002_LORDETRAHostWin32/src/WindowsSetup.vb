' Builds the window host and renderer of each render mode. The GDI+ and Direct2D window modes
' share one kind of host, the DXGI and Direct3D 11 modes another, so a mode change keeps the host
' only within one kind.
Public NotInheritable Class WindowsSetup
    Inherits WindowsSetupBase

    Private ReadOnly graphics As GraphicsEngine
    Private ReadOnly assets As WindowsBitmapAssets

    Public Sub New(graphics As GraphicsEngine, assets As WindowsBitmapAssets)
        Me.graphics = graphics
        Me.assets = assets
    End Sub

    Private Shared Function PresentsThroughSwapChain(modeId As String) As Boolean
        Return modeId = WindowsRenderModeId.Direct2DDxgi OrElse modeId = WindowsRenderModeId.Direct3D11
    End Function

    Public Overrides Function CreateHost(modeId As String) As WindowsHostBase
        If PresentsThroughSwapChain(modeId) Then Return New SwapChainHost(graphics)
        Return New WinFormsHost(graphics)
    End Function

    Public Overrides Function CreateRenderer(modeId As String, windowHandle As IntPtr) As RendererBase
        Select Case modeId
            Case WindowsRenderModeId.GdiPlusWinForms : Return New GdiPlusRenderer(windowHandle, assets)
            Case WindowsRenderModeId.Direct2DWinForms : Return New Direct2DRenderer(windowHandle, assets)
            Case WindowsRenderModeId.Direct2DDxgi : Return New Direct2DDxgiRenderer(windowHandle, assets)
            Case WindowsRenderModeId.Direct3D11 : Return New Direct3D11Renderer(windowHandle, assets)
            Case Else : Throw New ArgumentException($"Unknown render mode {modeId}.", NameOf(modeId))
        End Select
    End Function

    Public Overrides Function CanReuseHost(currentModeId As String, nextModeId As String) As Boolean
        Return PresentsThroughSwapChain(currentModeId) = PresentsThroughSwapChain(nextModeId)
    End Function
End Class
