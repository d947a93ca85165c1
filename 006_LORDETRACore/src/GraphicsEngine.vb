' Central coordinator that owns the active renderer and the optional artwork service. Hosts feed
' it input events and display state, select a renderer for a mode, then call Render each frame
' with a recorded DrawingBatch. Artwork queries fall back to permissive defaults when no service
' is set. RebuildArtwork clears the renderer's artwork references first, and Dispose releases the
' renderer before the artwork service.
Imports System.Drawing

''' <summary>Coordinates rendering modes, artwork services, display state, and input.</summary>
Public NotInheritable Class GraphicsEngine
    Implements IDisposable

    Private ReadOnly modeList As IReadOnlyList(Of RenderMode)
    Private ReadOnly artwork As ArtworkServiceBase
    Private ReadOnly inputBuffer As New InputBuffer
    Private displayState As DisplayInfo
    Private selectedMode As RenderMode
    Private selectedRenderer As RendererBase
    Private disposed As Boolean

    ''' <summary>Provides resident runtime memory allocations made by the active renderer.</summary>
    Public ReadOnly MemoryMeter As ApplicationMemoryMeter

    ''' <summary>Creates the engine with configured rendering modes and artwork services.</summary>
    Public Sub New(modes As IEnumerable(Of RenderMode), Optional artwork As ArtworkServiceBase = Nothing, Optional memoryMeter As ApplicationMemoryMeter = Nothing)
        Me.MemoryMeter = memoryMeter
        ' Copying into a list fixes the mode set at construction, so later changes to the caller's
        ' sequence have no effect; an empty set is rejected.
        Dim modeItems As New List(Of RenderMode)(modes)
        If modeItems.Count = 0 Then
            Throw New ArgumentException("Provide at least one render mode.", NameOf(modes))
        End If
        Me.modeList = modeItems.AsReadOnly()
        Me.artwork = artwork
    End Sub

    ''' <summary>Enqueues one platform-neutral input event.</summary>
    Public Sub EnqueueInput(input As InputEvent)
        Me.inputBuffer.Enqueue(input)
    End Sub

    ''' <summary>Updates the known display state.</summary>
    Public Sub UpdateDisplay(display As DisplayInfo)
        Me.displayState = display
    End Sub

    ''' <summary>Gets the current display state.</summary>
    Public ReadOnly Property Display As DisplayInfo
        Get
            Return Me.displayState
        End Get
    End Property

    ''' <summary>Gets the configured rendering modes.</summary>
    Public ReadOnly Property Modes As IReadOnlyList(Of RenderMode)
        Get
            Return Me.modeList
        End Get
    End Property

    ''' <summary>Gets the active rendering mode.</summary>
    Public ReadOnly Property ActiveMode As RenderMode
        Get
            Return Me.selectedMode
        End Get
    End Property

    ''' <summary>Reports whether artwork rebuilding is available.</summary>
    Public ReadOnly Property CanRebuildArtwork As Boolean
        Get
            Return artwork IsNot Nothing
        End Get
    End Property

    ''' <summary>Returns animated frame counts through the configured artwork service.</summary>
    Public Function GetAnimationFrameCount(firstSpriteId As Integer, defaultCount As Integer) As Integer
        Return If(Me.artwork Is Nothing, defaultCount, Me.artwork.GetAnimationFrameCount(firstSpriteId, defaultCount))
    End Function

    ''' <summary>Reports sprite pixel visibility through the configured artwork service.</summary>
    Public Function IsSpritePixelVisible(spriteId As Integer, dimensions As Size, pixel As Point) As Boolean
        ' Without an artwork service every pixel counts as visible, so no margin is trimmed.
        Return Me.artwork Is Nothing OrElse Me.artwork.IsSpritePixelVisible(spriteId, dimensions, pixel)
    End Function

    ''' <summary>Returns the buffered input as a snapshot.</summary>
    Public Function PollInput() As InputSnapshot
        Return Me.inputBuffer.Poll()
    End Function

    ''' <summary>Gets the preview-capable artwork inventory.</summary>
    Public Function ArtworkInventory(resident As Boolean) As List(Of AssetEntry)
        ' Uses the service's inventory, or an empty list when no service is configured.
        Dim entryList = If(Me.artwork?.Inventory(resident), New List(Of AssetEntry))
        ' For resident listings with an active renderer, a summary line naming the mode and the
        ' renderer's TextureInventory goes first. Insert modifies the list the service returned.
        If resident AndAlso Me.selectedRenderer IsNot Nothing Then
            entryList.Insert(0, New AssetEntry(Me.selectedMode.Label, Me.selectedRenderer.TextureInventory, group:="Cache overview"))
        End If
        Return entryList
    End Function

    ''' <summary>Selects a constructed renderer for the requested mode.</summary>
    Public Sub SelectRenderer(mode As RenderMode, renderer As RendererBase)
        ' The previous renderer is released first. If that release throws, the new renderer is
        ' disposed before rethrowing, so the engine ends with no renderer and the caller holds
        ' nothing left to clean up.
        Try
            Me.ReleaseRenderer()
        Catch
            renderer.Dispose()
            Throw
        End Try
        ' From here the engine owns the renderer and disposes it on the next selection, on
        ' ReleaseRenderer or on Dispose. The mode is not checked against Modes.
        Me.selectedRenderer = renderer
        Me.selectedMode = mode
    End Sub

    ''' <summary>Renders one frame through the active renderer.</summary>
    Public Function Render(drawing As DrawingBatch) As FrameRenderResult
        If Me.selectedRenderer Is Nothing Then Return New FrameRenderResult(False, 0)
        ' The size is whatever UpdateDisplay last supplied, and it is empty before the first call.
        ' Draw time is read only after a successful frame.
        Dim succeeded = Me.selectedRenderer.DrawFrame(Me.displayState.Size, drawing)
        Return New FrameRenderResult(succeeded, If(succeeded, Me.selectedRenderer.LastDrawSeconds, 0))
    End Function

    ''' <summary>Rebuilds backend-owned artwork.</summary>
    Public Function RebuildArtwork() As ArtworkRebuildResult
        If Me.artwork Is Nothing Then Return New ArtworkRebuildResult(False, Nothing)
        ' ClearArtwork runs before Rebuild, even if the rebuild then fails.
        If Me.selectedRenderer IsNot Nothing Then Me.selectedRenderer.ClearArtwork()
        Return Me.artwork.Rebuild()
    End Function

    ''' <summary>Releases the active renderer and configured artwork service.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The flag is set before any release, so repeated Dispose calls do nothing even if the
        ' first one threw.
        If Me.disposed Then Return
        Me.disposed = True
        Try
            Me.ReleaseRenderer()
        Finally
            ' Finally disposes the artwork service even when renderer disposal throws.
            Me.artwork?.Dispose()
        End Try
    End Sub

    ''' <summary>Releases the active renderer without releasing configured artwork services.</summary>
    Public Sub ReleaseRenderer()
        Dim renderer = Me.selectedRenderer
        ' Fields are cleared before Dispose runs, so a throwing Dispose still leaves the engine
        ' without a renderer or mode.
        Me.selectedRenderer = Nothing
        Me.selectedMode = Nothing
        If renderer IsNot Nothing Then
            renderer.Dispose()
        End If
    End Sub
End Class
