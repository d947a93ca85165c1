''' <summary>Names a material on terrain prism geometry whose lighting and color tone are resolved by the frontend.</summary>
Public Enum PrismMaterial

    ''' <summary>The upward terrain face.</summary>
    Top

    ''' <summary>The inherent grassy top of a plant terrain.</summary>
    Grass

    ''' <summary>Dry compressed earth.</summary>
    Rock

End Enum
