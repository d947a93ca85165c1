' Describes a unit type's fixed statistics. The base constructor sets name, sprite set, hitpoints,
' attack values, range limits and plains movement cost once. Each derived type supplies its own
' forest movement cost and night sight range by overriding.
''' <summary>The shared statistics of a unit type, for listing the available
''' types so units can be ordered by type.</summary>
Public MustInherit Class UnitTypeStats
    Public ReadOnly Property Name As String
    Public ReadOnly Property SpriteSetId As Integer
    Public ReadOnly Property Hitpoints As Integer
    Public ReadOnly Property AttackValue As Integer
    Public ReadOnly Property AttacksPerIndividual As Integer
    Public ReadOnly Property MinimumAttackRange As Integer
    ''' <summary>
    ''' The minimum and maximum range are stored as given, with no check between them.
    ''' </summary>
    Public ReadOnly Property MaximumAttackRange As Integer
    Public ReadOnly Property PlainsMoveAP As Integer
    MustOverride ReadOnly Property ForestMoveAP As Integer
    MustOverride ReadOnly Property NightSightRange As Integer
    Protected Sub New(name As String, spriteSetId As Integer, hitpoints As Integer,
            attackValue As Integer, attacksPerIndividual As Integer,
            minimumAttackRange As Integer, maximumAttackRange As Integer,
            plainsMoveAP As Integer)
        Me.Name = name : Me.SpriteSetId = spriteSetId : Me.Hitpoints = hitpoints
        Me.AttackValue = attackValue : Me.AttacksPerIndividual = attacksPerIndividual
        Me.MinimumAttackRange = minimumAttackRange : Me.MaximumAttackRange = maximumAttackRange
        Me.PlainsMoveAP = plainsMoveAP
    End Sub
End Class
