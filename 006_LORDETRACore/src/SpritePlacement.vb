' Immutable sprite id with its destination bounds and an optional clip, used in occluder and
' outline member lists.
Imports System.Drawing

''' <summary>Identifies an original artwork sprite and its destination footprint.</summary>
Public Structure SpritePlacement
    Public Sub New(spriteId As Integer, bounds As Rectangle, Optional clip As Rectangle = Nothing)
        Me.SpriteId = spriteId
        Me.Bounds = bounds
        Me.Clip = clip
    End Sub

    ''' <summary>The low-level identifier used by CPU artwork decoders.</summary>
    Public ReadOnly SpriteId As Integer
    ''' <summary>The destination footprint.</summary>
    Public ReadOnly Bounds As Rectangle
    ''' <summary>
    ''' The default clip is Rectangle.Empty, and DrawGroupOutline treats a lone member with an empty
    ''' clip as a plain sprite outline.
    ''' </summary>
    Public ReadOnly Clip As Rectangle
End Structure
