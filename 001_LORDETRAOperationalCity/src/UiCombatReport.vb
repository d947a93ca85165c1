' Carries one combat to the UI as read-only data. UiCombatReport names both sides, counts their
' losses, lists their figures and ground, and keeps every roll as a CombatRollView in order. The
' constructors fill in optional values, so a report never lacks ground, effective values or an
' owner faction. Each roll names shooter and target by unit and individual id, the same kinds of
' id each CombatFigure holds.
Imports System.Drawing
Imports LORDETRA.Terrain

''' <summary>One roll of a combat - an attack or a return fire alike: the numbers
''' rolled, the colors each side is shown in, and the result.</summary>
Public NotInheritable Class CombatRollView

    ''' <summary>
    ''' EffectiveAttack defaults to the base attack widened to Double. EffectiveHP defaults to
    ''' the target's hitpoints, doubled when entrenched; for example, targetHP 3 entrenched
    ''' gives 6. A value passed in replaces the default even if it disagrees with Entrenched.
    ''' </summary>
    Public Sub New(shooterUnitId As Integer, shooterId As Integer, targetUnitId As Integer, targetId As Integer, returnFire As Boolean, baseAttack As Integer, attackRoll As Integer, attackColor As Color, targetHP As Integer, defenceRoll As Integer, defenceColor As Color, hit As Boolean, newLoss As Boolean, Optional entrenched As Boolean = False, Optional forestHexes As Integer = 0, Optional forestMelee As Boolean = False, Optional effectiveAttack As Double? = Nothing, Optional effectiveHP As Integer? = Nothing, Optional isBoulder As Boolean = False, Optional uphillFire As Boolean = False)
        Me.ShooterUnitId = shooterUnitId : Me.ShooterId = shooterId : Me.TargetUnitId = targetUnitId : Me.TargetId = targetId : Me.ReturnFire = returnFire : Me.IsBoulder = isBoulder : Me.UphillFire = uphillFire : Me.BaseAttack = baseAttack : Me.AttackColor = attackColor : Me.AttackRoll = attackRoll : Me.TargetHP = targetHP : Me.DefenceColor = defenceColor : Me.DefenceRoll = defenceRoll : Me.Entrenched = entrenched : Me.ForestHexes = forestHexes : Me.ForestMelee = forestMelee : Me.EffectiveAttack = If(effectiveAttack, baseAttack) : Me.EffectiveHP = If(effectiveHP, If(entrenched, 2 * targetHP, targetHP)) : Me.Hit = hit : Me.NewLoss = newLoss
    End Sub
    Public ReadOnly ShooterUnitId As Integer
    Public ReadOnly ShooterId As Integer
    Public ReadOnly TargetUnitId As Integer
    Public ReadOnly TargetId As Integer
    Public ReadOnly ReturnFire As Boolean
    Public ReadOnly IsBoulder As Boolean
    Public ReadOnly BaseAttack As Integer
    Public ReadOnly AttackRoll As Integer
    Public ReadOnly TargetHP As Integer
    Public ReadOnly DefenceRoll As Integer
    ' The colors each side rolls as on screen.
    Public ReadOnly AttackColor As Color
    Public ReadOnly DefenceColor As Color
    ''' <summary>
    ''' Hit and NewLoss are passed in separately, and nothing here ties one to the other.
    ''' </summary>
    Public ReadOnly Hit As Boolean
    Public ReadOnly NewLoss As Boolean
    ' Whether the target was entrenched for this roll (its hitpoints count double).
    Public ReadOnly Entrenched As Boolean
    Public ReadOnly ForestHexes As Integer
    Public ReadOnly ForestMelee As Boolean
    ' Whether this roll fired uphill.
    Public ReadOnly UphillFire As Boolean
    ' The roll's effective values after the modifiers: by default the base attack and
    ' the target's hitpoints, doubled when entrenched.
    Public ReadOnly EffectiveAttack As Double
    ''' <summary>
    ''' An Integer, unlike EffectiveAttack, which is a Double that can hold a fractional attack.
    ''' </summary>
    Public ReadOnly EffectiveHP As Integer
End Class

''' <summary>A figure in a combat: its unit and individual, its sprite set, an
''' optional mount and leader, and whether it is entrenched.</summary>
Public Structure CombatFigure
    ''' <summary>
    ''' Every optional part defaults to absent: no leader name, portrait or mount, and not
    ''' entrenched.
    ''' </summary>
    Public Sub New(unitId As Integer, individualId As Integer, spriteSet As Integer, Optional leaderName As String = Nothing, Optional leaderPortraitId As Integer? = Nothing, Optional entrenched As Boolean = False, Optional mountId As Integer? = Nothing)
        Me.MountId = mountId : Me.UnitId = unitId : Me.IndividualId = individualId : Me.SpriteSet = spriteSet : Me.LeaderName = leaderName : Me.LeaderPortraitId = leaderPortraitId : Me.Entrenched = entrenched
    End Sub
    Public ReadOnly UnitId As Integer, IndividualId As Integer, SpriteSet As Integer

    ' The mount this figure rides (Nothing on foot).
    Public ReadOnly MountId As Integer?

    ''' <summary>
    ''' LeaderPortraitId is nullable, so a leader can have a name without a portrait.
    ''' </summary>
    Public ReadOnly LeaderName As String, LeaderPortraitId As Integer?

    Public ReadOnly Entrenched As Boolean
