' Collects input events from any thread under one lock and turns them into per-frame snapshots.
' Enqueue appends each event and folds it into the live held keys, held buttons, pointer position
' and summed wheel delta. Poll copies that live state together with the queued events, then
' empties the queue and zeroes the wheel sum, so each event lands in one snapshot only.
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Drawing

''' <summary>Orders live input events and produces immutable frame snapshots.</summary>
Public NotInheritable Class InputBuffer
    Private Shared ReadOnly NoEvents As InputEvent() = Array.Empty(Of InputEvent)()

    Private ReadOnly gate As New Object()
    Private ReadOnly events As New List(Of InputEvent)()
    Private ReadOnly keys As New HashSet(Of InputKey)()
    Private ReadOnly buttons As New HashSet(Of MouseButton)()
    Private position As Point
    Private wheelDelta As Integer
    ''' <summary>
    ''' Returned by Poll when nothing was queued; after each non-empty Poll it holds that poll's
    ''' keys, buttons and position, with no events and zero wheel delta.
    ''' </summary>
    Private idleSnapshot As New InputSnapshot(Point.Empty, Array.Empty(Of InputKey)(), Array.Empty(Of MouseButton)(),
        NoEvents, 0)

    ''' <summary>Updates live state and stores the event in receipt order.</summary>
    Public Sub Enqueue(ByVal input As InputEvent)
        SyncLock gate
            Select Case input.Kind
                Case InputEventKind.KeyPressed
                    keys.Add(input.Key)
                Case InputEventKind.KeyReleased
                    keys.Remove(input.Key)
                Case InputEventKind.MousePressed
                    buttons.Add(input.Button)
                    position = input.Position
                Case InputEventKind.MouseReleased
                    buttons.Remove(input.Button)
                    position = input.Position
                Case InputEventKind.MouseMoved
                    position = input.Position
                Case InputEventKind.MouseWheel
                    position = input.Position
                    wheelDelta += input.WheelDelta
                Case InputEventKind.FocusLost
                    ' Losing focus empties both held sets but keeps the pointer position.
                    keys.Clear()
                    buttons.Clear()
                Case InputEventKind.MouseCaptureLost
                    ' Losing capture releases only the buttons; held keys stay.
                    buttons.Clear()
            End Select

            events.Add(input)
        End SyncLock
    End Sub

    ''' <summary>Collects queued events and clears per-moment state.</summary>
    Public Function Poll() As InputSnapshot
        SyncLock gate
            ' Live state only changes through Enqueue, which always queues an event, so with none
            ' queued the cached snapshot is still accurate.
            If events.Count = 0 Then Return idleSnapshot
            Dim keyCopy(keys.Count - 1) As InputKey
            Dim buttonCopy(buttons.Count - 1) As MouseButton
            keys.CopyTo(keyCopy)
            buttons.CopyTo(buttonCopy)

            Dim snapshot As New InputSnapshot(position, keyCopy, buttonCopy,
                New ReadOnlyCollection(Of InputEvent)(events.ToArray()), wheelDelta)
            ' The next idle snapshot shares these copied arrays but carries no events and no wheel
            ' movement.
            idleSnapshot = New InputSnapshot(position, keyCopy, buttonCopy, NoEvents, 0)
            events.Clear()
            wheelDelta = 0
            Return snapshot
        End SyncLock
    End Function
End Class
