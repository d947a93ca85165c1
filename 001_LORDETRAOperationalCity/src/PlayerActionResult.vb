' Carries the outcome of a player action: a success flag, a message and UI happenings. The
' happenings are copied into a new read-only list, so later changes to the caller's sequence do
' not show through.
Imports System.Collections.Generic
Public NotInheritable Class PlayerActionResult
    Public ReadOnly Property Succeeded As Boolean
    Public ReadOnly Property Message As String
    Public ReadOnly Property UiHappenings As IReadOnlyList(Of UiHappening)
    Public Sub New(succeeded As Boolean, message As String, Optional happenings As IEnumerable(Of UiHappening) = Nothing)
        Me.Succeeded = succeeded
        Me.Message = message
        If happenings Is Nothing Then
            ' A missing sequence becomes an empty array, so UiHappenings is never Nothing.
            UiHappenings = Array.Empty(Of UiHappening)()
        Else
            UiHappenings = New List(Of UiHappening)(happenings).AsReadOnly()
        End If
    End Sub
End Class
