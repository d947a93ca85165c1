' Creates a Direct3D 11 device, trying hardware first and falling back to the WARP software
' rasterizer, then builds a two-buffer flip-sequential swap chain for a window through the DXGI
' factory that owns the device's adapter. Callers resize the buffers when the window changes size
' and present once per frame. Dispose releases the chain and then the device, and the constructor
' calls it itself if building the chain fails.
Imports System.Drawing
Imports SharpDX
Imports SharpDX.Direct3D
Imports SharpDX.Direct3D11
Imports SharpDX.DXGI

Public NotInheritable Class DxgiSwapChain
    Implements IDisposable

    ''' <summary>
    ''' Creation and Resize share this format, so the buffers keep one format.
    ''' </summary>
    Public Const ColorFormat As Format = Format.B8G8R8A8_UNorm
    ''' <summary>
    ''' Flip-model swap chains require at least two buffers.
    ''' </summary>
    Const BufferCount As Integer = 2

    Public ReadOnly Device As SharpDX.Direct3D11.Device
    Public ReadOnly Chain As SwapChain1

    Public Sub New(window As IntPtr, size As Size, ParamArray featureLevels() As FeatureLevel)
        ' Only a SharpDXException triggers the WARP fallback. Other exceptions propagate.
        Try
            Device = CreateDevice(DriverType.Hardware, featureLevels)
        Catch ex As SharpDXException
            Device = CreateDevice(DriverType.Warp, featureLevels)
        End Try

        ' Flip-model chains do not allow multisampling, so there is one sample per pixel.
        Dim desc = New SwapChainDescription1() With {.Width = size.Width,
                                                     .Height = size.Height,
                                                     .Format = ColorFormat,
                                                     .SampleDescription = New SampleDescription(1, 0),
                                                     .Usage = Usage.RenderTargetOutput,
                                                     .BufferCount = BufferCount,
                                                     .SwapEffect = SwapEffect.FlipSequential,
                                                     .AlphaMode = AlphaMode.Ignore}
        Try
            ' The chain must come from the factory that created the device's adapter. The Using
            ' blocks release the intermediate COM references.
            Using dxgiDevice As SharpDX.DXGI.Device = Me.Device.QueryInterface(Of SharpDX.DXGI.Device)()
                Using dxgiAdapter As SharpDX.DXGI.Adapter = dxgiDevice.Adapter
                    Using dxgiFactory As Factory2 = dxgiAdapter.GetParent(Of Factory2)()
                        Chain = New SwapChain1(dxgiFactory, Me.Device, window, desc)
                        ' IgnoreAll stops DXGI from handling Alt+Enter and other messages for this
                        ' window.
                        dxgiFactory.MakeWindowAssociation(window, WindowAssociationFlags.IgnoreAll)
                    End Using
                End Using
            End Using
        Catch
            ' This releases the device when chain creation fails. Chain can still be Nothing here,
            ' which is why Dispose checks it.
            Dispose()
            Throw
        End Try
    End Sub

    Private Shared Function CreateDevice(driver As DriverType, featureLevels() As FeatureLevel) As Direct3D11.Device
        ' An empty array uses the overload without levels, so Direct3D picks from its default
        ' list.
        If featureLevels.Length = 0 Then
            Return New Direct3D11.Device(driver, DeviceCreationFlags.BgraSupport)
        Else
            Return New Direct3D11.Device(driver, DeviceCreationFlags.BgraSupport, featureLevels)
        End If
    End Function

    Public Sub Resize(size As Size)
        ' Any views on the old back buffers must be released before this call, or DXGI reports an
        ' error.
        Chain.ResizeBuffers(BufferCount, size.Width, size.Height, ColorFormat, SwapChainFlags.None)
    End Sub

    Public Sub Present()
        ' A sync interval of 1 waits for one vertical blank. CheckError turns a failing result
        ' into an exception.
        Chain.Present(1, PresentFlags.None).CheckError()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Chain IsNot Nothing Then Chain.Dispose()
        Device.Dispose()
    End Sub
End Class
