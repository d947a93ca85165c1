' Describes an individual type: combat, movement and sight stats, some passed to the UnitTypeStats
' base and the rest kept as read-only properties set once in the constructor. Four constructors
' form a chain in which each shorter overload fills in defaults and calls the next, ending in the
' full constructor, so the validation below runs for every overload. Omitted arguments give 9
' recon points, one attack per individual, night sight range 1, and every behaviour flag off.
''' <summary>An individual's starting stats — attack value, hitpoints, movement allowance, fighting ranges, and how well it uses cover.</summary>
Public NotInheritable Class IndividualTypeClass
    Inherits UnitTypeStats

    Public Sub New(
        id As Integer,
        name As String,
        hitpoints As Integer,
        attackValue As Integer,
        minimumAttackRange As Integer,
        maximumAttackRange As Integer,
        maximumAP As Integer,
        plainsMoveAP As Integer,
        forestMoveAP As Integer,
        spriteSetId As Integer,
        usesForestAttenuation As Boolean,
        reconPoints As Integer)
        ' Supplies False for requiresReachableEdge; the next overload then supplies the flying
        ' flag.
        Me.New(id, name, hitpoints, attackValue, minimumAttackRange, maximumAttackRange, maximumAP, plainsMoveAP, forestMoveAP, spriteSetId, usesForestAttenuation, reconPoints, False)
    End Sub

    Public Sub New(
        id As Integer,
        name As String,
        hitpoints As Integer,
        attackValue As Integer,
        minimumAttackRange As Integer,
        maximumAttackRange As Integer,
        maximumAP As Integer,
        plainsMoveAP As Integer,
        forestMoveAP As Integer,
        spriteSetId As Integer,
        usesForestAttenuation As Boolean,
        reconPoints As Integer,
        requiresReachableEdge As Boolean)
        ' Adds flies = False and passes on to the overload that supplies the remaining
        ' defaults.
        Me.New(id, name, hitpoints, attackValue, minimumAttackRange, maximumAttackRange, maximumAP, plainsMoveAP, forestMoveAP, spriteSetId, usesForestAttenuation, reconPoints, requiresReachableEdge, False)
    End Sub

    Public Sub New(
        id As Integer,
        name As String,
        hitpoints As Integer,
        attackValue As Integer,
        minimumAttackRange As Integer,
        maximumAttackRange As Integer,
        maximumAP As Integer,
        plainsMoveAP As Integer,
        forestMoveAP As Integer,
        spriteSetId As Integer,
        usesForestAttenuation As Boolean,
        reconPoints As Integer,
        requiresReachableEdge As Boolean,
        flies As Boolean)
        ' Supplies the same values the full constructor's optional parameters default to: one
        ' attack per individual, no forest crushing, uphill cost applies, night sight range 1,
        ' and no bridge needed.
        Me.New(id, name, hitpoints, attackValue, minimumAttackRange, maximumAttackRange, maximumAP, plainsMoveAP, forestMoveAP, spriteSetId, usesForestAttenuation, reconPoints, requiresReachableEdge, flies, 1, False, False, 1, False)
    End Sub

    Public Sub New(
        id As Integer,
        name As String,
        hitpoints As Integer,
        attackValue As Integer,
        minimumAttackRange As Integer,
        maximumAttackRange As Integer,
        maximumAP As Integer,
        plainsMoveAP As Integer,
        forestMoveAP As Integer,
        spriteSetId As Integer,
        Optional usesForestAttenuation As Boolean = False,
        Optional reconPoints As Integer = 9,
        Optional requiresReachableEdge As Boolean = False,
        Optional flies As Boolean = False,
        Optional attacksPerIndividual As Integer = 1,
        Optional crushesForest As Boolean = False,
        Optional ignoresUphillCost As Boolean = False,
        Optional nightSightRange As Integer = 1,
        Optional requiresBridge As Boolean = False)
        ' The base receives the name, sprite set, hitpoints, attack value, attacks per
        ' individual, both attack ranges and the plains cost; maximum AP and forest cost are
        ' kept in this class.
        MyBase.New(name, spriteSetId, hitpoints, attackValue, attacksPerIndividual, minimumAttackRange, maximumAttackRange, plainsMoveAP)
        ' Zero recon points are accepted, and only negative values are rejected; the check
        ' runs before any property of this class is assigned.
        If reconPoints < 0 Then Throw New ArgumentOutOfRangeException(NameOf(reconPoints))
        Me.Id = id
        Me.MaximumAP = maximumAP
        Me.ForestMoveAP = forestMoveAP
        ' Counts below 1 are rejected here even though the base constructor has already
        ' received the value; the exception still stops construction.
        If attacksPerIndividual < 1 Then Throw New ArgumentOutOfRangeException(NameOf(attacksPerIndividual))
        Me.Flies = flies
        Me.CrushesForest = crushesForest
        Me.RequiresBridge = requiresBridge
        Me.IgnoresUphillCost = ignoresUphillCost
        Me.UsesForestAttenuation = usesForestAttenuation
        Me.ReconPoints = reconPoints
        Me.NightSightRange = nightSightRange
        Me.RequiresReachableEdge = requiresReachableEdge
    End Sub

    Public ReadOnly Property Id As Integer
    Public ReadOnly Property MaximumAP As Integer
    ''' <summary>
    ''' Overrides a base member and returns the forest cost stored by this constructor.
    ''' </summary>
    Public Overrides ReadOnly Property ForestMoveAP As Integer

    ''' <summary>Whether this type flies.</summary>
    Public ReadOnly Property Flies As Boolean

    ''' <summary>Whether the type crushes forest.</summary>
    Public ReadOnly Property CrushesForest As Boolean

    ''' <summary>Whether the type needs a bridge.</summary>
    Public ReadOnly Property RequiresBridge As Boolean

    ''' <summary>Whether the type ignores the cost of going uphill.</summary>
    Public ReadOnly Property IgnoresUphillCost As Boolean

    ''' <summary>Whether the type is not a naval one.</summary>
    Public ReadOnly Property FitsBase As Boolean
        Get
            ' Computed from the sprite set each time rather than stored, so two types that
            ' share a sprite set always give the same answer; it is True exactly when UnitArt
            ' does not report the set as naval.
            Return Not LORDETRA.Core.UnitArt.IsNaval(SpriteSetId)
        End Get
    End Property

    ''' <summary>Whether a forest hex weakens values directed at this type.</summary>
    Public ReadOnly Property UsesForestAttenuation As Boolean

    ''' <summary>The points this type adds to its observer's recon.</summary>
    Public ReadOnly Property ReconPoints As Integer

    ''' <summary>The sight range of this type at night.</summary>
    Public Overrides ReadOnly Property NightSightRange As Integer

    ''' <summary>Whether a unit of this type requires a reachable edge.</summary>
    Public ReadOnly Property RequiresReachableEdge As Boolean
End Class