End Structure

''' <summary>The ground a side fights on: its terrain, the site and village there,
''' and the regime and faction that own it.</summary>
Public Structure CombatGround
    Public Sub New(terrain As TerrainKind, Optional site As FlagSite = FlagSite.Field, Optional village As VillageIdentity = VillageIdentity.Unnamed, Optional ownerRegimeId As Integer = 0, Optional ownerFactionId As Integer? = Nothing)
        ' OwnerFactionId falls back to the owner regime id, the same rule VictoryFlagView uses
        ' for FactionId. With no owner given, both are 0.
        Me.Terrain = terrain : Me.Site = site : Me.Village = village : Me.OwnerRegimeId = ownerRegimeId : Me.OwnerFactionId = If(ownerFactionId, ownerRegimeId)
    End Sub
    Public ReadOnly Terrain As TerrainKind
    Public ReadOnly Site As FlagSite
    Public ReadOnly Village As VillageIdentity
    Public ReadOnly OwnerRegimeId As Integer
    Public ReadOnly OwnerFactionId As Integer
End Structure

''' <summary>The UI's combat report: both sides' names, losses, figures and ground,
''' and the rolls of the combat.</summary>
Public NotInheritable Class UiCombatReport : Inherits UiHappening
    ''' <summary>
    ''' Ground is optional per side. A missing ground becomes a Mud field with no village and
    ''' owner 0.
    ''' </summary>
    Public Sub New(attackerName As String, defenderName As String, isIntercept As Boolean, attackerLosses As Integer, defenderLosses As Integer, rolls As IEnumerable(Of CombatRollView), attackers() As CombatFigure, defenders() As CombatFigure, Optional attackerGround As CombatGround? = Nothing, Optional defenderGround As CombatGround? = Nothing)
        ' UnitId is 0. Array.AsReadOnly wraps the figure arrays without copying, so later
        ' changes to them show through, and a null array throws ArgumentNullException. Rolls
        ' are copied into a new list, so the source sequence is enumerated once here.
        MyBase.New(0) : Me.AttackerName = attackerName : Me.DefenderName = defenderName : Me.IsIntercept = isIntercept : Me.AttackerLosses = attackerLosses : Me.DefenderLosses = defenderLosses : Me.Attackers = Array.AsReadOnly(attackers) : Me.Defenders = Array.AsReadOnly(defenders) : Me.AttackerGround = If(attackerGround, New CombatGround(TerrainKind.CrushedForest, FlagSite.Field, VillageIdentity.Unnamed, 0, Nothing)) : Me.DefenderGround = If(defenderGround, New CombatGround(TerrainKind.CrushedForest, FlagSite.Field, VillageIdentity.Unnamed, 0, Nothing)) : Me.Rolls = (New List(Of CombatRollView)(rolls)).AsReadOnly()
    End Sub
    Public ReadOnly AttackerName As String
    Public ReadOnly DefenderName As String

    Public ReadOnly IsIntercept As Boolean

    Public ReadOnly AttackerLosses As Integer
    Public ReadOnly DefenderLosses As Integer

    ' The figures on each side.
    Public ReadOnly Attackers As IReadOnlyList(Of CombatFigure)
    Public ReadOnly Defenders As IReadOnlyList(Of CombatFigure)

    ' The rolls in the order they were made.
    Public ReadOnly Rolls As IReadOnlyList(Of CombatRollView)
    ' The ground under each side.
    Public ReadOnly AttackerGround As CombatGround
    Public ReadOnly DefenderGround As CombatGround

End Class
