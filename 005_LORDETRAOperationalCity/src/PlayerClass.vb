' Holds a player's fixed id, display name and computer-control flag. The two-argument constructor
' creates a player with the computer flag set to false.
''' <summary>
''' A player.
''' </summary>
Public NotInheritable Class PlayerClass

#Region "Properties"

    Public ReadOnly Property Id As Integer

    Public ReadOnly Property Name As String

    Public ReadOnly Property IsComputer As Boolean

#End Region

    Public Sub New(id As Integer, name As String)
        Me.New(id, name, isComputer:=False)
    End Sub

    Public Sub New(id As Integer, name As String, isComputer As Boolean)
        Me.Id = id
        Me.Name = name
        Me.IsComputer = isComputer
    End Sub

End Class
