' Abstract factory building the window host and renderer for a render mode id, and deciding if a
' mode change may keep the host.
Imports LORDETRA.Core

Public MustInherit Class WindowsSetupBase
    Public MustOverride Function CreateHost(modeId As String) As WindowsHostBase
    Public MustOverride Function CreateRenderer(modeId As String, windowHandle As IntPtr) As RendererBase
    Public MustOverride Function CanReuseHost(currentModeId As String, nextModeId As String) As Boolean
End Class
