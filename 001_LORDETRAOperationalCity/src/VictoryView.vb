' Describes victory flags and the end-of-mission result for display. A flag's site decides its
' label, caption and worth. A supply base counts 3 and is labelled with its base name. A village
' counts 1 and is labelled with its village name. A field flag counts 1 and has no label unless a
' named village is passed. VictoryView then carries the winner, whether flags decided the win, and
' the survivors.
Imports System.Drawing

''' <summary>How decisive a captured flag's site is.</summary>
Public Enum FlagSite
    Field
    SupplyBase
    Village
End Enum

''' <summary>Which village a flag holds, for the captured-village message.</summary>
Public Enum VillageIdentity
    Unnamed
    Kanaki
    Pigtown
    Palmville
    Desadora
    Esmeralda
    Popovs
End Enum

''' <summary>A victory flag for the player: its hex and the regime and player that
''' currently own it.</summary>
Public NotInheritable Class VictoryFlagView

    ''' <summary>
    ''' Shorthand for the full constructor. It yields only a base or a field flag, never a
    ''' village, and leaves village, base name and faction at their defaults.
    ''' </summary>
    Public Sub New(position As Point, regimeId As Integer, regimeName As String,
                   playerId As Integer, color As Color,
                   Optional isBase As Boolean = False,
                   Optional recruits As IReadOnlyList(Of BaseRecruit) = Nothing)
        Me.New(position, regimeId, regimeName, playerId, color,
               If(isBase, FlagSite.SupplyBase, FlagSite.Field), recruits)
    End Sub

    ''' <summary>
    ''' The label test looks only at SupplyBase, so any other site takes the village name when
    ''' one is given. A Field flag with a named village is labelled too.
    ''' </summary>
    Public Sub New(position As Point, regimeId As Integer, regimeName As String,
           playerId As Integer, color As Color, site As FlagSite,
           Optional recruits As IReadOnlyList(Of BaseRecruit) = Nothing,
           Optional village As VillageIdentity = VillageIdentity.Unnamed,
           Optional baseName As String = Nothing,
           Optional factionId As Integer? = Nothing)
        ' A base shows its own name (or "Supply Base"), a named village its name.
        Me.MapLabel = If(site = FlagSite.SupplyBase,
                         If(String.IsNullOrWhiteSpace(baseName), "Supply Base", baseName),
                         If(village <> VillageIdentity.Unnamed, village.ToString(), Nothing))
        ' A missing recruits list becomes an empty array, so Recruits is never Nothing.
        Me.Village = village : Me.Site = site : Me.Recruits = If(recruits, Array.Empty(Of BaseRecruit)()) : Me.Position = position
        ' FactionId falls back to the regime id when no faction is given. Example: regime 2
        ' with no faction has FactionId 2.
        Me.RegimeId = regimeId : Me.FactionId = If(factionId, regimeId) : Me.RegimeName = regimeName
        Me.PlayerId = playerId : Me.Color = color
    End Sub
    Public ReadOnly Property Village As VillageIdentity
    Public ReadOnly Property MapLabel As String
    Public ReadOnly Property Recruits As IReadOnlyList(Of BaseRecruit)
    Public ReadOnly Property Site As FlagSite

    Public ReadOnly Property IsBase As Boolean
        Get
            Return Site = FlagSite.SupplyBase
        End Get
    End Property

    ''' <summary>
    ''' True for bases and villages, False only for field flags.
    ''' </summary>
    Public ReadOnly Property HasBuilding As Boolean
        Get
            Return Site <> FlagSite.Field
        End Get
    End Property

    Public ReadOnly Property Caption As String
        Get
            Select Case Site
                Case FlagSite.SupplyBase : Return "Base (3 flags)"
                ' An unnamed village reads "Wooden village (1 flag)". A named one uses the
                ' enum name, e.g. "Pigtown (1 flag)".
                Case FlagSite.Village : Return $"{If(Village = VillageIdentity.Unnamed, "Wooden village", Village.ToString())} (1 flag)"
                Case Else : Return "Victory flag"
            End Select
        End Get
    End Property

    ' A BASE is worth 3 flags, everything else 1.
    Public ReadOnly Property Value As Integer
        Get
            ' Only IsBase decides this, so a village counts 1, the same as a field flag.
            Return If(IsBase, 3, 1)
        End Get
    End Property
    Public ReadOnly Property Position As Point
    Public ReadOnly Property RegimeId As Integer
    Public ReadOnly Property FactionId As Integer
    Public ReadOnly Property RegimeName As String
    Public ReadOnly Property PlayerId As Integer
    Public ReadOnly Property Color As Color
End Class

''' <summary>The mission's victory screen: the winner and the surviving
''' individuals.</summary>
Public NotInheritable Class VictoryView
    Public Sub New(winnerName As String, color As Color, wonByFlags As Boolean,
           survivors As List(Of PlayerIndividualView), Optional flagsHeld As Integer = 0)
        ' AsReadOnly wraps the given list without copying it, so later changes to that list
        ' show through Survivors. FlagsHeld defaults to 0.
        Me.WinnerName = winnerName : Me.Color = color : Me.FlagsHeld = flagsHeld : Me.WonByFlags = wonByFlags : Me.Survivors = survivors.AsReadOnly()
    End Sub

    Public ReadOnly Property WinnerName As String
    Public ReadOnly Property Color As Color
    ' The flags the winner held.
    Public ReadOnly Property FlagsHeld As Integer
    ' Whether the win came from holding flags.
    Public ReadOnly Property WonByFlags As Boolean
    Public ReadOnly Property Survivors As IReadOnlyList(Of PlayerIndividualView)
End Class
