' Base for renderers that draw a whole DrawingBatch into a client area of a given size.
' GraphicsEngine calls DrawFrame once per Render and reads LastDrawSeconds only after DrawFrame
' returns True. It calls ClearArtwork before an artwork rebuild and shows TextureInventory in
' resident inventory reports.
Imports System.Drawing

''' <summary>Draws complete neutral drawing batches to a platform client area.</summary>
Public MustInherit Class RendererBase
    Implements IDisposable

    ''' <summary>Draws one neutral drawing batch into the supplied client size.</summary>
    Public MustOverride Function DrawFrame(size As Size, drawing As DrawingBatch) As Boolean

    ''' <summary>Clears renderer references to backend-produced artwork.</summary>
    ''' <remarks>Shared immutable artwork may outlive a renderer selection and remain owned elsewhere.</remarks>
    Public MustOverride Sub ClearArtwork()

    ''' <summary>Reports resident source assets and resident prepared surfaces managed by this renderer.</summary>
    ''' <remarks>The mode-specific overview supplies resident source assets and prepared renderer surfaces.</remarks>
    Public Overridable ReadOnly Property TextureInventory As String
        Get
            ' Default text used when a subclass supplies no mode-specific overview.
            Return "Uses the shared CPU artwork."
        End Get
    End Property

    ''' <summary>Releases renderer-owned resources.</summary>
    Public MustOverride Sub Dispose() Implements IDisposable.Dispose

    ''' <summary>Gets the draw duration reported after the latest completed frame.</summary>
    Public MustOverride ReadOnly Property LastDrawSeconds As Double

    ''' <summary>
    ''' Protected so only subclasses construct renderers.
    ''' </summary>
    Protected Sub New()
    End Sub
End Class
