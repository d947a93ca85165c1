' Places each side's opening units on its deployment hexes. DeploymentSlots gives a home's
' provisional slot list, which CreateGameData uses as backbone for land growth. Deploy creates one
' unit per entry of a faction's fixed composition, on the slot of the same index.
Imports System.Drawing

Partial Public NotInheritable Class ProceduralScenarioClass
    Inherits BaseScenarioClass

#Region "Deployment"

    Private Function DeploymentSlots(home As Point) As Point()
        Dim neighbors = HexRulesClass.Neighbors(home)
        ' Maps under 96 hexes get six slots built from two neighbours. Larger maps use the
        ' home and all six neighbours, seven slots.
        If settings.MapSize.Width * settings.MapSize.Height < 96 Then Return {home, neighbors(3),
                neighbors(2), neighbors(3), neighbors(2), neighbors(3)}
        Return {home}.Concat(neighbors).ToArray()
    End Function

    Private Sub Deploy(regime As RegimeClass, slots As Point(), types As Dictionary(Of Integer, IndividualTypeClass),
                       units As List(Of UnitClass), ByRef nextMember As Integer)
        Dim composition As Integer()
        Dim officers As Integer()
        Dim names As String()
        Dim spriteBase As Integer
        Select Case regime.FactionId
            Case GameFaction.CityGuard
                composition = {1, 1, 1, 1, 1, 3}
                officers = {3, 3, 3, 3, 3, 1}
                names = {"Max", "Bob", "Karim"}
                spriteBase = 4
            Case GameFaction.WildPack
                composition = {2, 2, 2, 4, 5}
                officers = {5, 5, 5, 2, 1}
                names = {"Tarzan", "Brutus", "Cronos"}
                spriteBase = 7
            Case GameFaction.ClockworkUnion
                composition = {8, 9, 8, 10}
                officers = {3, 1, 3, 1}
                names = {
                    "Foreman Nine",
                    "Miss Hertz"
                }
                spriteBase = 20
            Case GameFaction.HippoRiders
                composition = {6, 6, 7}
                officers = {2, 2, 1}
                names = {"Char", "Lizi"}
                spriteBase = 13
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(regime))
        End Select
        ' Compositions have at most six entries, matching the six shore slots.
        For i = 0 To composition.Length - 1
            Dim unitType = types(composition(i))
            ' Units are numbered within their type, so School's five type-1 units become 1 to
            ' 5 and its type-3 unit becomes 1.
            Dim sameClass = composition.Take(i + 1).Count(Function(id) id = unitType.Id)
            ' Named officers go to the first units. The sprite index adds the faction's base
            ' to the unit's position, and nextMember carries over between calls.
            units.Add(FirstScenarioClass.CreateUnit(units.Count + 1, $"{unitType.Name} {sameClass}", regime.Id, unitType, slots(i),
                          officers(i), nextMember, If(i < names.Length, names(i), Nothing), 76 + spriteBase + i))
        Next
    End Sub

#End Region
End Class
