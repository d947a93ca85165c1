' Unit poses; the values 0, 1 and 2 enter sprite-index arithmetic directly.
''' <summary>
''' Identifies one unit pose in the sprite banks.
''' </summary>
Public Enum UnitSpriteAnimation
    Idle
    Movement
    Attack
End Enum
