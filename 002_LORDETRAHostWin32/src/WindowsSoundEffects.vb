' Plays one WPF MediaPlayer per action sound and one shared player for looping turn music, all
' loaded from the Sound folder beside the executable. The constructor opens every clip up front,
' while music is opened only when SetMusic changes the track. Load failures reported by any player
' are collected in the failed set, which Describe reads to build the status strings Inventory
' returns. MediaEnded on the music player drives LoopMusic, so a track repeats until SetMusic
' switches it or clears it with Silence.
Imports System.IO
Imports System.Windows.Media
Imports LORDETRA.Core

Public NotInheritable Class WindowsSoundEffects
    Inherits SoundEffectsPlayer
    Implements IDisposable

    Private Const MusicVolume As Double = 0.25

    ''' <summary>
    ''' Holds one player for each ActionSound value, filled once in the constructor.
    ''' </summary>
    Private ReadOnly clips As New Dictionary(Of ActionSound, MediaPlayer)
    Private ReadOnly failed As New HashSet(Of MediaPlayer)
    Private ReadOnly music As New MediaPlayer()
    Private currentTrack As TurnMusic

    Public Sub New()
        AddHandler music.MediaEnded, AddressOf LoopMusic
        ' Clips get fixed volumes: BoulderImpact at full volume, SplinteringWood at 0.84, and every
        ' other cue at 0.65.
        For Each cue In [Enum].GetValues(GetType(ActionSound)).Cast(Of ActionSound)()
            Dim path As String = SoundPath(cue.ToString())
            Dim player As New MediaPlayer()
            ' The handler is attached before Open, so a load failure raised by this open is
            ' recorded.
            AddHandler player.MediaFailed, AddressOf MediaFailed
            If cue = ActionSound.BoulderImpact Then
                player.Volume = 1
            ElseIf cue = ActionSound.SplinteringWood Then
                player.Volume = 0.84
            Else
                player.Volume = 0.65
            End If
            player.Open(New Uri(path, UriKind.Absolute))
            clips.Add(cue, player)
        Next
        AddHandler music.MediaFailed, AddressOf MediaFailed
    End Sub

    Private Shared Function SoundPath(name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sound", name + ".wav")
    End Function

    Private Sub MediaFailed(sender As Object, e As EventArgs)
        failed.Add(CType(sender, MediaPlayer))
    End Sub

    Public Overrides Function Inventory(songs As Boolean) As List(Of AssetEntry)
        Dim res As New List(Of AssetEntry)()
        If songs Then
            For Each track In [Enum].GetValues(GetType(TurnMusic)).Cast(Of TurnMusic)()
                If track <> TurnMusic.Silence Then
                    ' Only the current track gets a player; every other track is described as
                    ' On demand.
                    res.Add(Describe(track.ToString(), If(track = currentTrack, music, Nothing)))
                End If
            Next
        Else
            For Each clip In clips
                res.Add(Describe(clip.Key.ToString(), clip.Value))
            Next
        End If
        Return res
    End Function

    Private Function Describe(name As String, player As MediaPlayer) As AssetEntry
        Dim display As String = SoundPath(name)
        Dim duration As String = "On demand"
        If player IsNot Nothing Then
            duration = "Opening media"
            If failed.Contains(player) Then
                duration = "Media load failed"
            ElseIf player.NaturalDuration.HasTimeSpan Then
                duration = String.Format("Open in MediaPlayer  /  {0:0.00} s", player.NaturalDuration.TimeSpan.TotalSeconds)
            End If
        End If
        If Not File.Exists(display) Then
            duration += "  /  file missing"
        End If
        Return New AssetEntry(name, duration, display, Nothing, "")
    End Function

    Public Overrides Sub Play(cue As ActionSound)
        Dim player As MediaPlayer = clips(cue)
        ' Rewinding first makes a repeated cue restart from the beginning even if the previous
        ' play has not finished.
        player.Position = TimeSpan.Zero
        player.Play()
    End Sub

    Public Overrides Sub SetMusic(track As TurnMusic)
        If currentTrack = track Then Return
        currentTrack = track
        music.Close()
        ' Clears a failure left by the previous track so it is not reported against the new
        ' one.
        failed.Remove(music)
        If track <> TurnMusic.Silence Then
            Dim path As String = SoundPath(track.ToString())
            music.Open(New Uri(path, UriKind.Absolute))
            music.Volume = MusicVolume
            music.Play()
        End If
    End Sub

    Private Sub LoopMusic(sender As Object, e As EventArgs)
        If currentTrack <> TurnMusic.Silence Then
            music.Position = TimeSpan.Zero
            music.Play()
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Handlers are removed so the players no longer call back into this instance.
        RemoveHandler music.MediaEnded, AddressOf LoopMusic
        RemoveHandler music.MediaFailed, AddressOf MediaFailed
        music.Close()
        For Each player In clips.Values
            RemoveHandler player.MediaFailed, AddressOf MediaFailed
            player.Close()
        Next
        clips.Clear()
    End Sub
End Class
