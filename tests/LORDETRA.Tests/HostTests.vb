''' <summary>
''' Checks WindowsSetup's host rules: window-drawing modes get WinFormsHost, swap-chain modes get
''' SwapChainHost, and a host is reused only between modes of the same kind. Nothing is passed for
''' the assets, since these calls never touch them.
''' </summary>
Public Class HostTests
    <Fact>
    Public Sub SetupKeepsTheHostOnlyWithinOneKindOfMode()
        Using graphics As New GraphicsEngine({New RenderMode(WindowsRenderModeId.GdiPlusWinForms, "GDI+")})
            Dim setup As New WindowsSetup(graphics, Nothing)
            ' Hosts are Forms, so each one is disposed as soon as it has been checked.
            Using host = setup.CreateHost(WindowsRenderModeId.Direct2DWinForms)
                Assert.IsType(Of WinFormsHost)(host)
            End Using
            Using host = setup.CreateHost(WindowsRenderModeId.Direct3D11)
                Assert.IsType(Of SwapChainHost)(host)
            End Using
            Assert.True(setup.CanReuseHost(WindowsRenderModeId.GdiPlusWinForms, WindowsRenderModeId.Direct2DWinForms))
            Assert.True(setup.CanReuseHost(WindowsRenderModeId.Direct2DDxgi, WindowsRenderModeId.Direct3D11))
            ' GDI+ to Direct3D 11 crosses kinds, so the host must be replaced.
            Assert.False(setup.CanReuseHost(WindowsRenderModeId.GdiPlusWinForms, WindowsRenderModeId.Direct3D11))
        End Using
    End Sub
End Class
