' Describes a capturable flag at a fixed map position, together with the regime that currently
' holds it. The site kind decides whether the flag is a base, whether it has a building and how
' much it is worth.
Imports System.Drawing

Imports LORDETRA.Core

''' <summary>
''' One of the flags that has to be captured and held for the sake of victory conditions.
''' </summary>
Public NotInheritable Class VictoryFlagClass

    Public ReadOnly Property Village As VillageIdentity
    Public ReadOnly Property BaseName As String
    Public ReadOnly Property Site As FlagSite

    Public ReadOnly Property IsBase As Boolean
        Get
            ' A base is worth 3, and any other site is worth 1.
            Return Me.Site = FlagSite.SupplyBase
        End Get
    End Property

    Public ReadOnly Property HasBuilding As Boolean
        Get
            ' Any site other than plain ground, bases included, counts as having a building.
            Return Me.Site <> FlagSite.Field
        End Get
    End Property

    Public ReadOnly Property Value As Integer
        Get
            Return If(Me.IsBase, 3, 1)
        End Get
    End Property

    Public ReadOnly Property Position As Point

    Private owner As Integer
    Public Property OwnerRegimeId As Integer
        Get
            Return Me.owner
        End Get
        Friend Set(value As Integer)
            Me.owner = value
        End Set
    End Property

#Region "Constructor"

    Public Sub New(column As Integer, row As Integer, ownerRegimeId As Integer,
                   Optional isBase As Boolean = False)
        ' The simple form only chooses between Base and Ground and leaves the village and base
        ' name unset.
        Me.New(column, row, ownerRegimeId, If(isBase, FlagSite.SupplyBase, FlagSite.Field))
    End Sub

    Public Sub New(column As Integer, row As Integer, ownerRegimeId As Integer,
                   site As FlagSite,
                   Optional village As VillageIdentity = Nothing,
                   Optional baseName As String = Nothing)
        Me.Village = village
        Me.BaseName = baseName
        Me.Site = site
        Me.Position = New Point(column, row)
        Me.owner = ownerRegimeId
    End Sub

#End Region

End Class
