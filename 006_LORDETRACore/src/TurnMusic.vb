''' <summary>Selects the frontend's turn-theme track from town identity and faction context.</summary>
Public Enum TurnMusic

    ''' <summary>No materialized theme is playing.</summary>
    Silence

    ''' <summary>The deep-green militia march.</summary>
    GuardMarch

    ''' <summary>The crimson simian anthem with choir.</summary>
    PackAnthem

    ''' <summary>The tropical arpeggio overture for the archipelago.</summary>
    IslandOverture

    ''' <summary>The closing applause-and-fanfare victory cue.</summary>
    CampaignVictory
End Enum
