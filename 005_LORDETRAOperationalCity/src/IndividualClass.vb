' Represents one member of a unit: its id, name, optional type, portrait and mount ids, and a
' leader flag, all fixed at construction. The only state that changes is a destroyed flag, which
' only code in the same assembly can set. Hitpoints are not stored here; DefensiveHitpoints reads
' them from a type the caller passes in.
''' <summary>A single individual of a unit.</summary>
Public NotInheritable Class IndividualClass
    ''' <summary>Hitpoints a leader carries above its type.</summary>
    Public Const LeaderHitpointBonus As Integer = 20

    Public Sub New(
        id As Integer,
        name As String,
        Optional individualTypeId As Integer? = Nothing,
        Optional isLeader As Boolean = False,
        Optional portraitId As Integer? = Nothing,
        Optional mountId As Integer? = Nothing)
        Me.Id = id
        Me.Name = name
        Me.IndividualTypeId = individualTypeId
        Me.IsLeader = isLeader
        Me.PortraitId = portraitId
        Me.MountId = mountId
    End Sub

    Public ReadOnly Property Id As Integer
    Public ReadOnly Property Name As String

    ''' <summary>Whether this individual leads its unit.</summary>
    Public ReadOnly Property IsLeader As Boolean

    ''' <summary>Replaces the portrait of the individual's type.</summary>
    Public ReadOnly Property PortraitId As Integer?

    ''' <summary>The type of the individual, if it has one.</summary>
    Public ReadOnly Property IndividualTypeId As Integer?

    ''' <summary>The individual type of the mount, if any.</summary>
    Public ReadOnly Property MountId As Integer?

    ''' <summary>
    ''' Friend, so only code in this assembly can mark the individual destroyed, and nothing
    ''' here clears the flag again.
    ''' </summary>
    Friend Sub Destroy()
        destroyed = True
    End Sub
    Public ReadOnly Property IsDestroyed As Boolean
        Get
            Return destroyed
        End Get
    End Property
    Private destroyed As Boolean

    ''' <summary>
    ''' The type is not looked up from IndividualTypeId, so the caller must pass the matching
    ''' one; a leader whose type has 30 hitpoints gets 30 + 20 = 50, and a null type throws.
    ''' </summary>
    Public Function DefensiveHitpoints(baseType As IndividualTypeClass) As Integer
        Return baseType.Hitpoints + If(IsLeader, LeaderHitpointBonus, 0)
    End Function
End Class
