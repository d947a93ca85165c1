' The game window of a render mode. It turns Windows Forms keyboard, mouse, wheel, focus and
' capture events into the engine's InputEvents, reports its client size, focus and visibility as
' the DisplayInfo, and raises FrameWanted whenever input, a resize or a repaint asks for a frame.
Public MustInherit Class WindowsHostBase
    Inherits Form

    Private ReadOnly graphics As GraphicsEngine
    ''' <summary>Keys down now, so a second KeyDown without a KeyUp counts as a repeat.</summary>
    Private ReadOnly heldKeys As New HashSet(Of Keys)

    Public Event FrameWanted As EventHandler

    Protected Sub New(graphics As GraphicsEngine)
        Me.graphics = graphics
        Text = LORDETRA.OperationalCity.OperationalCityUserInterfaceEngine.GameTitle
        ClientSize = New Size(1024, 720)
        StartPosition = FormStartPosition.CenterScreen
        KeyPreview = True
    End Sub

    Public ReadOnly Property Display As DisplayInfo
        Get
            Return New DisplayInfo(ClientSize, ContainsFocus, Visible AndAlso WindowState <> FormWindowState.Minimized)
        End Get
    End Property

    Private Sub Send(input As InputEvent)
        graphics.EnqueueInput(input)
        RaiseEvent FrameWanted(Me, EventArgs.Empty)
    End Sub

    Private Shared Function ButtonOf(button As MouseButtons) As MouseButton
        Select Case button
            Case MouseButtons.Left : Return MouseButton.Left
            Case MouseButtons.Right : Return MouseButton.Right
            Case MouseButtons.Middle : Return MouseButton.Middle
            Case Else : Return MouseButton.None
        End Select
    End Function

    ''' <summary>Arrow keys and Tab reach OnKeyDown instead of moving focus between controls.</summary>
    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        Return True
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' InputKey values are the Windows virtual-key codes that Keys also uses.
        Send(New InputEvent(InputEventKind.KeyPressed, CType(e.KeyCode, InputKey), isRepeat:=Not heldKeys.Add(e.KeyCode)))
        e.Handled = True
    End Sub

    Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
        heldKeys.Remove(e.KeyCode)
        Send(New InputEvent(InputEventKind.KeyReleased, CType(e.KeyCode, InputKey)))
        e.Handled = True
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Send(New InputEvent(InputEventKind.MousePressed, position:=e.Location, button:=ButtonOf(e.Button)))
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        Send(New InputEvent(InputEventKind.MouseReleased, position:=e.Location, button:=ButtonOf(e.Button)))
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Send(New InputEvent(InputEventKind.MouseMoved, position:=e.Location))
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        Send(New InputEvent(InputEventKind.MouseWheel, position:=e.Location, wheelDelta:=e.Delta))
    End Sub

    Protected Overrides Sub OnDeactivate(e As EventArgs)
        MyBase.OnDeactivate(e)
        heldKeys.Clear()
        Send(New InputEvent(InputEventKind.FocusLost))
    End Sub

    Protected Overrides Sub OnActivated(e As EventArgs)
        MyBase.OnActivated(e)
        RaiseEvent FrameWanted(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnMouseCaptureChanged(e As EventArgs)
        MyBase.OnMouseCaptureChanged(e)
        If Not Capture Then Send(New InputEvent(InputEventKind.MouseCaptureLost))
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        RaiseEvent FrameWanted(Me, EventArgs.Empty)
    End Sub

    ''' <summary>The frame is redrawn by the renderer, so the background is left alone.</summary>
    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        RaiseEvent FrameWanted(Me, EventArgs.Empty)
    End Sub
End Class
