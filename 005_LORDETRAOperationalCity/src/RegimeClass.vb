' Describes a regime, linking it to its player and giving its faction and display color.
Imports System.Drawing

Imports LORDETRA.Core

Public NotInheritable Class RegimeClass

    Public ReadOnly Property Id As Integer
    Public ReadOnly Property Name As String
    Public ReadOnly Property PlayerId As Integer
    Public ReadOnly Property FactionId As Integer
    Public ReadOnly Property Color As Color

    Public Sub New(id As Integer, name As String, playerId As Integer,
                   Optional color As Color = Nothing, Optional factionId As Integer? = Nothing)
        Me.Id = id
        Me.Name = name
        Me.PlayerId = playerId
        ' With no faction given, the regime is its own faction, with FactionId equal to Id.
        Me.FactionId = If(factionId, id)
        ' The omitted color defaults to an empty Color, which is replaced by Silver. An explicitly
        ' empty color is replaced in the same way.
        Me.Color = If(color.IsEmpty, Color.Silver, color)
    End Sub

End Class
