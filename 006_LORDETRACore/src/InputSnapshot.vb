' Read-only result of one input poll. Its constructor is Friend, so only code in this assembly
' builds snapshots, and callers query held keys and buttons through the two lookup methods.
Imports System.Drawing

''' <summary>Carries the input state collected since the previous poll.</summary>
Public NotInheritable Class InputSnapshot
    ''' <summary>
    ''' The arrays are stored as passed, not copied.
    ''' </summary>
    Private ReadOnly keys As InputKey()
    Private ReadOnly buttons As MouseButton()

    ''' <summary>Gets the latest pointer position.</summary>
    Public ReadOnly Property MousePosition As Point

    ''' <summary>Gets the buffered input events.</summary>
    Public ReadOnly Property Events As IReadOnlyList(Of InputEvent)

    ''' <summary>Gets the accumulated wheel rotation.</summary>
    Public ReadOnly Property WheelDelta As Integer

    Friend Sub New(position As Point, keys As InputKey(), buttons As MouseButton(), events As IReadOnlyList(Of InputEvent), wheelDelta As Integer)
        Me.MousePosition = position
        Me.keys = keys
        Me.buttons = buttons
        Me.Events = events
        Me.WheelDelta = wheelDelta
    End Sub

    ''' <summary>Reports whether a key is held down.</summary>
    Public Function IsKeyDown(key As InputKey) As Boolean
        ' Array.IndexOf scans the held keys, so a key missing from the array, or an empty array,
        ' reports False.
        Return Array.IndexOf(Me.keys, key) >= 0
    End Function

    ''' <summary>Reports whether a mouse button is held down.</summary>
    Public Function IsMouseDown(button As MouseButton) As Boolean
        ' Same linear scan, over the held buttons.
        Return Array.IndexOf(Me.buttons, button) >= 0
    End Function
End Class
