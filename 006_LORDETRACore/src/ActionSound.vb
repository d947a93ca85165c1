' Names the action sound cues. Values count implicitly from zero in declaration order, so
' Footsteps is 0 and UnionSignal is 25.
''' <summary>
''' The action-sound instance whose cue a unit presents.
''' </summary>
Public Enum ActionSound

    Footsteps
    Wheels
    Rifle
    Paws
    Wingbeat
    Howl
    Screech
    Firework
    MonsterFootsteps
    SplinteringWood
    YesSir
    Woof
    MeBig
    GuardNewTurn
    PackNewTurn
    MiragePass
    GuardNation
    Coins
    TitleBang
    GuardHurray
    PackCapture
    HippoSnort
    BoulderImpact
    Servo
    ArcDischarge
    UnionSignal
End Enum
