' Holds a generated map for preview. The size, the two camps, the flags and the flag count to win
' are set once through the protected constructor. A subclass must supply terrain per hex and may
' override roads and elevation.
Imports System.Drawing
Imports LORDETRA.Terrain

''' <summary>How much high ground a generated map gets.</summary>
Public Enum MountainAmount
    Auto
    None
    Low
    Medium
    High
End Enum

''' <summary>A generated map the player previews before committing: it shows the
''' terrain and the victory flags with each flag's owner, so the player can accept
''' or reroll it.</summary>
Public MustInherit Class ProceduralPreview
    Public ReadOnly MapSize As Size
    Public ReadOnly WestCamp As Point
    Public ReadOnly EastCamp As Point
    Public ReadOnly Flags As IReadOnlyList(Of VictoryFlagView)
    Public ReadOnly FlagsToWin As Integer
    Protected Sub New(mapSize As Size, west As Point, east As Point,
                   flags As IReadOnlyList(Of VictoryFlagView), flagsToWin As Integer)
        Me.MapSize = mapSize : Me.WestCamp = west : Me.EastCamp = east
        Me.Flags = flags : Me.FlagsToWin = flagsToWin
    End Sub
    ' The generated terrain, read per hex.
    Public MustOverride Function TerrainAt(x As Integer, y As Integer) As TerrainKind
    Public Overridable Function RoadMask(x As Integer, y As Integer) As Integer
        ' 63 has all six low bits set, one per edge 0..5.
        Return 63 ' every edge
    End Function
    Public Overridable Function ElevationAt(x As Integer, y As Integer) As Integer
        ' A subclass that does not override this yields a level map.
        Return 0 ' flat: 0 everywhere
    End Function
End Class
