' Summarises one attack between two stacks of Combatant, for display and for resolution. The first
' constructor reads the attacking unit and both stacks and derives the averages, counting only
' attackers whose CanFire is set. Casualties stay zero there, so a preview never reports a side
' destroyed. The second constructor copies such a preview and adds the casualties, sharing the
' same stack lists and ground values rather than rebuilding them.
Imports System.Drawing

''' <summary>Operational player's view of the result of a combat engagement.</summary>
Public NotInheritable Class CombatResultClass
    ''' <summary>The identifier of the attacking unit.</summary>
    Public ReadOnly Property AttackerId As Integer
    ''' <summary>The name of the attacking unit.</summary>
    Public ReadOnly Property AttackerName As String
    ''' <summary>The name of the defending unit (or "Enemy stack").</summary>
    Public ReadOnly Property TargetName As String
    ''' <summary>The attacker's position.</summary>
    Public ReadOnly Property AttackerPosition As Point
    ''' <summary>The target position.</summary>
    Public ReadOnly Property TargetPosition As Point
    ''' <summary>The range of the attack in hexes.</summary>
    Public ReadOnly Property Range As Integer
    ''' <summary>The number of individuals taking part in the attack.</summary>
    Public ReadOnly Property AttackerIndividualCount As Integer
    ''' <summary>The number of individuals against which the attack was launched.</summary>
    Public ReadOnly Property TargetIndividualCount As Integer
    ''' <summary>The number of attacker's casualties.</summary>
    Public ReadOnly Property AttackerCasualties As Integer
    ''' <summary>The number of target's casualties.</summary>
    Public ReadOnly Property TargetCasualties As Integer
    ''' <summary>The largest amount of forest the attack crossed.</summary>
    Public ReadOnly Property ForestCount As Integer
    ''' <summary>True if any attacker fired uphill, halving its effective attack.</summary>
    Public ReadOnly Property UphillFire As Boolean
    ''' <summary>The attacking unit's average effective attack.</summary>
    Public ReadOnly Property EffectiveAttack As Double
    ''' <summary>The summed (not averaged) effective attack of every firing attacker.</summary>
    Public ReadOnly Property CumulativeEffectiveAttack As Double
    ''' <summary>The average probability a single shot hits, per individual attack.</summary>
    Public ReadOnly Property HitProbability As Double
    ''' <summary>True when at least one defender can fire.</summary>
    Public ReadOnly Property TargetCanRespond As Boolean
    ''' <summary>True when any attacker can actually shoot the target.</summary>
    Friend ReadOnly Property HasAttackingShooter As Boolean
    ''' <summary>The carried stacks themselves, attacker against defender.</summary>
    Friend ReadOnly Property Attackers As IReadOnlyList(Of Combatant)
    Friend ReadOnly Property Defenders As IReadOnlyList(Of Combatant)
    'The ground each side's row stands in, kept beside the stacks.
    Friend ReadOnly Property AttackerGround As CombatGround
    Friend ReadOnly Property DefenderGround As CombatGround

    ''' <summary>
    ''' A side with no individuals is never reported destroyed, even though its zero casualties
    ''' equal its size.
    ''' </summary>
    Public ReadOnly Property AttackerDestroyed As Boolean
        Get
            Return Me.AttackerIndividualCount > 0 AndAlso Me.AttackerCasualties = Me.AttackerIndividualCount
        End Get
    End Property


    Public ReadOnly Property TargetDestroyed As Boolean
        Get
            Return Me.TargetIndividualCount > 0 AndAlso Me.TargetCasualties = Me.TargetIndividualCount
        End Get
    End Property


    Friend Sub New(attacker As UnitClass, targets As IReadOnlyList(Of UnitClass), targetPosition As Point, range As Integer, attackers As IReadOnlyList(Of Combatant), defenders As IReadOnlyList(Of Combatant), attackerGround As CombatGround, defenderGround As CombatGround)
        Me.AttackerId = attacker.Id
        Me.AttackerName = attacker.Name
        Me.TargetName = If(targets.Count = 1I, targets(0I).Name, "Enemy stack")
        Me.AttackerPosition = attacker.Position
        Me.TargetPosition = targetPosition
        Me.Range = range
        Me.AttackerIndividualCount = attackers.Count
        Me.TargetIndividualCount = defenders.Count
        Me.Attackers = attackers
        Me.Defenders = defenders
        Me.AttackerGround = attackerGround
        Me.DefenderGround = defenderGround
        ' Only defenders that can fire count toward a response, but every defender, firing or not,
        ' is a target in the hit-probability sum below.
        Me.TargetCanRespond = defenders.Any(Function(defender) defender.CanFire)

        ' Each firing attacker is weighted by its AttacksPerIndividual, so a fighter with two
        ' attacks counts twice in every average. Attackers that cannot fire add nothing to any
        ' total, ForestCount included.
        Dim attackCount As Integer = 0I
        Dim attack As Double = 0.0R, pHit As Double = 0.0R, forest As Integer = 0I
        For Each attacker_ In attackers
            If attacker_.CanFire Then
                attackCount += attacker_.AttacksPerIndividual
                forest = Math.Max(forest, attacker_.ForestCount)
                attack += attacker_.AttacksPerIndividual * attacker_.EffectiveAttack
                For Each defender In defenders
                    ' Each attacker-defender pair adds one term, using the defender's carried
                    ' Hitpoints, so entrenchment reaches the odds through the doubled value.
                    pHit += attacker_.AttacksPerIndividual * CombatRulesClass.CalculateHitProbability(attacker_.EffectiveAttack, defender.Hitpoints)
                Next defender
            End If
        Next attacker_
        Me.HasAttackingShooter = attackCount > 0I
        Me.ForestCount = forest
        ' Like ForestCount, the uphill flag considers only attackers that can fire.
        Me.UphillFire = attackers.Any(Function(shooter) shooter.CanFire AndAlso shooter.UphillFire)
        Me.CumulativeEffectiveAttack = attack
        ' With no firing attacker, both averages keep their default of zero, and no division by a
        ' zero count happens. For example, shooter A with 2 attacks at 4.0 and shooter B with 1
        ' attack at 1.0 give 9.0 over 3 attacks, so EffectiveAttack is 3.0. Against 2 defenders,
        ' the hit sum covers 6 attack-target pairs and is divided by 6.
        If Me.HasAttackingShooter Then
            Me.EffectiveAttack = attack / attackCount
            If defenders.Count > 0I Then Me.HitProbability = pHit / (CDbl(attackCount) * CDbl(defenders.Count))
        End If
    End Sub

    'A played-out preview: the same result with the outcome filled in.
    Friend Sub New(ByVal preview As CombatResultClass, ByVal attackerCasualties As Integer, ByVal targetCasualties As Integer)
        Me.AttackerId = preview.AttackerId
        Me.AttackerName = preview.AttackerName
        Me.TargetName = preview.TargetName
        Me.AttackerPosition = preview.AttackerPosition
        Me.TargetPosition = preview.TargetPosition
        Me.Range = preview.Range
        Me.AttackerIndividualCount = preview.AttackerIndividualCount
        Me.TargetIndividualCount = preview.TargetIndividualCount
        Me.ForestCount = preview.ForestCount
        Me.UphillFire = preview.UphillFire
        Me.EffectiveAttack = preview.EffectiveAttack
        Me.CumulativeEffectiveAttack = preview.CumulativeEffectiveAttack
        Me.HitProbability = preview.HitProbability
        Me.TargetCanRespond = preview.TargetCanRespond
        Me.HasAttackingShooter = preview.HasAttackingShooter
        Me.Attackers = preview.Attackers
        Me.Defenders = preview.Defenders
        Me.AttackerGround = preview.AttackerGround
        Me.DefenderGround = preview.DefenderGround
        Me.AttackerCasualties = attackerCasualties
        Me.TargetCasualties = targetCasualties
    End Sub
End Class
