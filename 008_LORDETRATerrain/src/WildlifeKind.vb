' The four kinds of wildlife, numbered 0 to 3 in order.
Public Enum WildlifeKind
    Butterfly
    Rabbit
    Songbird
    Fish
End Enum
