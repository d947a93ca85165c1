' Builds game data for a starter scenario by turning the text rows of coast into a hex map, adding
' victory flags and start points, and passing them all to FirstScenarioClass.CreateEncounter. The
' hippoOpponents flag, fixed at construction, changes the second base's name and one of its flag
' arguments, and adds a third point to infantryPositions. Once the encounter exists, each
' player's recon is told to remember the surveyed map.
Imports System.Drawing
Imports LORDETRA.Terrain
Imports LORDETRA.Core
Public NotInheritable Class SimpleStartScenarioClass
    Inherits LORDETRA.OperationalCity.BaseScenarioClass

    ''' <summary>
    ''' Set only in the constructor and read by CreateGameData; it is False unless the caller passes
    ''' True.
    ''' </summary>
    Private ReadOnly hippoOpponents As Boolean

    'Initial survey data:
    Private Shared ReadOnly coast() As String = {
            "~~~~~~~~~~~~~~~~~~~~",
            "~~~~~~~...~~..~~~~~~",
            "~~~~............~~~~",
            "~~~...**....**...~~~",
            "~~...***....***...~~",
            "~~......++........~~",
            "~.......++.....**..~",
            "~...**........**...~",
            "~...**.....++......~",
            "~~......*..++.....~~",
            "~~.....**....**...~~",
            "~.....***....***...~"}

    Public Sub New(Optional hippoOpponents As Boolean = False)
        Me.hippoOpponents = hippoOpponents
    End Sub

    Public Overrides Function CreateGameData() As GameDataClass
        ' Width comes from the first row and height from the row count, here 20 by 12, so every
        ' row must be at least as long as the first or coast(y)(x) goes out of range.
        Dim map = New HexMapData(20261120, New Point(4, 7), coast(0).Length, coast.Length)
        For y = 0 To map.Height - 1
            For x = 0 To map.Width - 1
                Select Case coast(y)(x)
                    ' Cells marked '~' get no call and keep whatever terrain the new map starts
                    ' with.
                    Case "~"c
                    Case "*"c
                        map.SetScenarioTerrain(x, y, TerrainKind.Forest)
                    Case Else
                        map.SetScenarioTerrain(x, y, TerrainKind.Plains)
                End Select
                ' A '+' cell has already taken Case Else as bare ground, and here it is also
                ' raised to elevation 1.
                If coast(y)(x) = "+"c Then
                    map.SetScenarioElevation(x, y, 1)
                End If
            Next
        Next
        ' Called after the loops, once every cell's terrain and elevation are set.
        map.SetDefaultSlopes()
        Dim flags = {
            New VictoryFlagClass(1, 7, 1, FlagSite.SupplyBase, VillageIdentity.Unnamed, "City Guard Base"),
            New VictoryFlagClass(18, 7, If(hippoOpponents, 3, 2), FlagSite.SupplyBase, VillageIdentity.Unnamed, If(hippoOpponents, "Hippo Riders Base", "Wild Pack Base")),
            New VictoryFlagClass(6, 5, 0, FlagSite.Village, VillageIdentity.Kanaki, Nothing),
            New VictoryFlagClass(10, 8, 0, FlagSite.Village, VillageIdentity.Palmville, Nothing),
            New VictoryFlagClass(13, 5, 0, FlagSite.Village, VillageIdentity.Pigtown, Nothing),
            New VictoryFlagClass(9, 3, 0, False),
            New VictoryFlagClass(6, 9, 0, False),
            New VictoryFlagClass(13, 9, 0, False)}
        ' With hippoOpponents, infantryPositions gets a third point at (3, 5); otherwise it has two.
        Dim infantryPositions = If(hippoOpponents, {New Point(3, 6), New Point(3, 8), New Point(3, 5)}, {New Point(3, 6), New Point(3, 8)})
        Dim dogPositions = {New Point(16, 6), New Point(16, 8)}
        Dim game = FirstScenarioClass.CreateEncounter(map, infantryPositions, dogPositions, Nothing, New Point(17, 7), 100, flags, True, Nothing, 7, hippoOpponents)
        ' This loop must follow CreateEncounter, since the players exist only in its result.
        For Each player In game.Players
            game.GetRecon(player.Id).RememberSurveyedMap
        Next
        Return game
    End Function

End Class
