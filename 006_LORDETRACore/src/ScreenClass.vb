' Keeps windows in the order they were added, drawing them in that order and hit-testing them in
' reverse, so the last added is on top. Moves, presses and releases first refresh hover; a
' qualifying press captures the top window and its button, and until the matching release only
' that window receives routed pointer events. Layout stores the output rectangle that clips
' drawing and hit tests, and windows added afterwards are laid out against it at once.
Imports System
Imports System.Collections.Generic
Imports System.Drawing

''' <summary>Windows placed over one screen, with pointer-aware hit routing.</summary>
Public Class ScreenClass
    Private ReadOnly windows As New List(Of WindowClass)()
    Private ReadOnly background As Color
    ''' <summary>
    ''' Ids start at 1 and are never reused; 0 marks a window on no screen.
    ''' </summary>
    Private nextWindowId As Integer = 1
    Private pressedWindow As WindowClass
    ''' <summary>
    ''' The button that opened the capture; releases of any other button are dropped.
    ''' </summary>
    Private pressedButton As MouseButton
    Private outputBounds As Rectangle

    Public Sub New(ByVal background As Color)
        Me.background = background
    End Sub

    Public Function AddWindow(ByVal window As WindowClass) As Integer
        ' RemoveWindow resets WindowId to 0, so a removed window can be added again.
        If window.Id <> 0 Then Throw New InvalidOperationException("This window already has an owner.")
        window.WindowId = nextWindowId
        nextWindowId += 1
        windows.Add(window)
        ' Before a Layout with positive size there is nothing to fit, so the window waits for
        ' Layout.
        If outputBounds.Width > 0 AndAlso outputBounds.Height > 0 Then window.Layout(GetWindowBounds(window, outputBounds.Size))
        Return window.Id
    End Function

    ''' <summary>Removes one window and clears any pointer stream owned by it.</summary>
    Public Sub RemoveWindow(ByVal id As Integer)
        ' An unknown id changes nothing.
        For i As Integer = 0 To windows.Count - 1
            Dim window As WindowClass = windows(i)
            If window.Id = id Then
                If pressedWindow Is window Then
                    pressedWindow = Nothing
                    pressedButton = MouseButton.None
                End If

                window.ClearInteraction()
                window.WindowId = 0
                windows.RemoveAt(i)
                Return
            End If
        Next
    End Sub

    Public Sub Layout(ByVal outputSize As Size)
        outputBounds = New Rectangle(Point.Empty, outputSize)
        For Each window In windows
            window.Layout(GetWindowBounds(window, outputSize))
        Next
    End Sub

    ''' <summary>
    ''' Every window fills the whole output unless a subclass overrides this.
    ''' </summary>
    Protected Overridable Function GetWindowBounds(ByVal window As WindowClass, ByVal outputSize As Size) As Rectangle
        Return New Rectangle(Point.Empty, outputSize)
    End Function

    Public Sub BuildDrawCommands(ByVal batch As DrawingBatch)
        batch.Clear(background)
        For Each window In windows
            ' Each window draws clipped to its share of the output; one wholly off screen is
            ' skipped.
            Dim bounds As Rectangle = Rectangle.Intersect(outputBounds, window.Bounds)
            If bounds.Width > 0 AndAlso bounds.Height > 0 Then
                batch.PushClip(bounds)
                window.BuildDrawCommands(batch)
                batch.PopClip()
            End If
        Next
    End Sub

    ''' <summary>Returns the active window after updating hover state.</summary>
    Public Function UpdateHover(ByVal position As Point) As WindowClass
        Dim active As WindowClass = Nothing
        ' Walks from top to bottom; the first window containing the point becomes active, but
        ' every window is updated so the rest drop their hover.
        For i As Integer = windows.Count - 1 To 0 Step -1
            Dim window As WindowClass = windows(i)
            If active Is Nothing AndAlso outputBounds.Contains(position) AndAlso window.Bounds.Contains(position) Then
                active = window
            End If
            ' While another window holds a press, the window under the pointer is told the pointer
            ' is outside it, so nothing else lights up during a drag.
            window.UpdateHover(position, active Is window AndAlso (pressedWindow Is Nothing OrElse pressedWindow Is window))
        Next
        Return active
    End Function

    Public Sub HandleInput(ByVal input As InputEvent)
        ' Wheel events match no case here and are ignored.
        Select Case input.Kind
            Case InputEventKind.KeyPressed, InputEventKind.KeyReleased
                HandleKey(input)
            Case InputEventKind.FocusLost
                ClearInteraction()
            Case InputEventKind.MouseCaptureLost
                ClearPointerInteraction()
            Case InputEventKind.MousePressed, InputEventKind.MouseReleased, InputEventKind.MouseMoved
                Dim active As WindowClass = UpdateHover(input.Position)
                If input.Kind = InputEventKind.MousePressed Then
                    ' A press is taken only when no capture is open, a window is under the
                    ' pointer, and the button is Left, or Right over a part that accepts it; e.g.
                    ' a second button pressed mid-drag is dropped.
                    If pressedWindow IsNot Nothing OrElse active Is Nothing OrElse
                        (input.Button <> MouseButton.Left AndAlso
                        (input.Button <> MouseButton.Right OrElse Not active.AcceptsRightPress())) Then Return
                    pressedWindow = active
                    pressedButton = input.Button
                ElseIf input.Kind = InputEventKind.MouseReleased AndAlso input.Button <> pressedButton Then
                    Return
                End If

                If pressedWindow IsNot Nothing Then
                    ' The captured window gets its whole stream and is told whether the pointer is
                    ' still over it; moves with no capture are not routed.
                    pressedWindow.RoutePointer(input, active Is pressedWindow)
                    If input.Kind = InputEventKind.MouseReleased Then
                        pressedWindow = Nothing
                        pressedButton = MouseButton.None
                        ' Hover was held back during the capture, so it is recomputed once the
                        ' capture ends.
                        UpdateHover(input.Position)
                    End If
                End If
        End Select
    End Sub

    Protected Overridable Sub HandleKey(ByVal input As InputEvent)
    End Sub

    ''' <summary>
    ''' Focus loss clears all pointer state; subclasses may add more.
    ''' </summary>
    Public Overridable Sub ClearInteraction()
        ClearPointerInteraction()
    End Sub

    ''' <summary>
    ''' Drops the capture and every window's hover and press without routing a release, so nothing
    ''' activates.
    ''' </summary>
    Private Sub ClearPointerInteraction()
        pressedWindow = Nothing
        pressedButton = MouseButton.None
        For Each window In windows
            window.ClearInteraction()
        Next
    End Sub
End Class
