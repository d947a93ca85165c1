' Plant kinds; their values offset plant sprite ids and remembered ids.
Public Enum PlantKind
    Tree
    SmallTree
    Bush
End Enum
