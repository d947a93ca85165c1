' Is the command surface the front end drives: starting campaign, simple or generated games,
' reading the player's view, previewing and submitting orders, recruiting and ending turns. A
' generated game takes two calls: PrepareProceduralGame returns a preview, and StartProceduralGame
' takes that preview. One UnitOrderClass serves both RequestOrderPreview and SubmitOrder.
Imports System.Drawing

''' <summary>The interface the player's front end drives.</summary>
Public Interface IPlayerGameSession
    Function RequestStandardUnitTypes() As IReadOnlyList(Of UnitTypeStats)

    ' The recruits the requesting regime can take this turn, computed fresh per call.
    Function RequestRecruitmentOffers(regimeId As Integer) As IReadOnlyList(Of BaseRecruit)

    Sub StartNewGame()
    Sub StartCampaignMission(level As Integer)
    Function PreviewCampaignMission(level As Integer) As ProceduralPreview
    Sub StartSimpleGame(Optional hippoOpponents As Boolean = False)
    Function PrepareProceduralGame(settings As ProceduralScenarioSettings,
                                   seed As Integer) As ProceduralPreview
    Sub StartProceduralGame(preview As ProceduralPreview)

    Function RequestPlayerView() As PlayerView

    ' Whether a computer player is taking its turn.
    ReadOnly Property IsComputerTurn As Boolean
    ''' <summary>
    ''' Returns the same PlayerActionResult type as SubmitOrder, Recruit and EndTurn.
    ''' </summary>
    Function AdvanceComputerTurn() As PlayerActionResult

    Function RequestOrderPreview(order As UnitOrderClass) As PlayerOrderPreview
    Function RequestSightPreview(unitId As Integer, target As Point) As PlayerSightPreview
    Function SubmitOrder(order As UnitOrderClass) As PlayerActionResult
    Function Recruit(baseCell As Point, typeId As Integer) As PlayerActionResult
    Function EndTurn() As PlayerActionResult
End Interface
