' Base for a backend's artwork service. Subclasses must rebuild and dispose their artwork, while
' inventory, animation frame counts and pixel visibility have permissive defaults. GraphicsEngine
' forwards its artwork calls here and falls back to the same defaults when no service is
' configured.
Imports System.Drawing

''' <summary>Represents backend-owned artwork state and rebuild behavior.</summary>
Public MustInherit Class ArtworkServiceBase
    Implements IDisposable

    ''' <summary>Rebuilds artwork assets and returns the outcome.</summary>
    Public MustOverride Function Rebuild() As ArtworkRebuildResult

    ''' <summary>Lists artwork assets, optionally restricted to resident ones.</summary>
    Public Overridable Function Inventory(resident As Boolean) As List(Of AssetEntry)
        ' The default lists nothing, whether or not resident is set.
        Return New List(Of AssetEntry)
    End Function

    ''' <summary>Returns the animated frame count used by visibility policy.</summary>
    ''' <remarks>Visibility policies use this to animate passive scenery sprites without clocking artwork ids that have no animation frames.</remarks>
    Public Overridable Function GetAnimationFrameCount(firstSpriteId As Integer, defaultCount As Integer) As Integer
        Return defaultCount
    End Function

    ''' <summary>Reports whether a visible sprite pixel is not transparent.</summary>
    ''' <remarks>Visibility policies use this to ignore artwork margins that are not visible to the user.</remarks>
    Public Overridable Function IsSpritePixelVisible(spriteId As Integer, dimensions As Size, pixel As Point) As Boolean
        ' The default test only checks bounds. With dimensions 16×8, pixel (15,7) is visible while
        ' (16,0) and (-1,0) are not, because the rectangle spans 0 to width and height exclusive.
        Return New Rectangle(Point.Empty, dimensions).Contains(pixel)
    End Function

    Protected Sub New()
    End Sub

    ''' <summary>Releases backend-owned artwork resources.</summary>
    Public MustOverride Sub Dispose() Implements IDisposable.Dispose
End Class
