' Chooses the scenario from command-line arguments and builds a test scenario over a small relief.
' The relief has forest clusters and height cones on plains, plus a plateau whose high edges get
' their slopes set separately. Two groups of units are placed around the plateau. The test variant
' can also start with every player's recon already holding the surveyed map.
Imports System.Drawing

''' <summary>
''' Erzeugt ein Spiel.
''' </summary>
Public MustInherit Class BaseScenarioClass

    ''' <summary>Erzeugt das Ausgangsspiel.</summary>
    Public MustOverride Function CreateGameData() As GameDataClass

    ''' <summary>
    ''' Das Szenario entsprechend den Aufrufparametern.
    ''' </summary>
    Public Shared Function FromArguments(arguments As String()) As BaseScenarioClass
        ' Arguments must match exactly. The explored variant is checked first, then the plain test
        ' flag; anything else gives the regular scenario.
        If 0 <= Array.IndexOf(arguments, "--elevation-test-explored") Then
            Return New ElevationTestScenarioClass(True)
        End If

        If 0 <= Array.IndexOf(arguments, "--elevation-test") Then Return New ElevationTestScenarioClass(False)

        Return New FirstScenarioClass
    End Function

End Class

Public NotInheritable Class ElevationTestScenarioClass
    Inherits BaseScenarioClass

    ''' <summary>
    ''' When set, each player starts out remembering the surveyed map.
    ''' </summary>
    Private ReadOnly surveyed As Boolean

    Public Sub New(Optional surveyed As Boolean = False)
        Me.surveyed = surveyed
    End Sub

    Public Overrides Function CreateGameData() As GameDataClass
        Dim map As New HexMapData(20261120, New Point(25, 25), False)
        ' Every hex in rows 10–40 and columns 3–42 gets terrain and a height. Only forest or
        ' plains are used, so no rivers, roads or water appear.
        For row = 10 To 40
            For column = 3 To 42
                Dim cell As New Point(column, row)
                map.SetScenarioTerrain(column, row, If(IsWoodland(cell),
                                                       Terrain.TerrainKind.Forest,
                                                       Terrain.TerrainKind.Plains))
                map.SetScenarioElevation(column, row, TestHeight(cell))
            Next
        Next

        ' Default slopes are set first, so the escarpment's edges are set after them.
        map.SetDefaultSlopes()
        CutPlateauEscarpment(map)
        Dim attacker1 As Point() = New Point() {New Point(24, 24), New Point(25, 27), New Point(14, 24)}
        Dim attacker2 As Point() = New Point() {
            New Point(25, 22),
            New Point(26, 23),
            New Point(26, 25),
            New Point(29, 28),
            New Point(30, 26),
            New Point(30, 27)
            }

        Dim game As GameDataClass =
            FirstScenarioClass.CreateEncounter(map,
                                               attacker1,
                                               attacker2,
                                               New Point(22, 25),
                                               New Point(28, 24),
                                               100,
                                               Nothing,
                                               False,
                                               Nothing,
                                               Nothing,
                                               False)

        ' Runs after CreateEncounter, once the players exist.
        If surveyed Then
            For Each player As PlayerClass In game.Players
                game.GetRecon(player.Id).RememberSurveyedMap()
            Next
        End If

        Return game
    End Function

    ''' <summary>
    ''' Height is the highest of several cones that drop one level every two hexes. A cell at column
    ''' 13 on row 24 sits on the crest point and gets 4; a cell three hexes from it gets 4 − 1 = 3.
    ''' Clamping the column stretches the crest along row 24 and the plateau along row 25.
    ''' </summary>
    Private Shared Function TestHeight(cell As Point) As Integer
        Dim crest As New Point(Math.Max(12, Math.Min(14, cell.X)), 24)
        Dim mount As New Point(Math.Max(22, Math.Min(27, cell.X)), 25)
        Dim northCoast As Integer = Math.Max(Math.Max(Math.Max(0,
                                                               4 - Distance(cell, crest) \ 2),
                                                      3 - Distance(cell, New Point(11, 21)) \ 2),
                                             2 - Distance(cell, New Point(16, 28)) \ 2)
        Dim plateau As Integer = Math.Max(0, 3 - Distance(cell, mount) \ 2)
        Return Math.Max(northCoast, plateau)
    End Function

    ''' <summary>
    ''' Works within rows 24–28 and columns 23–30. Hexes at height 2 on row 28, and hexes at height
    ''' 3 from column 27 on, get SetScenarioSlope with False toward each neighbor one level lower
    ''' that lies on the same or a later row.
    ''' </summary>
    Private Shared Sub CutPlateauEscarpment(map As HexMapData)
        For row = 24 To 28
            For column = 23 To 30
                Dim cell As New Point(column, row)
                Dim elevation As Integer = map.GroundElevationAt(column, row)
                If elevation = 2 AndAlso row = 28 OrElse elevation = 3 AndAlso 27 <= column Then
                    For Each neighbor As Point In Neighbors(cell)
                        If row <= neighbor.Y AndAlso
                           map.GroundElevationAt(neighbor.X, neighbor.Y) = elevation - 1 Then

                            map.SetScenarioSlope(cell, neighbor, False)
                        End If
                    Next
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Four single hexes, plus four clusters that each consist of a center hex and every hex at
    ''' distance 1 from it.
    ''' </summary>
    Private Shared Function IsWoodland(cell As Point) As Boolean
        Return cell = New Point(10, 22) OrElse
               cell = New Point(10, 23) OrElse
               cell = New Point(16, 28) OrElse
               cell = New Point(17, 28) OrElse
               Distance(cell, New Point(20, 25)) <= 1 OrElse
               Distance(cell, New Point(30, 22)) <= 1 OrElse
               Distance(cell, New Point(23, 31)) <= 1 OrElse
               Distance(cell, New Point(19, 18)) <= 1
    End Function

End Class
