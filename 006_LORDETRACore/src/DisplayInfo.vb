' Immutable snapshot of client size, focus and visibility. GraphicsEngine stores it through
' UpdateDisplay and passes its size to the renderer on each Render.
Imports System.Drawing

''' <summary>Describes the display state useful to presentation logic.</summary>
Public Structure DisplayInfo
    ''' <summary>Gets the current client size.</summary>
    Public ReadOnly Property Size As Size

    ''' <summary>Reports whether the application currently has focus.</summary>
    Public ReadOnly Property IsFocused As Boolean
    ''' <summary>Reports whether the application client area is visible.</summary>
    Public ReadOnly Property IsVisible As Boolean

    ''' <summary>Creates one display descriptor.</summary>
    Public Sub New(size As Size, isFocused As Boolean, isVisible As Boolean)
        ' Until UpdateDisplay is first called, GraphicsEngine holds the default value: an empty
        ' size with focus and visibility both False.
        Me.Size = size
        Me.IsFocused = isFocused
        Me.IsVisible = isVisible
    End Sub
End Structure
