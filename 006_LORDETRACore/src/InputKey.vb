' Keyboard keys, each given an explicit numeric code, so a value stays fixed whatever the
' declaration order.
''' <summary>
''' Identifies one keyboard key. Key values are independent from the native frontend.
''' </summary>
Public Enum InputKey

    None = 0

    Enter = 13 'ENTER

    Escape = 27

    PageUp = 33
    PageDown = 34
    [End] = 35
    Home = 36

    Left = 37
    Up = 38
    Right = 39
    Down = 40

    ''' <summary>
    ''' Digit and letter keys equal the character codes of '1' to '6' and of uppercase letters,
    ''' so D1 is 49 and A is 65.
    ''' </summary>
    D1 = 49
    D2 = 50
    D3 = 51
    D4 = 52
    D5 = 53
    D6 = 54

    A = 65
    ''' <summary>
    ''' W, S and D are declared out of numeric order; because their values are explicit, the
    ''' order has no effect.
    ''' </summary>
    W = 87
    S = 83
    D = 68
    L = 76

    NumPad0 = 96
    NumPad1 = 97
    NumPad2 = 98
    NumPad3 = 99
    NumPad4 = 100
    NumPad5 = 101
    NumPad6 = 102

    NumPad7 = 103
    NumPad8 = 104
    NumPad9 = 105

    Add = 107
    Subtract = 109

    F1 = 112
    F2 = 113
    F3 = 114
    F4 = 115
    F5 = 116

    OemPlus = 187
    OemMinus = 189
End Enum
