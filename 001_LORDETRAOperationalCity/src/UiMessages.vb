' Defines the messages the game sends the player's UI, each deriving from UiHappening, which holds
' a unit id. Flag, capture and recon messages pass 0. Speech, movement, firing and loss messages
' carry the acting unit. Firing and loss messages copy their id collections into read-only lists
' at construction, while the flag roster and the sight snapshot are kept as the objects given.
Imports System.Drawing
Imports LORDETRA.Terrain

''' <summary>The base of all the messages the game sends the player's UI.</summary>
Public MustInherit Class UiHappening
    Public ReadOnly Property UnitId As Integer
    ''' <summary>
    ''' Friend, so only this assembly can derive from UiHappening.
    ''' </summary>
    Friend Sub New(unitId As Integer)
        Me._UnitId = unitId
    End Sub
End Class

''' <summary>The victory-flag roster changed (placed, or a flag captured): the full
''' list of flags.</summary>
Public NotInheritable Class UiVictoryFlagsChanged : Inherits UiHappening
    Public Sub New(flags As IReadOnlyList(Of VictoryFlagView))
        ' The list is stored as given, not copied.
        MyBase.New(0) : Me._Flags = flags
    End Sub
    Public ReadOnly Property Flags As IReadOnlyList(Of VictoryFlagView)
End Class

''' <summary>A unit spoke a phrase on its hex.</summary>
Public NotInheritable Class UiUnitSpeech : Inherits UiHappening
    Public Sub New(unitId As Integer, hex As Point, text As String)
        MyBase.New(unitId) : Me.Hex = hex : Me.Text = text
    End Sub
    Public ReadOnly Hex As Point
    Public ReadOnly Text As String
End Class

''' <summary>A victory flag changed hands: which flag, its previous owner's color,
''' and the ground it stands on.</summary>
Public NotInheritable Class UiFlagCaptured : Inherits UiHappening
    Public Sub New(flag As VictoryFlagView, previousColor As Color, ground As TerrainKind)
        ' Flag is stored as passed in. PreviousColor holds the color of the owner it had
        ' before.
        MyBase.New(0) : Me.Flag = flag : Me.PreviousColor = previousColor : Me.Ground = ground
    End Sub
    Public ReadOnly Flag As VictoryFlagView
    Public ReadOnly PreviousColor As Color
    Public ReadOnly Ground As TerrainKind
End Class

''' <summary>What the player sees changed: the new full sight snapshot.</summary>
Public NotInheritable Class UiReconChanged : Inherits UiHappening
    Public Sub New(snapshot As PlayerView)
        MyBase.New(0) : Me._Snapshot = snapshot
    End Sub
    ''' <summary>
    ''' Friend, so code outside this assembly can receive the message but cannot read the
    ''' snapshot.
    ''' </summary>
    Friend ReadOnly Property Snapshot As PlayerView
End Class

''' <summary>A unit stepping to the next hex as it moves, so it travels hex by hex.</summary>
Public NotInheritable Class UiMoveStep : Inherits UiHappening
    Public Sub New(unitId As Integer, fromHex As Point, toHex As Point, Optional crushedForest As Boolean = False, Optional collapsedBridge As Boolean = False)
        ' Both flags default to False, so a plain step marks neither a crushed forest nor a
        ' collapsed bridge.
        MyBase.New(unitId) : Me.CrushedForest = crushedForest : Me.CollapsedBridge = collapsedBridge : Me.FromHex = fromHex : Me.ToHex = toHex
    End Sub
    Public ReadOnly Property FromHex As Point
    Public ReadOnly Property ToHex As Point

    ' Whether this step crushed a forest.
    Public ReadOnly Property CrushedForest As Boolean

    ' Whether this step crossed a collapsing bridge.
    Public ReadOnly Property CollapsedBridge As Boolean

End Class

''' <summary>A unit fires: the shooters, the target hex and who returned the fire.</summary>
Public NotInheritable Class UiUnitFiring : Inherits UiHappening
    Public Sub New(unitId As Integer, fromHex As Point, toHex As Point, firingIndividualIds As IEnumerable(Of Integer), responders As IReadOnlyDictionary(Of Integer, IReadOnlyList(Of Integer)), Optional isIntercept As Boolean = False, Optional outgoingBoulder As Boolean = False, Optional returningBoulder As Boolean = False)
        ' The shooter ids are copied into a new list, so the given sequence is read once and
        ' later changes to it are not seen.
        MyBase.New(unitId) : Me.FromHex = fromHex : Me.ToHex = toHex : Me.IsIntercept = isIntercept : Me.OutgoingBoulder = outgoingBoulder : Me.ReturningBoulder = returningBoulder : Me.FiringIndividualIds = (New List(Of Integer)(firingIndividualIds)).AsReadOnly()
        Dim resolved = New Dictionary(Of Integer, IReadOnlyList(Of Integer))()
        ' Each responder's id list is copied as well, and the map is then wrapped read-only,
        ' so neither keys nor lists change after construction. A null responders argument
        ' throws when the loop starts.
        For Each pair In responders
            resolved.Add(pair.Key, (New List(Of Integer)(pair.Value)).AsReadOnly())
        Next
        Me._Responders = New System.Collections.ObjectModel.ReadOnlyDictionary(Of Integer, IReadOnlyList(Of Integer))(resolved)
    End Sub

    Public ReadOnly Property FromHex As Point
    Public ReadOnly Property ToHex As Point

    ' This round's shooters, in shooting order.
    Public ReadOnly Property FiringIndividualIds As IReadOnlyList(Of Integer)

    Public ReadOnly Property IsIntercept As Boolean

    ' Who returned the fire: each responding unit with its individual ids.
    Public ReadOnly Property Responders As IReadOnlyDictionary(Of Integer, IReadOnlyList(Of Integer))

    ' Whether boulders fly out with the shots and back with the return fire.
    Public ReadOnly OutgoingBoulder As Boolean
    Public ReadOnly ReturningBoulder As Boolean

End Class


''' <summary>Individuals of one unit lost on a hex.</summary>
Public NotInheritable Class UiIndividualsLost : Inherits UiHappening
    Public Sub New(unitId As Integer, hex As Point, individualIds As IEnumerable(Of Integer))
        ' Copied like the firing ids, so the caller may reuse its collection afterwards.
        MyBase.New(unitId) : Me.Hex = hex : Me._IndividualIds = (New List(Of Integer)(individualIds)).AsReadOnly()
    End Sub
    Public ReadOnly Property Hex As Point
    Public ReadOnly Property IndividualIds As IReadOnlyList(Of Integer)
End Class
