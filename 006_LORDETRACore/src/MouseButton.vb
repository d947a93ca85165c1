' Mouse buttons, where None is zero, the value of any unset MouseButton.
''' <summary>
''' Identifies one mouse button reported by the native frontend.
''' </summary>
Public Enum MouseButton
    None
    Left
    Right
    Middle
End Enum
