' Gives an asset a standing duty: a fixed post, an optional patrol end, and an engagement radius
' around them. Station picks the square to move toward each round and keeps the patrol direction
' in private state that lasts between calls, so one CampaignDuty should serve one asset and be
' asked once per round, in rising round order. Covers tests a cell against the radius without
' touching that state.
Imports System.Drawing

Friend NotInheritable Class CampaignDuty
    Friend ReadOnly Post As Point
    Friend ReadOnly PatrolTo As Point?
    Friend ReadOnly Radius As Integer
    Friend ReadOnly WatchLine, AttackLine As String
    Friend ReadOnly HuntsTransports As Boolean
    'The escort type; 0 when none.
    Friend ReadOnly EscortType As Integer

    'The practice square; Nothing for an asset with none.
    Friend ReadOnly PracticeSquare As Point?

    Friend Sub New(ByVal post As Point, ByVal radius As Integer, ByVal watchLine As String, ByVal attackLine As String _
     , Optional ByVal patrolTo As Point? = Nothing, Optional ByVal huntsTransports As Boolean = False _
     , Optional ByVal escortType As Integer = 0, Optional ByVal practiceSquare As Point? = Nothing)
        Me.Post = post
        Me.Radius = radius
        Me.WatchLine = watchLine
        Me.AttackLine = attackLine
        Me.PatrolTo = patrolTo
        Me.HuntsTransports = huntsTransports
        Me.EscortType = escortType
        Me.PracticeSquare = practiceSquare
    End Sub

    'Where to stand this round: Post when not patrolling, otherwise the end of the
    'run being walked out to PatrolTo, which flips once Position reaches it so the
    'asset goes from one end of the run to the other, out to PatrolTo and back to
    'Post, and out again. Round keeps each round's turn to a single step.
    Friend Function Station(ByVal round As Integer, ByVal position As Point) As Point
        ' With no patrol end, the direction fields are never touched and Post is returned every
        ' round.
        If Not Me.PatrolTo.HasValue Then Return Me.Post

        ' lastRound starts at 0 and outward at False, so the first target is Post, and a first
        ' call for round 0 skips the arrival check. For example, with Post (0,0) and PatrolTo
        ' (3,0), round 1 at (0,0) flips outward and returns (3,0); a second call in round 1, even
        ' at (3,0), still returns (3,0).
        If round <> Me.lastRound Then
            Me.lastRound = round
            If position = If(Me.outward, Me.PatrolTo.Value, Me.Post) Then Me.outward = Not Me.outward
        End If
        Return If(Me.outward, Me.PatrolTo.Value, Me.Post)
    End Function
    Private lastRound As Integer
    Private outward As Boolean

    'Whether CELL lies within the engagement radius of Post, or, while patrolling,
    'of PatrolTo.
    Friend Function Covers(ByVal cell As Point) As Boolean
        If HexRulesClass.Distance(Me.Post, cell) <= Me.Radius Then Return True
        ' Both ends are checked whichever way the asset is heading, and a distance equal to Radius
        ' counts as covered.
        Return Me.PatrolTo.HasValue AndAlso HexRulesClass.Distance(Me.PatrolTo.Value, cell) <= Me.Radius
    End Function
End Class
