' Holds parts in the order they were added, drawing them in that order and hit-testing them in
' reverse, so the last added is on top. ScreenClass drives it: UpdateHover picks the hovered part,
' and RoutePointer receives one captured press-move-release stream, letting one part own the press
' or noting a left press on empty space. A release then raises OnButtonActivated with the part's
' Id or OnBackgroundClick, both empty hooks for subclasses.
Imports System
Imports System.Collections.Generic
Imports System.Drawing

''' <summary>An ordered group of retained parts and a window-owned pointer stream.</summary>
Public Class WindowClass
    Private ReadOnly subParts As New List(Of SubPartClass)()
    ''' <summary>
    ''' Part ids start at 1 in each window and are never reused.
    ''' </summary>
    Private nextSubPartId As Integer = 1
    Private hoveredPart As SubPartClass
    Private pressedPart As SubPartClass
    Private backgroundPressed As Boolean
    ''' <summary>
    ''' Set by ScreenClass when the window is added and reset to 0 on removal.
    ''' </summary>
    Friend WindowId As Integer
    Private panelBounds As Rectangle

    Public ReadOnly Property Id() As Integer
        Get
            Return WindowId
        End Get
    End Property

    Public ReadOnly Property Bounds() As Rectangle
        Get
            Return panelBounds
        End Get
    End Property

    Public Function AddSubPart(ByVal part As SubPartClass) As Integer
        ' RemoveSubPart resets Id to 0, so a removed part can be added again.
        If part.Id <> 0 Then Throw New InvalidOperationException("This subpart already has an owner.")
        part.Id = nextSubPartId
        nextSubPartId += 1
        subParts.Add(part)
        Return part.Id
    End Function

    ''' <summary>Removes one part and clears hover and press ownership held by it.</summary>
    Public Sub RemoveSubPart(ByVal id As Integer)
        For i As Integer = 0 To subParts.Count - 1
            Dim part As SubPartClass = subParts(i)
            If part.Id = id Then
                ' Dropping both references keeps later hover or release handling from reaching a
                ' part no longer in the list.
                If hoveredPart Is part Then hoveredPart = Nothing
                If pressedPart Is part Then pressedPart = Nothing
                part.ClearInteraction()
                part.Id = 0
                subParts.RemoveAt(i)
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stored first so LayoutSubParts overrides can read Bounds.
    ''' </summary>
    Public Sub Layout(ByVal outputBounds As Rectangle)
        panelBounds = outputBounds
        LayoutSubParts()
    End Sub

    Protected Overridable Sub LayoutSubParts()
    End Sub

    Public Overridable Sub BuildDrawCommands(ByVal batch As DrawingBatch)
        For Each part In subParts
            If part.Visible Then
                Dim screenBounds As Rectangle = part.Bounds
                ' Part bounds are window-relative; e.g. a part at (10,5) in a window at (100,200)
                ' draws at (110,205), and is skipped if wholly outside the window.
                screenBounds.Offset(Bounds.Location)
                If Bounds.IntersectsWith(screenBounds) Then
                    batch.PushClip(screenBounds)
                    part.BuildDrawCommands(batch, screenBounds)
                    batch.PopClip()
                End If
            End If
        Next
    End Sub

    Friend Sub UpdateHover(ByVal position As Point, ByVal insideWindow As Boolean)
        ' Hover is rebuilt each call; with insideWindow False no part stays hovered.
        If hoveredPart IsNot Nothing Then hoveredPart.IsHovered = False
        hoveredPart = Nothing
        If insideWindow Then
            Dim local As New Point(position.X - Bounds.X, position.Y - Bounds.Y)
            For i As Integer = subParts.Count - 1 To 0 Step -1
                Dim part As SubPartClass = subParts(i)
                ' A disabled part still wins the hit test and blocks parts beneath it, but its
                ' IsHovered stays False, as does any part while a different part holds the press.
                If part.Visible AndAlso part.AcceptsPointer AndAlso part.Bounds.Contains(local) Then
                    hoveredPart = part
                    part.IsHovered = part.Enabled AndAlso (pressedPart Is Nothing OrElse pressedPart Is part)
                    Return
                End If
            Next
        End If
    End Sub

    Friend Function AcceptsRightPress() As Boolean
        ' Depends on the hovered part, so UpdateHover must run first, as ScreenClass does.
        Return hoveredPart IsNot Nothing AndAlso hoveredPart.Enabled AndAlso hoveredPart.AcceptsRightPointer
    End Function

    Friend Sub RoutePointer(ByVal input As InputEvent, ByVal insideWindow As Boolean)
        Select Case input.Kind
            Case InputEventKind.MousePressed
                ' Empty space counts only for the left button; a press on a disabled part neither
                ' presses it nor counts as background.
                backgroundPressed = input.Button = MouseButton.Left AndAlso hoveredPart Is Nothing
                If hoveredPart IsNot Nothing AndAlso hoveredPart.Enabled Then
                    pressedPart = hoveredPart
                    pressedPart.IsPressed = True
                    pressedPart.HandlePointer(input)
                End If
            Case InputEventKind.MouseMoved
                ' The IsPressed check skips a part hidden or disabled since the press.
                If pressedPart IsNot Nothing AndAlso pressedPart.IsPressed Then
                    pressedPart.HandlePointer(input)
                End If
            Case InputEventKind.MouseReleased
                Dim part As SubPartClass = pressedPart
                pressedPart = Nothing
                ' A background click needs a left background press, then a release inside the
                ' window with no part under it.
                Dim background As Boolean = backgroundPressed AndAlso insideWindow AndAlso hoveredPart Is Nothing
                backgroundPressed = False
                If part IsNot Nothing AndAlso part.IsPressed Then
                    Dim activated As Boolean = part.HandlePointer(input)
                    part.IsPressed = False
                    ' A right-button stream still reaches HandlePointer but never raises
                    ' OnButtonActivated.
                    If activated AndAlso input.Button = MouseButton.Left Then OnButtonActivated(part.Id)
                ElseIf background Then
                    OnBackgroundClick()
                End If
        End Select
    End Sub

    Protected Overridable Sub OnButtonActivated(ByVal id As Integer)
    End Sub

    Protected Overridable Sub OnBackgroundClick()
    End Sub

    ''' <summary>
    ''' Unlike RemoveSubPart, every part stays; only interaction state is dropped.
    ''' </summary>
    Public Sub ClearInteraction()
        For Each part In subParts
            part.ClearInteraction()
        Next
        hoveredPart = Nothing
        pressedPart = Nothing
        backgroundPressed = False
    End Sub
End Class
