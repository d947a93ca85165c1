' Base for user-interface logic that produces one FrameDecision per UpdateFrame call, independent
' of any renderer.
''' <summary>Represents renderer-independent user-interface state.</summary>
Public MustInherit Class UserInterfaceEngineBase
    ''' <summary>Updates one user-interface frame and returns frame-level decisions.</summary>
    Public MustOverride Function UpdateFrame() As FrameDecision

    Protected Sub New()
    End Sub
End Class
