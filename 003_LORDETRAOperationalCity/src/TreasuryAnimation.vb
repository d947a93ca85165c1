' Animates treasury changes as a list of transfers. Start adds one per change, Tick or Advance
' ages them all together and drops each once its last mark has flown, Draw renders every mark
' still in the air, and DisplayBalance holds back the credits not yet counted. A deposit counts a
' credit when its mark lands at the chest; an expenditure counts it when the mark leaves. A clink
' plays for every third credit counted.
Imports System.Drawing
Imports LORDETRA.Core

''' <summary>
''' Shows each change of the local player's treasury: a chest near the status bar with money flying into or out of it, and a careful
''' count that stops at the real balance after the last mark flies.
''' </summary>
Friend Class TreasuryAnimation
    ''' <summary>Flight of one mark; a larger change flies at the same speed and its remaining credits keep arriving coin by coin.</summary>
    Private Const Flight = 0.6

    ''' <summary>Seconds between consecutive credits of one transfer.</summary>
    Private Const Spacing = 0.115

    Private ReadOnly transfers As New List(Of Transfer)

    Private lastTick As Long

    Friend Sub Start(amount As Integer, sounds As SoundEffectsPlayer)
        If amount = 0 Then Return
        ' Restart timing after an idle spell so the first Tick does not age the new transfer by
        ' the whole idle gap.
        If transfers.Count = 0 Then lastTick = 0
        Dim t As New Transfer With {
            .Amount = amount
        }
        transfers.Add(t)
        ' A deposit is already carried into the city, so its clink would fire over empty air: only an expenditure that flies into view draws one up front.
        If amount < 0 Then
            sounds?.Play(ActionSound.Coins)
            ' Clink group 0, credits 1–3, has now been heard, so Advance will not repeat it.
            t.LastClink = 0
        End If
    End Sub

    Private Class Transfer
        Friend Amount As Integer

        ''' <summary>Seconds passed since the transfer was started.</summary>
        Friend Seconds As Double

        Friend LastClink As Integer = -1
    End Class

    ''' <summary>
    ''' Advances the flight by the elapsed wall-clock seconds, freezes it while the window does not have the foreground, and
    ''' reports whether a flight is on screen and timing must be kept.
    ''' </summary>
    Friend Function Tick(focused As Boolean, sounds As SoundEffectsPlayer) As Boolean
        Dim now = Stopwatch.GetTimestamp()
        ' A zero lastTick means no earlier focused tick, so the first one only records the time.
        If focused AndAlso lastTick <> 0 Then Advance((now - lastTick) / Stopwatch.Frequency, sounds)
        lastTick = If(focused, now, 0)
        Return focused AndAlso transfers.Count > 0
    End Function

    Friend Sub Advance(delta As Double, sounds As SoundEffectsPlayer)
        ' Backwards so RemoveAt does not shift entries still to be visited.
        For i = transfers.Count - 1 To 0 Step -1
            Dim t = transfers(i)
            t.Seconds += delta
            Dim total = Math.Abs(t.Amount), credited = Counted(t)
            If credited > 0 Then
                ' Credits 1–3 form clink 0 and 4–6 clink 1, so a clink sounds as credits 1, 4, 7…
                ' are counted.
                Dim clink = (credited - 1) \ 3
                If clink > t.LastClink Then
                    sounds?.Play(ActionSound.Coins)
                    t.LastClink = clink
                End If
            End If
            ' The last mark launches at (total-1)*Spacing and takes Flight to travel: five credits
            ' finish after 0.6 + 4*0.115 = 1.06 s.
            If t.Seconds >= Flight + (total - 1) * Spacing Then transfers.RemoveAt(i)
        Next
    End Sub

    Private Shared Function Counted(t As Transfer) As Integer
        ' Deposits start counting only once the first mark lands. Example: a deposit of 5 at 0.8 s
        ' has running 0.2, giving 1 + 1 = 2 counted.
        Dim running = t.Seconds - If(t.Amount > 0, Flight, 0)
        Return Math.Max(0, Math.Min(Math.Abs(t.Amount), 1 + CInt(Math.Floor(running / Spacing))))
    End Function

    ''' <summary>The balance shown by the treasury window: each arriving credit is withheld until its mark lands.</summary>
    Friend Function DisplayBalance(actualBalance As Integer) As Integer
        Dim shown = actualBalance
        For Each t In transfers
            ' Example with actual balance 100: a deposit of 5 with 2 counted shows 97; a spend of
            ' 5 with 2 counted shows 103.
            shown -= Math.Sign(t.Amount) * (Math.Abs(t.Amount) - Counted(t))
        Next
        Return shown
    End Function

    Friend Sub Draw(batch As DrawingBatch, chest As Rectangle, rightEdge As Integer)
        Dim mark = Math.Max(4, chest.Height \ 3),
            hand = New Point(chest.X + chest.Width \ 2, chest.Y + chest.Height * 51 \ 100)
        batch.DrawSprite(118, chest)
        For Each t In transfers
            For i = 0 To Math.Abs(t.Amount) - 1
                ' Mark i leaves i*Spacing after the transfer starts; p is its share of the flight,
                ' and marks not yet launched or already landed are skipped.
                Dim p = (t.Seconds - i * Spacing) / Flight
                If p < 0 OrElse p >= 1 Then Continue For

                ' Spent marks travel from the chest to just past rightEdge; deposits come in
                ' reversed, from three to about 3.66 chest heights right of the chest. The sine
                ' adds an arc, and edge narrows with the cosine so a mark seems to spin twice per
                ' flight.
                Dim spent = t.Amount < 0, move = If(spent, p, 1 - p),
                    launch = If(spent, rightEdge + mark - hand.X, chest.Height * (3 + (i Mod 3) * 0.33)),
                    x = hand.X + move * launch,
                    y = hand.Y - move * chest.Height * If(spent, 0.28, 0.65) - Math.Sin(move * Math.PI) * chest.Height * (0.45 + (i Mod 3) * 0.13),
                    edge = Math.Max(2, CInt(mark * (0.25 + 0.75 * Math.Abs(Math.Cos(move * Math.PI * 2)))))
                batch.DrawSprite(119, New Rectangle(CInt(x) - edge \ 2, CInt(y) - mark \ 2, edge, mark))
            Next
        Next
    End Sub
End Class
