' One recorded drawing step made of a kind, a destination rectangle and two untyped slots, an
' integer value and a details object, whose meaning depends on the kind. DrawingBatch creates
' every command through the Friend constructor. Renderers read commands back through typed
' accessors that cast the slots without checking Kind, so each accessor is valid only for the
' kinds that stored that shape of data.
Imports System.Drawing

''' <summary>Represents one neutral drawing command.</summary>
Public Structure DrawCommand
    Public ReadOnly Property Kind As DrawCommandKind

    ''' <summary>Gets the destination rectangle in logical screen coordinates.</summary>
    Public ReadOnly Property Bounds As Rectangle
    ''' <summary>
    ''' Set only by RevealOccludedSprite commands, from their keepClear argument, and False for
    ''' every other kind.
    ''' </summary>
    Public ReadOnly Property KeepOccludedUnitClear As Boolean

    Friend Sub New(kind As DrawCommandKind, Optional bounds As Rectangle = Nothing, Optional value As Integer = 0, Optional details As Object = Nothing, Optional keepOccludedUnitClear As Boolean = False)
        Me.Kind = kind
        Me.Bounds = bounds
        Me.value = value
        Me.details = details
        Me.KeepOccludedUnitClear = keepOccludedUnitClear
    End Sub

    ''' <summary>Gets the sprite index for image drawing commands.</summary>
    ''' <remarks>The low-level identifier is intended for CPU artwork decoders such as SharedPNG.</remarks>
    Public ReadOnly Property SpriteId As Integer
        Get
            ' value holds a sprite id for sprite-drawing kinds but an ARGB color for Clear,
            ' SetSpriteTint, fills, text and group outlines, so SpriteId and Color read the same
            ' slot.
            Return Me.value
        End Get
    End Property

    ''' <summary>Gets the device-independent preview resource for asset catalog drawing commands.</summary>
    Public ReadOnly Property Preview As AssetEntry
        Get
            Return DirectCast(Me.details, AssetEntry)
        End Get
    End Property

    ''' <summary>Gets a discrete fade step in the range 0 through DrawingBatch.OpacitySteps.</summary>
    ''' <remarks>Renderers interpolate the step over their native fade resolution.</remarks>
    Public ReadOnly Property FadeStep As Integer
        Get
            ' DrawFadedSprite stores a boxed step from 1 to OpacitySteps - 1 here; full and zero
            ' opacity never reach this kind.
            Return DirectCast(Me.details, Integer)
        End Get
    End Property

    ''' <summary>Gets the color used by solid drawing commands.</summary>
    Public ReadOnly Property Color As Color
        Get
            Return Drawing.Color.FromArgb(Me.value)
        End Get
    End Property

    ''' <summary>Gets the outline color used by sprite outline commands.</summary>
    Public ReadOnly Property OutlineColor As Color
        Get
            ' Sprite outline commands keep the sprite id in value and the outline ARGB color in
            ' details.
            Return Drawing.Color.FromArgb(DirectCast(Me.details, Integer))
        End Get
    End Property

    ''' <summary>Gets the source opacity mask for surface or prism drawing commands.</summary>
    Public ReadOnly Property Mask As OpacityMask
        Get
            ' DrawPrismSurface serves two uses. DrawPrismSprite stores no mask and a sprite id in
            ' value, while FillPrismMask stores the mask and an ARGB color in value.
            If Me.Kind = DrawCommandKind.DrawPrismSurface Then Return DirectCast(Me.details, PrismDetails).Mask
            If Me.Kind = DrawCommandKind.FillSurfaceMask Then Return DirectCast(Me.details, SurfaceDetails).Mask
            ' For FillOpacityMask the mask itself is the details object.
            Return DirectCast(Me.details, OpacityMask)
        End Get
    End Property

    ''' <summary>Gets the prism perspective for prism drawing commands.</summary>
    Public ReadOnly Property Prism As PrismShape
        Get
            Return DirectCast(Me.details, PrismDetails).Shape
        End Get
    End Property

    ''' <summary>Gets the surface-local perspective for hexagonal surface drawing commands.</summary>
    Public ReadOnly Property Surface As HexSurfaceWarp
        Get
            ' Both DrawSurfaceSprite and FillSurfaceMask commands carry SurfaceDetails, so Surface
            ' and Lighting work for either kind.
            Return DirectCast(Me.details, SurfaceDetails).Warp
        End Get
    End Property

    ''' <summary>Gets the per-corner light addition for hexagonal surface drawing commands.</summary>
    Public ReadOnly Property Lighting As SurfaceLighting
        Get
            ' FillSurfaceMask stores default lighting, whose fields are all zero.
            Return DirectCast(Me.details, SurfaceDetails).Lighting
        End Get
    End Property

    ''' <summary>Gets committed foreground elements used to reveal exposed sprite pixels.</summary>
    Public ReadOnly Property OccludingSprites As IReadOnlyList(Of SpritePlacement)
        Get
            ' Both list accessors perform the same cast, so DrawObstructingPlant,
            ' RevealOccludedSprite and DrawGroupOutline commands can be read through either one.
            Return DirectCast(Me.details, IReadOnlyList(Of SpritePlacement))
        End Get
    End Property

    ''' <summary>Gets committed group members used to trace exterior outlines.</summary>
    Public ReadOnly Property OutlineMembers As IReadOnlyList(Of SpritePlacement)
        Get
            Return DirectCast(Me.details, IReadOnlyList(Of SpritePlacement))
        End Get
    End Property

    ''' <summary>Gets the measured text for text drawing commands.</summary>
    Public ReadOnly Property Text As String
        Get
            ' Text, FontFamily and FontSize come from TextDetails on DrawText commands, whose
            ' Bounds hold the baseline origin with an empty size.
            Return DirectCast(Me.details, TextDetails).Text
        End Get
    End Property

    ''' <summary>Gets the font family for text drawing commands.</summary>
    Public ReadOnly Property FontFamily As String
        Get
            Return DirectCast(Me.details, TextDetails).FontFamily
        End Get
    End Property

    ''' <summary>Gets the em-size for text drawing commands.</summary>
    Public ReadOnly Property FontSize As Single
        Get
            Return DirectCast(Me.details, TextDetails).FontSize
        End Get
    End Property

    ''' <summary>Gets the logical canvas dimensions for scaled-layer commands.</summary>
    Public ReadOnly Property LayerSize As Size
        Get
            Return DirectCast(Me.details, LayerDetails).Size
        End Get
    End Property

    ''' <summary>Gets the source region effective for scaled-layer commands.</summary>
    Public ReadOnly Property Clip As Rectangle
        Get
            Return DirectCast(Me.details, LayerDetails).Clip
        End Get
    End Property

    ''' <summary>Gets the nested neutral batch for scaled-layer commands.</summary>
    Public ReadOnly Property Layer As DrawingBatch
        Get
            ' The nested batch is held by reference, so changes made to it before rendering show
            ' up in this command.
            Return DirectCast(Me.details, LayerDetails).Batch
        End Get
    End Property

#Region "Details"
    ''' <summary>
    ''' These are the untyped slots every accessor reads. The DrawingBatch method that recorded the
    ''' command decides what they hold.
    ''' </summary>
    Private ReadOnly value As Integer, details As Object

    ''' <summary>
    ''' The Friend detail classes bundle several values into the single details slot for kinds that
    ''' need more than one.
    ''' </summary>
    Friend NotInheritable Class PrismDetails
        Public ReadOnly Shape As PrismShape, Mask As OpacityMask
        Public Sub New(shape As PrismShape, mask As OpacityMask)
            Me.Shape = shape
            Me.Mask = mask
        End Sub
    End Class

    Friend NotInheritable Class SurfaceDetails
        Public ReadOnly Warp As HexSurfaceWarp, Mask As OpacityMask, Lighting As SurfaceLighting
        Public Sub New(warp As HexSurfaceWarp, Optional mask As OpacityMask = Nothing, Optional lighting As SurfaceLighting = Nothing)
            Me.Warp = warp
            Me.Mask = mask
            Me.Lighting = lighting
        End Sub
    End Class

    Friend NotInheritable Class TextDetails
        Public ReadOnly Text As String, FontFamily As String, FontSize As Single
        Public Sub New(text As String, fontFamily As String, fontSize As Single)
            Me.Text = text
            Me.FontFamily = fontFamily
            Me.FontSize = fontSize
        End Sub
    End Class

    Friend NotInheritable Class LayerDetails
        Public ReadOnly Size As Size, Clip As Rectangle, Batch As DrawingBatch
        Public Sub New(size As Size, clip As Rectangle, batch As DrawingBatch)
            Me.Size = size
            Me.Clip = clip
            Me.Batch = batch
        End Sub
    End Class
#End Region
End Structure
