' Base for audio: subclasses must implement Play, while Inventory returns an empty list and
' SetMusic does nothing unless overridden.
Imports System
Imports System.Collections.Generic

''' <summary>Platform-owned action audio playback and music control.</summary>
Public MustInherit Class SoundEffectsPlayer
    Public MustOverride Sub Play(ByVal cue As ActionSound)

    Public Overridable Function Inventory(ByVal songs As Boolean) As List(Of AssetEntry)
        Return New List(Of AssetEntry)()
    End Function

    Public Overridable Sub SetMusic(ByVal track As TurnMusic)
    End Sub
End Class
