' Seven brightness additions for one hexagonal surface: the center plus six edges or corners.
' DrawingBatch.DrawSurfaceSprite treats an all-zero value, which is also the default, as no
' lighting and records a plain sprite when the warp is planar too.
''' <summary>Describes per-corner lighting for one hexagonal surface.</summary>
''' <remarks>Each value increases brightness on the matching surface corner or edge.</remarks>
Public Structure SurfaceLighting
    ''' <summary>Receives center brightness.</summary>
    Public Center As Integer
    ''' <summary>Receives upper brightness.</summary>
    Public Top As Integer
    ''' <summary>Receives upper right brightness.</summary>
    Public UpperRight As Integer
    ''' <summary>Receives lower right brightness.</summary>
    Public LowerRight As Integer
    ''' <summary>Receives bottom brightness.</summary>
    Public Bottom As Integer
    ''' <summary>Receives lower left brightness.</summary>
    Public LowerLeft As Integer
    ''' <summary>Receives upper left brightness.</summary>
    Public UpperLeft As Integer

    ''' <summary>Reports whether lighting changes no pixel.</summary>
    Public ReadOnly Property IsNeutral As Boolean
        Get
            ' Or-ing all seven values gives zero only if each one is zero, so any nonzero field,
            ' including Center, makes the lighting non-neutral.
            Return (Me.Center Or Me.Top Or Me.UpperRight Or Me.LowerRight Or Me.Bottom Or Me.LowerLeft Or Me.UpperLeft) = 0
        End Get
    End Property
End Structure
