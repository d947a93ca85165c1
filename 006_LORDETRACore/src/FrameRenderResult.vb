' Pairs a renderer's success flag with its draw time. GraphicsEngine.Render reports zero seconds
' whenever drawing failed or no renderer was selected.
''' <summary>Carries the outcome of rendering one frame.</summary>
Public Structure FrameRenderResult
    ''' <summary>Reports whether the active renderer succeeded.</summary>
    Public ReadOnly Property Success As Boolean

    ''' <summary>Gets the renderer-reported draw duration in seconds.</summary>
    Public ReadOnly Property DrawSeconds As Double

    ''' <summary>Creates one frame render result.</summary>
    Public Sub New(success As Boolean, drawSeconds As Double)
        ' The default value equals a failed frame: Success False and DrawSeconds 0.
        Me.Success = success
        Me.DrawSeconds = drawSeconds
    End Sub
End Structure
