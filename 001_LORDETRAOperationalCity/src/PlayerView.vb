' Enumerations the renderer reads: how well each hex is known to the player, and the reason a
' sight line reaches its target or stops.
''' <summary>How visible a hex is to the player: explored or unexplored, terrain
''' in sight, units in sight.</summary>
Public Enum PlayerHexVisibility
    Unexplored
    Explored
    TerrainVisible
    UnitsVisible
End Enum

''' <summary>The renderer's name for why a sight line works or is stopped.</summary>
Public Enum PlayerSightStatus
    OutOfRange
    Blocked
    TerrainOnly
    UnitsDetectable
    TerrainVisible
    RidgeBlocked
    UnknownTerrain
End Enum
