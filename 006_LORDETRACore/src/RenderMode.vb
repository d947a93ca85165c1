' Immutable id and label pair for one selectable mode. With no Equals override, two modes compare
' equal only when they are the same instance.
''' <summary>Identifies one selectable rendering mode.</summary>
Public NotInheritable Class RenderMode
    ''' <summary>The neutral identifier used by application configuration.</summary>
    Public ReadOnly Property Id As String
    ''' <summary>The user-facing mode label.</summary>
    Public ReadOnly Property Label As String

    ''' <summary>Creates one render mode.</summary>
    Public Sub New(id As String, label As String)
        Me.Id = id
        Me.Label = label
    End Sub
End Class
