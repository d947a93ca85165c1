' Describes one line of an artwork or memory report. It holds a name, detail text, an optional
' location and group, and an optional sprite id that makes the line previewable.
''' <summary>Describes one inventory line in the artwork and memory reports.</summary>
Public Class AssetEntry
    Public ReadOnly Name, Detail, Location, Group As String

    ''' <summary>Reports whether the entry has a device-independent preview.</summary>
    Public Overridable ReadOnly Property HasPreview As Boolean
        Get
            ' A preview exists exactly when a sprite id was supplied, so an entry built with the
            ' default Nothing reports False.
            Return Sprite.HasValue
        End Get
    End Property

    ''' <summary>Gets the preview sprite when the entry represents artwork.</summary>
    Public ReadOnly Sprite As Integer?

    ''' <summary>Creates one inventory line.</summary>
    Public Sub New(name As String, detail As String, Optional location As String = "", Optional sprite As Integer? = Nothing, Optional group As String = "")
        Me.Name = name
        Me.Detail = detail
        Me.Location = location
        Me.Sprite = sprite
        Me.Group = group
    End Sub
End Class
