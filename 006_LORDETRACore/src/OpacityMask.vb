' Immutable row-major grid of per-pixel coverage bytes, used by the mask fill commands.
Imports System.Drawing

''' <summary>Represents non-transparent pixels as a byte coverage field.</summary>
''' <remarks>Lighting shading uses the source coverage to smooth a projected silhouette.</remarks>
Public NotInheritable Class OpacityMask
    ''' <summary>Creates a mask from row-major coverage values.</summary>
    Public Sub New(size As Size, coverage As Byte())
        ' The array must hold exactly Width × Height bytes, so a 4 × 3 mask needs 12.
        If size.Width <= 0 OrElse size.Height <= 0 OrElse coverage.Length <> size.Width * size.Height Then
            Throw New ArgumentException("The coverage array must match the mask dimensions.", NameOf(coverage))
        End If
        _Size = size
        ' Cloning keeps later writes to the caller's array out of the mask.
        Me.coverage = CType(coverage.Clone(), Byte())
    End Sub

    ''' <summary>Gets the mask pixel dimensions.</summary>
    Public ReadOnly Property Size As Size

    ''' <summary>Returns coverage at a mask pixel.</summary>
    Public Function CoverageAt(x As Integer, y As Integer) As Byte
        ' Row-major index: with width 4, pixel (1,2) reads byte 2 × 4 + 1 = 9.
        Return Me.coverage(y * Me.Size.Width + x)
    End Function

    Private ReadOnly coverage As Byte()
End Class
