' Fixes one fighter's combat figures once, at construction. Entrenchment sets the carried
' hitpoints, and forest and uphill fire set the effective attack. Every field is read-only
' afterwards, so a fighter on different ground needs a new Combatant.
Imports System.Drawing

''' <summary>An individual fighter and its effectiveness in combat, carrying the unit class
''' it manned (and the individual) for its game identity.</summary>
Friend NotInheritable Class Combatant
    Public ReadOnly Unit As UnitClass
    Public ReadOnly Individual As IndividualClass
    Public ReadOnly RegimeColor As Color
    Public ReadOnly SpriteSet As Integer
    'The given health per individual; Hitpoints is the fighter's own, carried health,
    'which entrenchment doubles.
    Public ReadOnly BaseHP, Hitpoints, AttacksPerIndividual, BaseAttack, ForestCount As Integer
    Public ReadOnly CanFire, UphillFire As Boolean
    Public ReadOnly EffectiveAttack As Double
    Public ReadOnly FullMeleeInForest As Boolean
    Public Sub New(ByVal unit As UnitClass, ByVal individual As IndividualClass, ByVal hitpoints As Integer, ByVal canFire As Boolean, ByVal forestCount As Integer, ByVal baseAttack As Integer, ByVal attacksPerIndividual As Integer, ByVal regimeColor As Color, ByVal spriteSet As Integer, ByVal entrenched As Boolean, ByVal fullMeleeInForest As Boolean, ByVal uphillFire As Boolean)
        Me.RegimeColor = regimeColor
        Me.SpriteSet = spriteSet
        Me.Unit = unit
        Me.Individual = individual
        Me.BaseHP = hitpoints
        ' Only the carried value is doubled: a base of 3 becomes a Hitpoints of 6, while BaseHP
        ' stays 3 for reference.
        Me.Hitpoints = If(entrenched, 2 * hitpoints, hitpoints)
        Me.CanFire = canFire
        Me.ForestCount = forestCount
        Me.FullMeleeInForest = fullMeleeInForest
        Me.BaseAttack = baseAttack
        Me.UphillFire = uphillFire
        ' The VB / operator always divides as Double, so an odd result is not truncated: a
        ' forest-adjusted attack of 7 fired uphill gives 3.5.
        Me.EffectiveAttack = CombatRulesClass.CalculateEffectiveAttack(baseAttack, forestCount) / If(uphillFire, 2, 1)
        Me.AttacksPerIndividual = attacksPerIndividual
    End Sub
End Class
