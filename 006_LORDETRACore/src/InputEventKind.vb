' Kinds of input event reported by the native frontend: key presses and releases, mouse presses,
' releases, movement and wheel, and loss of focus or mouse capture.
''' <summary>
''' The kind of native frontend input event.
''' KeyPressed           - a translated key press has happened.
''' KeyReleased          - a translated key release has happened.
''' MousePressed         - a mouse button press has happened at integer screen coordinates.
''' MouseReleased        - a mouse button release has happened at integer screen coordinates.
''' MouseMoved           - the mouse cursor has moved to integer screen coordinates.
''' MouseWheel           - the mouse wheel has rotated at integer screen coordinates; Delta is positive for scrolling away from the player and negative toward them.
''' FocusLost            - the native window has lost input focus.
''' MouseCaptureLost     - a native mouse capture has ended.
''' FocusGained          - the native window has gained input focus.
''' None                 - no input.
''' </summary>
Public Enum InputEventKind
    ''' <summary>
    ''' Values count implicitly from zero, so KeyPressed is 0 and MouseCaptureLost is 7. Of
    ''' these kinds, only MouseWheel carries a signed Delta.
    ''' </summary>
    KeyPressed
    KeyReleased
    MousePressed
    MouseReleased
    MouseMoved
    MouseWheel
    FocusLost
    MouseCaptureLost
    FocusGained
    None
End Enum
