' Immutable record of one keyboard, mouse or wheel input. Fields the caller does not set keep
' their defaults: no key, no button, point (0,0), zero wheel delta and not repeated.
' GraphicsEngine.EnqueueInput buffers these events until PollInput returns them in a snapshot.
Imports System.Drawing

''' <summary>Describes one platform-neutral input event.</summary>
Public Structure InputEvent
    ''' <summary>Gets the event kind.</summary>
    Public ReadOnly Property Kind As InputEventKind

    ''' <summary>Gets the key for keyboard events.</summary>
    Public ReadOnly Property Key As InputKey

    ''' <summary>Gets the pointer position in logical screen coordinates.</summary>
    Public ReadOnly Property Position As Point

    ''' <summary>Gets the mouse button for button events.</summary>
    Public ReadOnly Property Button As MouseButton

    ''' <summary>Gets the wheel rotation for wheel events.</summary>
    Public ReadOnly Property WheelDelta As Integer

    ''' <summary>Reports whether a key event is an automatic repeat.</summary>
    Public ReadOnly Property IsRepeat As Boolean

    ''' <summary>Creates one input event.</summary>
    Public Sub New(kind As InputEventKind, Optional key As InputKey = InputKey.None, Optional position As Point = Nothing, Optional button As MouseButton = MouseButton.None, Optional wheelDelta As Integer = 0, Optional isRepeat As Boolean = False)
        Me.Kind = kind
        Me.Key = key
        Me.Position = position
        Me.Button = button
        Me.WheelDelta = wheelDelta
        Me.IsRepeat = isRepeat
    End Sub
End Structure
