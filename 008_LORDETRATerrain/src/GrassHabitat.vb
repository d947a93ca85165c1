' Habitats whose order sets each one's block of grass-patch sprites.
Public Enum GrassHabitat
    Meadow
    Woodland
    Verge
    Trampled
    Dune
    Volcano
    Dry
End Enum
