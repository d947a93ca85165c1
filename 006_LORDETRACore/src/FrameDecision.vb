' Immutable bundle of what one user-interface update asks the host to do next. It can schedule
' another frame after a delay, switch to a render mode by id, close, keep frames running while
' dragging, or report an error. UserInterfaceEngineBase.UpdateFrame returns one per frame.
''' <summary>Carries user-interface work scheduled during one frame.</summary>
Public NotInheritable Class FrameDecision
    ''' <summary>Requests the next frame.</summary>
    Public ReadOnly Property NextFrameDelayMilliseconds As Integer
    ''' <summary>Requests a graphics engine selection.</summary>
    Public ReadOnly Property RequestedModeId As String

    ''' <summary>Requests application termination.</summary>
    Public ReadOnly Property CloseRequested As Boolean

    ''' <summary>Reports whether a user-interface engine requests another continuous frame.</summary>
    Public ReadOnly Property IsDragging As Boolean

    ''' <summary>Reports the latest graphics engine error.</summary>
    Public ReadOnly Property ErrorMessage As String

    ''' <summary>Creates one frame decision.</summary>
    Public Sub New(Optional nextFrameDelayMilliseconds As Integer = -1, Optional requestedModeId As String = Nothing, Optional closeRequested As Boolean = False, Optional isDragging As Boolean = False, Optional errorMessage As String = Nothing)
        ' With no arguments the decision carries a delay of -1, no mode id, no error, and both
        ' flags False.
        Me.NextFrameDelayMilliseconds = nextFrameDelayMilliseconds
        Me.RequestedModeId = requestedModeId
        Me.CloseRequested = closeRequested
        Me.IsDragging = isDragging
        Me.ErrorMessage = errorMessage
    End Sub
End Class
