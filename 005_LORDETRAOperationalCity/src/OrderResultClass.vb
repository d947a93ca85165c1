' Reports the outcome of an order: whether it succeeded, a message, AP spent and left, and an
' optional path, combat result and list of events for the user interface. It can only be built
' inside this assembly, and its contents are fixed once built.
Imports System.Collections.Generic
Imports System.Drawing

Public NotInheritable Class OrderResultClass

#Region "Properties"

    Public ReadOnly Property Succeeded As Boolean
    Public ReadOnly Property Message As String
    Public ReadOnly Property APCost As Integer
    Public ReadOnly Property RemainingAP As Integer
    ''' <summary>
    ''' True when the costs are predicted rather than the result of actually carrying out the order.
    ''' </summary>
    Public ReadOnly Property IsEstimated As Boolean
    Public ReadOnly Property Path As IReadOnlyList(Of Point)
    Public ReadOnly Property Combat As CombatResultClass

    Public ReadOnly Property UiHappenings As IReadOnlyList(Of UiHappening)

#End Region

#Region "Constructor"

    Friend Sub New(succeeded As Boolean, message As String,
                   Optional apCost As Integer = 0, Optional remainingAP As Integer = 0,
                   Optional path As IReadOnlyList(Of Point) = Nothing,
                   Optional combat As CombatResultClass = Nothing,
                   Optional uiHappenings As IEnumerable(Of UiHappening) = Nothing,
                   Optional estimated As Boolean = False)
        Me.Succeeded = succeeded
        Me.Message = message
        Me.APCost = apCost
        Me.RemainingAP = remainingAP
        Me.IsEstimated = estimated
        ' Path and Combat stay Nothing when the order produced none.
        Me.Path = path
        Me.Combat = combat
        If uiHappenings Is Nothing Then
            ' A missing event list becomes an empty one, so UiHappenings is never Nothing. A
            ' supplied list is copied.
            Me.UiHappenings = {}
        Else
            Me.UiHappenings = New List(Of UiHappening)(uiHappenings).AsReadOnly()
        End If
    End Sub

#End Region

End Class
