' Enumerations for the game's coarse time of day and for the factions a player can join.
''' <summary>The time of day as the game coarsely measures it.</summary>
Public Enum DayPhase
    Dawn
    Morning
    Noon
    Afternoon
    Sunset
    Evening
    Midnight
    DeepNight
End Enum

''' <summary>The factions a player can belong to.</summary>
Public Enum GameFaction
    ''' <summary>
    ''' Numbering starts at 1, so the value 0 matches no faction.
    ''' </summary>
    CityGuard = 1
    WildPack = 2
    HippoRiders = 3
    ClockworkUnion = 4
End Enum
