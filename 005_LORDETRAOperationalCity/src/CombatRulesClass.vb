' Resolves one attack between a unit and the units in a target hex, from a preview to rolled
' casualties and display events. DescribeAttack builds a preview: it gathers the living
' individuals on each side into rosters and records the ground under both hexes. ResolveAttack
' then rolls the attacker's shots and, unless the attack is an intercept, the defenders' return
' fire, all from one shared Random. Only after both sides have rolled does it destroy the
' casualties, so individuals hit by the first volley still fire back. It reports firing, losses
' and a summary as UiHappening objects in that order.
Imports System.Drawing
Imports LORDETRA.Terrain
Imports LORDETRA.Core

Public Module CombatRulesClass

#Region "Constants"

    Public Const AttackAPCost As Integer = 50

#End Region

#Region "Family - Movement"

    ''' <summary>
    ''' A type can attack only with a positive attack value and a range inside its inclusive minimum
    ''' to maximum band; for example a band of 1 to 3 rejects range 0 and range 4.
    ''' </summary>
    Friend Function CanAttackAtRange(ByVal individualType As IndividualTypeClass, ByVal range As Integer) As Boolean
        Return individualType.AttackValue > 0 AndAlso range >= individualType.MinimumAttackRange AndAlso range <= individualType.MaximumAttackRange
    End Function

    Friend Function WeaponCanReach(ByVal map As HexMapData, ByVal kind As IndividualTypeClass, ByVal source As Point, ByVal target As Point, ByVal range As Integer, ByVal knowledge As PlayerReconState) As Boolean
        If Not CanAttackAtRange(kind, range) Then
            Return False
        End If

        ' Kinds that need a reachable edge may fire in their own hex (range 0), or into an
        ' adjacent hex only if StepCost finds a step from source to target; beyond range 1 they
        ' cannot fire at all.
        If kind.RequiresReachableEdge AndAlso range <> 0 Then
            If range = 1 Then
                Return StepCost(map, kind, source, target, knowledge, Nothing).HasValue
            End If
            Return False
        End If

        Return True
    End Function

    Friend Function HasShooterInRange(ByVal game As GameDataClass, ByVal unit As UnitClass, ByVal range As Integer) As Boolean
        For Each individual In unit.Individuals
            If individual.IsDestroyed Then Continue For
            ' An individual's own type id overrides the unit's default type, the same lookup
            ' LivingRoster uses.
            If CanAttackAtRange(game.GetIndividualType(individual.IndividualTypeId.GetValueOrDefault(unit.IndividualTypeId)), range) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The defender roster is built with source and target swapped, so forest cover, sight and
    ''' reach are traced from the target hex back to the attacker. The estimated flag is only ever
    ''' set to True here, never cleared, so callers must reset it before calling.
    ''' </summary>
    Friend Function DescribeAttack(ByVal game As GameDataClass, ByVal attacker As UnitClass, ByVal targets As IReadOnlyList(Of UnitClass), ByVal targetPosition As Point, ByVal range As Integer, Optional ByVal knowledge As PlayerReconState = Nothing, Optional ByRef estimated As Boolean = False) As CombatResultClass
        Dim attackers = LivingRoster(game, {attacker}, attacker.Position, targetPosition, range, knowledge, estimated)
        Dim defenders = LivingRoster(game, targets, targetPosition, attacker.Position, range, knowledge, estimated)

        Return New CombatResultClass(attacker, targets, targetPosition, range, attackers.AsReadOnly(), defenders.AsReadOnly(), _
            GroundAt(game, attacker.Position, knowledge), GroundAt(game, targetPosition, knowledge))
    End Function

    Private Function GroundAt(ByVal game As GameDataClass, ByVal cell As Point, ByVal knowledge As PlayerReconState) As CombatGround
        Dim terrain = game.Map.CoverAt(cell.X, cell.Y, knowledge)
        Dim site = game.BuildingAt(cell)
        If site Is Nothing Then
            Return New CombatGround(terrain, 0, 0, 0, Nothing)
        End If

        ' A building adds its site, village and owner; the faction falls back to 0 when the owner
        ' regime is not found.
        Return New CombatGround(terrain, site.Site, site.Village, site.OwnerRegimeId, If(game.GetRegime(site.OwnerRegimeId)?.FactionId, CType(0, Integer?)))
    End Function

    ''' <summary>
    ''' Each forest hex on the line halves the attack; for example 8 through 2 forests gives 8 / 4 =
    ''' 2.
    ''' </summary>
    Public Function CalculateEffectiveAttack(ByVal baseAttack As Double, ByVal forestCount As Integer) As Double
        Return baseAttack / (2 ^ forestCount)
    End Function

    ''' <summary>
    ''' Approximates the share of attack values that beat the defence, stepping alpha from 0.5 in
    ''' unit steps and weighting each step by alpha / defence. Once alpha reaches the defence, the
    ''' rest of the attack counts at full success. Example: attack 3, defence 1 adds 1 × 0.5, stops
    ''' at alpha 1.5, then adds 1.5, giving (0.5 + 1.5) / 3 ≈ 0.67. An attack of 0.5 or less never
    ''' hits.
    ''' </summary>
    Public Function CalculateHitProbability(ByVal effectiveAttack As Double, ByVal defence As Double) As Double
        If effectiveAttack <= 0.5 Then Return 0.0

        Dim hitProbability As Double = 0
        Dim alpha As Double = 0.5
        While alpha < effectiveAttack AndAlso alpha < defence
            Dim interval As Double = Math.Min(1, effectiveAttack - alpha)
            Dim success As Double = alpha / defence
            hitProbability += interval * success

            alpha += 1
        End While

        Return (hitProbability + Math.Max(0, effectiveAttack - alpha)) / effectiveAttack
    End Function

    ''' <summary>
    ''' Ties go to the defender.
    ''' </summary>
    Public Function IsHit(ByVal attackRoll As Integer, ByVal defenceRoll As Integer) As Boolean
        Return attackRoll > defenceRoll
    End Function

    Friend Function ResolveAttack(ByVal preview As CombatResultClass, ByVal combatRandom As Random, ByVal happenings As ICollection(Of UiHappening), Optional ByVal isIntercept As Boolean = False, Optional ByVal revealAttacker As Boolean = True) As CombatResultClass
        Dim rolls As New List(Of CombatRollView)
        Dim forestMelee As Boolean = preview.AttackerGround.Terrain = TerrainKind.Forest OrElse preview.DefenderGround.Terrain = TerrainKind.Forest
        ' The attacker's volley is rolled before return fire, and both draw from the same Random,
        ' so swapping the two calls changes every later roll.
        Dim defenderLosses = RollCasualties(preview.Attackers, preview.Defenders, combatRandom, rolls, returnFire:=False, revealShooter:=revealAttacker, forestMelee:=forestMelee)
        Dim attackerLosses As New HashSet(Of IndividualClass)
        If Not isIntercept Then
            ' Intercepts are deliberately one-sided.
            attackerLosses = RollCasualties(preview.Defenders, preview.Attackers, combatRandom, rolls, returnFire:=True, revealShooter:=True, forestMelee:=forestMelee)
        End If
        AddFiringHappenings(preview, happenings, isIntercept, revealAttacker)
        ' Losses are applied only after both volleys, so no roll sees a casualty as already
        ' removed.
        ApplyCasualties(preview.Defenders, defenderLosses, happenings)
        ApplyCasualties(preview.Attackers, attackerLosses, happenings)
        ' The loss counts are read after ApplyCasualties, which adds the individuals linked by
        ' MountId to the sets, so those count too. A hidden attacker is reported without its name,
        ' formation or ground.
        happenings.Add(New UiCombatReport(If(revealAttacker, preview.AttackerName, "Unseen attacker"), preview.TargetName, isIntercept, attackerLosses.Count, defenderLosses.Count, rolls, If(revealAttacker, ReportFormation(preview.Attackers), Array.Empty(Of CombatFigure)()), ReportFormation(preview.Defenders),
            If(revealAttacker, preview.AttackerGround, New CombatGround(TerrainKind.Unknown, 0, 0, 0, Nothing)), preview.DefenderGround))
        Return New CombatResultClass(preview, attackerLosses.Count, defenderLosses.Count)
    End Function

    Private Function ReportFormation(ByVal roster As IReadOnlyList(Of Combatant)) As CombatFigure()
        Dim figures As New List(Of CombatFigure)(roster.Count)
        For Each member In roster
            Dim soldier = member.Individual
            ' Any difference between current and base hitpoints marks the figure as wounded.
            Dim wounded As Boolean = member.Hitpoints <> member.BaseHP
            If soldier.IsLeader Then
                ' Only leaders carry a name, portrait and mount; the portrait falls back to a
                ' number derived from the sprite set when none is stored.
                Dim portrait As Integer = soldier.PortraitId.GetValueOrDefault(76 + member.SpriteSet)
                figures.Add(New CombatFigure(member.Unit.Id, soldier.Id, member.SpriteSet, soldier.Name, portrait, wounded, soldier.MountId))
            Else
                figures.Add(New CombatFigure(member.Unit.Id, soldier.Id, member.SpriteSet, Nothing, Nothing, wounded, Nothing))
            End If
        Next
        Return figures.ToArray()
    End Function

    Private Sub AddFiringHappenings(ByVal preview As CombatResultClass, ByVal happenings As ICollection(Of UiHappening), ByVal isIntercept As Boolean, ByVal revealAttacker As Boolean)
        Dim firingAttackers = preview.Attackers.Where(Function(member) revealAttacker AndAlso member.CanFire).ToArray()
        Dim firingDefenders = preview.Defenders.Where(Function(member) Not isIntercept AndAlso member.CanFire).ToArray()
        ' The number of firing events equals the highest AttacksPerIndividual among the members
        ' able to fire. If nobody fires it is 1, so at least one event is always added.
        Dim totalAttacks = firingAttackers.Concat(firingDefenders).Select(Function(member) member.AttacksPerIndividual).DefaultIfEmpty(1).Max()
        For attackCount = 1 To totalAttacks
            Dim currentAttack = attackCount
            ' Round k lists only the shooters that have at least k attacks; for example members
            ' with 1 and 3 attacks give round 1 with both and rounds 2 and 3 with one.
            Dim shooterIds = firingAttackers.Where(Function(member) member.AttacksPerIndividual >= currentAttack).Select(Function(member) member.Individual.Id)
            Dim targetIdGroups As New Dictionary(Of Integer, IReadOnlyList(Of Integer))
            For Each group In firingDefenders.Where(Function(member) member.AttacksPerIndividual >= currentAttack).GroupBy(Function(member) member.Unit.Id)
                targetIdGroups.Add(group.Key, group.Select(Function(member) member.Individual.Id).ToArray())
            Next
            ' A hidden attacker is reported with id 0 and with the target hex as the origin of
            ' fire.
            happenings.Add(New UiUnitFiring(
                If(revealAttacker, preview.AttackerId, 0),
                If(revealAttacker, preview.AttackerPosition, preview.TargetPosition),
                preview.TargetPosition, shooterIds, targetIdGroups, isIntercept,
                preview.Attackers.Any(Function(member) member.CanFire AndAlso member.SpriteSet = 16 AndAlso member.AttacksPerIndividual >= currentAttack),
                firingDefenders.Any(Function(member) member.SpriteSet = 16 AndAlso member.AttacksPerIndividual >= currentAttack)))
        Next
    End Sub

    Private Sub ApplyCasualties(ByVal roster As IReadOnlyList(Of Combatant), ByVal losses As HashSet(Of IndividualClass), ByVal happenings As ICollection(Of UiHappening))
        ' Any roster member whose MountId equals the Id of a lost individual is lost with it.
        ' These extra members are added to the caller's set itself.
        Dim losingUnits = New HashSet(Of Integer)(losses.[Select](Function(individual) individual.Id))
        For Each member In roster
            Dim individual = member.Individual
            If individual.MountId.HasValue AndAlso losingUnits.Contains(individual.MountId.Value) Then losses.Add(individual)
        Next
        ' Individuals are destroyed unit by unit, with one UiIndividualsLost event per unit that
        ' lost members.
        For Each group In roster.Where(Function(member) losses.Contains(member.Individual)).GroupBy(Function(member) member.Unit)
            Dim destroyedIndividuals As New List(Of Integer)()
            For Each member In group
                member.Individual.Destroy()
                destroyedIndividuals.Add(member.Individual.Id)
            Next
            happenings.Add(New UiIndividualsLost(group.Key.Id, group.Key.Position, destroyedIndividuals))
        Next
    End Sub

    Private Function LivingRoster(ByVal game As GameDataClass, ByVal units As IEnumerable(Of UnitClass), ByVal source As Point, ByVal target As Point, ByVal range As Integer, ByVal knowledge As PlayerReconState, ByRef estimated As Boolean) As List(Of Combatant)
        Dim members As New List(Of Combatant)()
        ' Forest cover and the sight trace depend only on the two hexes, so they are computed once
        ' for all units in the roster.
        Dim forestCount = ReconRulesClass.ForestCoverOnLine(game.Map, source, target, knowledge)
        Dim sightStatus = ReconRulesClass.TraceSightLine(game.Map, source, target, knowledge, Nothing, 1.0)
        If sightStatus = PlayerSightStatus.Blocked Then estimated = True
        ' This flag is set when the target's ground is at least 2 above the source's and the
        ' player has explored both hexes, or when no player view is given. CLng keeps the
        ' subtraction from overflowing. Only kinds whose maximum range is above 1 receive the
        ' flag.
        Dim withinPlayerVision As Boolean = (knowledge Is Nothing OrElse (knowledge.IsExplored(source.X, source.Y) AndAlso knowledge.IsExplored(target.X, target.Y))) AndAlso
            CLng(game.Map.GroundElevationAt(target.X, target.Y)) - CLng(game.Map.GroundElevationAt(source.X, source.Y)) >= 2
        ' Firing needs a sight trace of ShapeAndPosition or ShapeOnly; any other status leaves
        ' every member of the roster unable to fire.
        Dim traceAllowsFiring As Boolean = sightStatus = PlayerSightStatus.TerrainVisible OrElse sightStatus = PlayerSightStatus.Blocked
        For Each unit In units
            ' With a player view given, occupants always count as revealed; otherwise the unit's
            ' controlling player must see units in the target hex.
            Dim revealTargetOccupants As Boolean = knowledge IsNot Nothing OrElse game.GetRecon(game.GetControllingPlayerId(unit)).CanSeeUnits(target.X, target.Y)
            Dim color = game.GetRegime(unit.RegimeId).Color
            Dim sourceIsBuilding = game.BuildingAt(source) IsNot Nothing
            For Each individual In unit.Individuals
                If individual.IsDestroyed Then Continue For
                Dim kind = game.GetIndividualType(individual.IndividualTypeId.GetValueOrDefault(unit.IndividualTypeId))
                ' Forest attenuation applies only to kinds that use it; other kinds carry a forest
                ' count of 0.
                Dim coverForest As Integer = If(kind.UsesForestAttenuation, forestCount, 0)
                Dim canFire As Boolean = revealTargetOccupants AndAlso traceAllowsFiring AndAlso WeaponCanReach(game.Map, kind, source, target, range, knowledge)
                ' Leaders get a sprite set chosen from their kind and portrait. The melee flag is
                ' true for kinds with maximum range 1 that ignore forest attenuation.
                members.Add(New Combatant(unit, individual, individual.DefensiveHitpoints(kind), canFire, coverForest, kind.AttackValue, kind.AttacksPerIndividual, color, If(individual.IsLeader, UnitArt.SpriteSetForLeader(kind.SpriteSetId, individual.PortraitId), kind.SpriteSetId), sourceIsBuilding, kind.MaximumAttackRange = 1 AndAlso Not kind.UsesForestAttenuation, withinPlayerVision AndAlso kind.MaximumAttackRange > 1))
            Next
        Next
        Return members
    End Function

    Private Function RollCasualties(ByVal shooters As IReadOnlyList(Of Combatant), ByVal opponents As IReadOnlyList(Of Combatant), ByVal combatRandom As Random, ByVal rolls As List(Of CombatRollView), ByVal returnFire As Boolean, ByVal revealShooter As Boolean, ByVal forestMelee As Boolean) As HashSet(Of IndividualClass)
        Dim losses As New HashSet(Of IndividualClass)()
        For Each shooter In shooters
            If Not shooter.CanFire Then Continue For
            For i = 1 To shooter.AttacksPerIndividual
                ' Every shot picks a uniformly random opponent, so one individual can be hit
                ' several times.
                Dim target = opponents(combatRandom.[Next](opponents.Count))
                ' Both sides roll a uniform fraction of their value, rounded half away from zero;
                ' for example attack 4 with a draw of 0.6 gives 2.4, which rounds to 2.
                Dim effectiveAttack = CInt(Math.Round(combatRandom.NextDouble() * shooter.EffectiveAttack, MidpointRounding.AwayFromZero))
                Dim defence = CInt(Math.Round(combatRandom.NextDouble() * target.Hitpoints, MidpointRounding.AwayFromZero))
                Dim hit = IsHit(effectiveAttack, defence)
                ' HashSet.Add returns False for an individual already in the set, so killed is
                ' true only on the first hit against each target.
                Dim killed = hit AndAlso losses.Add(target.Individual)
                ' When the shooter is hidden, its unit, individual, attack, forest and uphill
                ' details are logged as 0 or False.
                rolls.Add(New CombatRollView(If(revealShooter, shooter.Unit.Id, 0), If(revealShooter, shooter.Individual.Id, 0), target.Unit.Id, target.Individual.Id,
                    returnFire, If(revealShooter, shooter.BaseAttack, 0), effectiveAttack, shooter.RegimeColor, target.BaseHP, defence, target.RegimeColor,
                    hit, killed, target.Hitpoints <> target.BaseHP, If(revealShooter, shooter.ForestCount, 0), revealShooter AndAlso forestMelee AndAlso shooter.FullMeleeInForest,
                    If(revealShooter, shooter.EffectiveAttack, 0.0R), CType(target.Hitpoints, Integer?), shooter.SpriteSet = 16, revealShooter AndAlso shooter.UphillFire))
            Next
        Next
        Return losses
    End Function

#End Region

End Module
