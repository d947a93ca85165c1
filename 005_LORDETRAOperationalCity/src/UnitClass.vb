' Models a map unit made up of individuals, with its position, action points and a link for
' carrying one other unit. Loading a passenger ties the two units together, and while embarked the
' passenger reports its carrier's position. Unloading writes a real position back and breaks the
' link. The unit's AP is reset at turn start by RefreshAP and reduced by SpendAP, and it counts as
' destroyed once no individual survives.
Imports System.Collections.Generic
Imports System.Drawing

Imports LORDETRA.Core
Imports LORDETRA.Terrain

''' <summary>
''' Represents a single unit on the map. Consists of a number of individuals.
''' </summary>
Public NotInheritable Class UnitClass

    Friend Property Duty As CampaignDuty

    Private currentPosition As Point
    ''' <summary>
    ''' issuedAP keeps the AP given at the last refresh, and remainingActionPoints is what is left
    ''' to spend this turn.
    ''' </summary>
    Private remainingActionPoints As Integer, issuedAP As Integer
    ''' <summary>
    ''' The AP available at the beginning of this turn.
    ''' </summary>
    Public ReadOnly Property TurnStartAP As Integer
        Get
            Return Me.issuedAP
        End Get
    End Property

    Public ReadOnly Property Id As Integer

    Public ReadOnly Property Name As String

    Public ReadOnly Property RegimeId As Integer
    Public ReadOnly Property IndividualTypeId As Integer

    Public ReadOnly Property Individuals As IReadOnlyList(Of IndividualClass)

    ''' <summary>
    ''' A unit holds at most one passenger.
    ''' </summary>
    Private cargo As UnitClass

    ''' <summary>
    ''' Embarked unit.
    ''' </summary>
    Public ReadOnly Property Passenger As UnitClass
        Get
            Return Me.cargo
        End Get
    End Property

    Private carrier As UnitClass

    ''' <summary>
    ''' Is unit being transported by another unit?
    ''' </summary>
    Public ReadOnly Property IsEmbarked As Boolean
        Get
            Return Me.carrier IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Sets both sides of the link. Any previous passenger is dropped without being unloaded, and
    ''' the stored position of the loaded unit is not changed.
    ''' </summary>
    Friend Sub LoadPassenger(unit As UnitClass)
        Me.cargo = unit
        unit.carrier = Me
    End Sub

    ''' <summary>
    ''' The unit must currently carry a passenger. With no landing point given, the passenger is
    ''' placed on the carrier's current tile.
    ''' </summary>
    Friend Sub UnloadPassenger(Optional landing As Point? = Nothing)
        ' Land unit passenger.
        Me.cargo.currentPosition = If(landing, Me.Position)

        ' Unhook connection.
        Me.cargo.carrier = Nothing
        Me.cargo = Nothing
    End Sub

    ''' <summary>
    ''' Column on hex map.
    ''' </summary>
    Public ReadOnly Property Column As Integer
        Get
            Return Me.Position.X
        End Get
    End Property
    ''' <summary>
    ''' Row on hex map.
    ''' </summary>
    Public ReadOnly Property Row As Integer
        Get
            Return Me.Position.Y
        End Get
    End Property

    Public ReadOnly Property Position As Point
        Get
            ' While embarked, the stored position is ignored and the carrier's position is used
            ' instead. This passes up through nested carriers.
            Return If(Me.carrier IsNot Nothing, Me.carrier.Position, Me.currentPosition)
        End Get
    End Property

    Public Function OccupiedElevation(map As HexMapData) As Integer
        ' Uses Position, so an embarked unit reports the ground elevation of its carrier's tile.
        Return map.GroundElevationAt(Me.Column, Me.Row)
    End Function

    Public ReadOnly Property ActionPoints As Integer
        Get
            Return Me.remainingActionPoints
        End Get
    End Property

    Public ReadOnly Property LivingIndividualCount As Integer
        Get
            Dim count As Integer = 0
            For Each member As IndividualClass In Me.Individuals
                If Not member.IsDestroyed Then count += 1
            Next
            Return count
        End Get
    End Property

    Public ReadOnly Property IsDestroyed As Boolean
        Get
            ' A unit with an empty individuals list also counts as destroyed.
            Return Me.LivingIndividualCount = 0
        End Get
    End Property

#Region "Constructor"

    ''' <param name="actionPoints">
    ''' Action points.
    ''' </param>
    Public Sub New(id As Integer, name As String, regimeId As Integer, individualTypeId As Integer,
                   column As Integer, row As Integer, actionPoints As Integer,
                   individuals As IEnumerable(Of IndividualClass))
        Me.Id = id
        Me.Name = name

        Me.RegimeId = regimeId
        Me.IndividualTypeId = individualTypeId

        ' The given individuals are copied into a new read-only list, so later changes to the
        ' source sequence do not affect the unit.
        Me.Individuals = New List(Of IndividualClass)(individuals).AsReadOnly()

        Me.currentPosition = New Point(column, row)

        ' Both the turn-start AP and the remaining AP begin at the given value.
        Me.RefreshAP(actionPoints)
    End Sub

#End Region

    Friend Sub MoveTo(destination As Point)
        ' While the unit is embarked, this updates only the stored position, and Position keeps
        ' reporting the carrier's tile until the unit is unloaded.
        Me.currentPosition = destination
    End Sub

    Friend Sub SpendAP(cost As Integer)
        ' No lower bound is applied, so callers must check that the unit can pay the cost before
        ' spending it.
        Me.remainingActionPoints -= cost
    End Sub

    Friend Sub RefreshAP(maximumAP As Integer)
        Me.issuedAP = maximumAP
        Me.remainingActionPoints = maximumAP
    End Sub

End Class
