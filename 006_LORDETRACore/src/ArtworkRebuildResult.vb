' Outcome of an artwork rebuild: a success flag plus an optional message. GraphicsEngine returns a
' failed result with no message when no artwork service is configured.
''' <summary>Carries the outcome of an artwork rebuild.</summary>
Public Structure ArtworkRebuildResult
    ''' <summary>Reports whether artwork rebuilding completed.</summary>
    Public ReadOnly Property Succeeded As Boolean

    ''' <summary>Gets the rebuild failure message, if any.</summary>
    Public ReadOnly Property ErrorMessage As String

    ''' <summary>Creates one rebuild result.</summary>
    Public Sub New(succeeded As Boolean, Optional errorMessage As String = Nothing)
        Me.Succeeded = succeeded
        Me.ErrorMessage = errorMessage
    End Sub
End Structure
