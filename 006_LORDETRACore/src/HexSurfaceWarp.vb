' Immutable set of six edge displacements for a hexagonal surface, one per edge from the top going
' clockwise. DrawingBatch checks IsPlanar, and when every displacement is zero it records an
' ordinary sprite or mask fill instead of a warped surface command.
''' <summary>Defines a hexagonal perspective warp for surface-local source coordinates.</summary>
''' <remarks>Each value shifts the matching surface edge toward the projected interior.</remarks>
Public Structure HexSurfaceWarp
    Public Sub New(top As Integer, upperRight As Integer, lowerRight As Integer, bottom As Integer, lowerLeft As Integer, upperLeft As Integer)
        Me.Top = top
        Me.UpperRight = upperRight
        Me.LowerRight = lowerRight
        Me.Bottom = bottom
        Me.LowerLeft = lowerLeft
        Me.UpperLeft = upperLeft
    End Sub

    ''' <summary>Reports whether hexagonal perspective changes no coordinate.</summary>
    Public ReadOnly Property IsPlanar As Boolean
        Get
            ' Or-ing all six values gives zero only when each one is zero, whatever their signs.
            ' For example, Bottom = -3 with the rest zero gives -3, so the warp is not planar.
            Return (Me.Top Or Me.UpperRight Or Me.LowerRight Or Me.Bottom Or Me.LowerLeft Or Me.UpperLeft) = 0
        End Get
    End Property

    ''' <summary>Receives the upper displacement.</summary>
    Public ReadOnly Top As Integer
    ''' <summary>Receives the upper right displacement.</summary>
    Public ReadOnly UpperRight As Integer
    ''' <summary>Receives the lower right displacement.</summary>
    Public ReadOnly LowerRight As Integer
    ''' <summary>Receives the bottom displacement.</summary>
    Public ReadOnly Bottom As Integer
    ''' <summary>Receives the lower left displacement.</summary>
    Public ReadOnly LowerLeft As Integer
    ''' <summary>Receives the upper left displacement.</summary>
    Public ReadOnly UpperLeft As Integer
End Structure
