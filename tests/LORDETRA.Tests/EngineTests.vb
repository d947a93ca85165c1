''' <summary>
''' Drives a player session through public requests only: moving, refused orders, recruitment,
''' hand-over to the computer and back, mission loading, attack reports and evening sight limits.
''' Each test opens a fresh engine session, so no game state is shared between tests.
''' </summary>
Public Class EngineTests
    Private Shared Function QuickGame() As IPlayerGameSession
        Dim session = New OperationalCityGameEngine().OpenPlayerSession()
        session.StartSimpleGame()
        Return session
    End Function

    Private Shared Function OwnUnit(view As PlayerView) As PlayerUnitView
        ' Picks the first unit of the player whose turn it is that still has action points. First
        ' throws if there is none.
        Return view.Units.First(Function(u) u.PlayerId = view.CurrentPlayerId AndAlso u.ActionPoints > 0)
    End Function

    <Fact>
    Public Sub QuickScenarioOrderIsPreviewedThenMovesTheUnit()
        Dim session = QuickGame()
        Dim view = session.RequestPlayerView()
        Assert.False(session.IsComputerTurn)
        Dim unit = OwnUnit(view)
        ' Tries the 3×3 block around the unit: dx = n Mod 3 − 1 and dy = n \ 3 − 1, so n = 5 gives
        ' (+1, 0). The first cell whose preview succeeds is used.
        Dim target = Enumerable.Range(0, 9).Select(Function(n) New Point(unit.Position.X + n Mod 3 - 1, unit.Position.Y + n \ 3 - 1)).
            First(Function(p) session.RequestOrderPreview(UnitOrderClass.Move(unit.Id, p.X, p.Y)).Succeeded)
        Dim result = session.SubmitOrder(UnitOrderClass.Move(unit.Id, target.X, target.Y))
        Assert.True(result.Succeeded, result.Message)
        Dim moved = session.RequestPlayerView().Units.First(Function(u) u.Id = unit.Id)
        Assert.Equal(target, moved.Position)
        ' A successful move must cost action points.
        Assert.True(moved.ActionPoints < unit.ActionPoints)
    End Sub

    <Fact>
    Public Sub RefusedOrderSaysWhy()
        Dim session = QuickGame()
        Dim unit = OwnUnit(session.RequestPlayerView())
        ' (−5,−5) is off any map, so both a move there and a recruit there are refused. The
        ' refused move must also carry a non-blank reason.
        Dim result = session.SubmitOrder(UnitOrderClass.Move(unit.Id, -5, -5))
        Assert.False(result.Succeeded)
        Assert.False(String.IsNullOrWhiteSpace(result.Message))
        Assert.False(session.Recruit(New Point(-5, -5), 1).Succeeded)
    End Sub

    <Fact>
    Public Sub RecruitmentAddsAUnitAtTheBase()
        Dim session = QuickGame()
        ' Player 1 starts short of every price; income arrives as the hot-seat turns pass.
        While session.RequestPlayerView().Credits < 10
            ' Every EndTurn must succeed. The loop stops once the current player holds at least 10
            ' credits.
            Assert.True(session.EndTurn().Succeeded)
        End While
        Dim view = session.RequestPlayerView()
        ' Recruiting happens at the current player's own supply-base flag.
        Dim base = view.VictoryFlags.First(Function(f) f.Site = FlagSite.SupplyBase AndAlso f.PlayerId = view.CurrentPlayerId)
        ' Takes the first affordable offer whose sprite set is not naval.
        Dim offer = session.RequestRecruitmentOffers(base.FactionId).First(Function(o) o.Price <= view.Credits AndAlso Not UnitArt.IsNaval(o.SpriteSet))
        Dim result = session.Recruit(base.Position, offer.TypeId)
        Assert.True(result.Succeeded, result.Message)
        Dim after = session.RequestPlayerView()
        Assert.Equal(view.Units.Count + 1, after.Units.Count)
        ' Recruiting adds exactly one unit and takes exactly the offer's price.
        Assert.Equal(view.Credits - offer.Price, after.Credits)
    End Sub

    <Fact>
    Public Sub EndTurnHandsOverToTheComputerAndBack()
        Dim session = New OperationalCityGameEngine().OpenPlayerSession()
        session.StartCampaignMission(1)
        Dim human = session.RequestPlayerView().CurrentPlayerId
        Assert.True(session.EndTurn().Succeeded)
        Assert.True(session.IsComputerTurn)
        ' While the computer has the turn, EndTurn answers with this message instead of ending it.
        Assert.Equal("AI turn.", session.EndTurn().Message)
        Dim steps = 0
        ' The cap of 500 steps keeps a computer turn that never ends from hanging the test. Each
        ' step must succeed.
        While session.IsComputerTurn AndAlso steps < 500
            Assert.True(session.AdvanceComputerTurn().Succeeded)
            steps += 1
        End While
        Assert.False(session.IsComputerTurn)
        Assert.Equal(human, session.RequestPlayerView().CurrentPlayerId)
        ' Outside the computer's turn, advancing it is refused.
        Assert.False(session.AdvanceComputerTurn().Succeeded)
    End Sub

    <Fact>
    Public Sub CampaignMissionLoads()
        Dim session = New OperationalCityGameEngine().OpenPlayerSession()
        Dim preview = session.PreviewCampaignMission(1)
        ' The preview is read before the mission starts, and its FlagsToWin must match the started
        ' game's.
        Assert.True(preview.MapSize.Width > 0 AndAlso preview.Flags.Count > 0)
        session.StartCampaignMission(1)
        Dim view = session.RequestPlayerView()
        Assert.Contains(view.Units, Function(u) u.PlayerId = view.CurrentPlayerId)
        Assert.Equal(preview.FlagsToWin, view.FlagsToWin)
    End Sub

    <Fact>
    Public Sub AttackReportCarriesItsRolls()
        Dim session = New OperationalCityGameEngine().OpenPlayerSession()
        session.StartCampaignMission(6)
        Dim view = session.RequestPlayerView()
        ' Builds every own-unit × enemy-unit attack aimed at the enemy's hex and takes the first
        ' one the preview accepts.
        Dim order = (From a In view.Units Where a.PlayerId = view.CurrentPlayerId
                     From b In view.Units Where b.PlayerId <> view.CurrentPlayerId
                     Select UnitOrderClass.Attack(a.Id, b.Position.X, b.Position.Y)).
            First(Function(o) session.RequestOrderPreview(o).Succeeded)
        Dim result = session.SubmitOrder(order)
        Assert.True(result.Succeeded, result.Message)
        ' The first combat report among the result's happenings must list at least one roll.
        Assert.NotEmpty(result.UiHappenings.OfType(Of UiCombatReport)().First().Rolls)
    End Sub

    <Fact>
    Public Sub EveningCapsGuardSightAtOneHex()
        Dim session = New OperationalCityGameEngine().OpenPlayerSession()
        session.StartCampaignMission(7)
        Dim view = session.RequestPlayerView()
        Assert.Equal(DayPhase.Evening, view.Phase)
        Dim own = view.Units.Where(Function(u) u.PlayerId = view.CurrentPlayerId).Select(Function(u) u.Position).ToList()
        ' For every hex, terrain or better must be visible exactly when an own unit is at distance
        ' 1 or less. A hex two away from every own unit must stay hidden.
        For x = 0 To view.Map.Width - 1
            For y = 0 To view.Map.Height - 1
                Dim cell As New Point(x, y)
                Dim seen = view.Map.GetHexVisibility(x, y) >= PlayerHexVisibility.TerrainVisible
                Assert.Equal(own.Any(Function(p) HexRulesClass.Distance(p, cell) <= 1), seen)
            Next
        Next
    End Sub
End Class
