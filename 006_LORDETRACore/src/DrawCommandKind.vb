' Lists the kinds of draw command sent to the native frontend. The summary line for each kind
' names the command fields it reads, such as TextValue, FontId, StrokeTicks or Visibility.
''' <summary>
''' The kind of native frontend draw command.
''' Clear         - clears the target using the command's color.
''' DrawSprite    - draws a sprite frame at an integer screen position.
''' FillRectangle - fills an integer rectangle with an ARGB color.
''' DrawText      - draws TextValue using FontId at an integer screen position.
''' PushClip      - replaces the current clip with an integer rectangle.
''' PopClip       - restores the previous clip.
''' DrawScaledLayer - draws a sprite-frame source rectangle scaled into a destination rectangle.
''' DrawSpriteOutline - draws a tinted one-pixel silhouette of a sprite-frame source rectangle.
''' RevealOccludedSprite - draws a tinted silhouette of LayerWidth x LayerHeight behind the source rectangle.
''' FillOpacityMask - fills the rectangles of every terrain tile whose foliage or construction substantially hides a source rectangle.
''' DrawSurfaceSprite - draws a battlefield sprite with a material from its own projected drop shadow.
''' FillSurfaceMask - fills the rectangles of terrain tiles whose projected shadow covers a source rectangle.
''' DrawPrismSurface - draws mirror-pair side faces and an optional lower-player top of a source terrain field.
''' SetSpriteTint - tints opaque pixels of a sprite frame for the following draw commands at StrokeTicks percent.
''' DrawObstructingPlant - draws a selected whole plant from its recorded world-origin for a viewer above and in front of it.
''' DrawAssetPreview - draws a scaled preview of one sprite frame, or fills a rectangle transparently when SpriteId is -1.
''' DrawGroupOutline - draws the outer one-pixel border of the union of terrain RepeatCount cells at CellWidth and CellHeight.
''' DrawFadedSprite - draws a semi-transparent sprite layer whose pixels fade in from their centers and out toward their edges at Visibility, which can exceed one while a layer is being held at peak brightness.
''' </summary>
Public Enum DrawCommandKind
    ''' <summary>
    ''' Members take implicit values that count up from zero in declaration order, so Clear is 0
    ''' and DrawFadedSprite is 17. This order differs from the summary list: DrawText is 2 and
    ''' FillRectangle is 3. Inserting or reordering a member renumbers every later kind.
    ''' </summary>
    Clear
    DrawSprite
    DrawText
    FillRectangle
    ''' <summary>
    ''' PushClip and PopClip work as a stack: each PopClip returns to the clip that was current
    ''' before the latest unmatched PushClip.
    ''' </summary>
    PushClip
    PopClip
    DrawScaledLayer
    DrawSpriteOutline
    RevealOccludedSprite
    FillOpacityMask
    DrawSurfaceSprite
    FillSurfaceMask
    DrawPrismSurface
    ''' <summary>
    ''' SetSpriteTint changes the draw commands that follow it, so its place in the command
    ''' sequence decides which sprites are tinted.
    ''' </summary>
    SetSpriteTint
    DrawObstructingPlant
    DrawAssetPreview
    DrawGroupOutline
    DrawFadedSprite
End Enum
