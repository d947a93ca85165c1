' Builds a small 10×6 plain map for the guard campaign opening, with three forest tiles, a guard
' base and two village flags held by the Wild Pack. Units come from FirstScenarioClass's shared
' type table and CreateUnit, with one id counter passed through every call. The three dogs are
' given campaign duties, and every player starts with the whole surveyed map remembered.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports LORDETRA.Core
Imports LORDETRA.Terrain

Friend NotInheritable Class GuardCampaignOpeningScenario
  Inherits BaseScenarioClass

  Public Overrides Function CreateGameData() As GameDataClass
    Dim guardVillage As New Point(1, 3)
    Dim dogDenPoint As New Point(7, 1)
    Dim nextDog As New Point(8, 4)

    ' Uses the same seed as FirstScenarioClass.MapSeed.
    Dim mapData As New HexMapData(20261120, guardVillage, 10, 6)
    ' Every tile is set to plain first, so only the listed forest tiles differ. SetDefaultSlopes
    ' is called after all terrain is set.
    For y = 0 To mapData.Height - 1 Step +1
      For x = 0 To mapData.Width - 1 Step +1
        mapData.SetScenarioTerrain(x, y, TerrainKind.Plains)
      Next
    Next
    Dim forest() = {
      New Point(4, 1), New Point(5, 1), New Point(5, 4)
    }
    For Each terrainPoint In forest
      mapData.SetScenarioTerrain(terrainPoint.X, terrainPoint.Y, TerrainKind.Forest)
    Next
    mapData.SetDefaultSlopes()

    Dim players() As PlayerClass = {
      New PlayerClass(1, "Guard Nation"),
      New PlayerClass(2, "Wild Pack", True)
    }
    Dim regimes() As RegimeClass = {
      New RegimeClass(1, "Guard Nation", 1,
                      Color.SkyBlue, Nothing),
      New RegimeClass(2, "Wild Pack", 2, Color.LightSalmon,
                      Nothing)
    }

    Dim flags() As VictoryFlagClass = {
      New VictoryFlagClass(guardVillage.X, guardVillage.Y, 1, FlagSite.Village,
                           CType(0, VillageIdentity), "Guard Nation Base"),
      New VictoryFlagClass(dogDenPoint.X, dogDenPoint.Y, 2, FlagSite.Village,
                           VillageIdentity.Kanaki, Nothing),
      New VictoryFlagClass(nextDog.X, nextDog.Y, 2, FlagSite.Village,
                           VillageIdentity.Palmville, Nothing)
    }

    Dim unitTypes = FirstScenarioClass.CreateStandardUnitTypes(100)
    Dim infantryType = unitTypes(FirstScenarioClass.InfantryType)
    Dim dogType = unitTypes(FirstScenarioClass.DogType)
    Dim nextIndividualId = 1
    ' Unit ids 1, 2, 4, 5 and 6. The dogs have 4 members each and no leader; the guards have named
    ' leaders with portraits 80 and 81.
    Dim units() As UnitClass = {
      FirstScenarioClass.CreateUnit(1, "Infantry 1", 1, infantryType, guardVillage, 3,
                                    nextIndividualId, "Max", 80),
      FirstScenarioClass.CreateUnit(2, "Infantry 2", 1, infantryType,
                                    New Point(2, 2), 3, nextIndividualId, "Bob",
                                    81),
      FirstScenarioClass.CreateUnit(4, "Lizardous dog 1", 2, dogType, dogDenPoint, 4,
                                    nextIndividualId, Nothing, 0),
      FirstScenarioClass.CreateUnit(5, "Lizardous dog 2", 2, dogType, nextDog, 4,
                                    nextIndividualId, Nothing, 0),
      FirstScenarioClass.CreateUnit(6, "Lizardous dog 3", 2, dogType, New Point(7, 3), 4,
                                    nextIndividualId, Nothing, 0)
    }

    ' Indexes 2–4 are the three dogs in the array above, so reordering the units changes which dog
    ' gets which duty.
    units(2).Duty = New CampaignDuty(dogDenPoint, 2, "Grrr... our den!", "Ruff! Ruff!", Nothing, False, 0, Nothing)
    units(3).Duty = New CampaignDuty(nextDog, 2, "Hrrr... stay back.", "ARROOO!", Nothing, False, 0, Nothing)
    units(4).Duty = New CampaignDuty(New Point(7, 3), 2, "Sniff, sniff...", "Yip! Over here!",
                                     New Point(6, 2), False, 0, Nothing)

    Dim data = New GameDataClass(mapData, players, regimes, unitTypes.Values, units,
                                 1, flags, Nothing, True, DayPhase.Dawn)
    ' Every player starts with the surveyed map remembered, unlike FirstScenario's distance-based
    ' reveal.
    For Each pl In players
      data.GetRecon(pl.Id).RememberSurveyedMap()
    Next
    Return data
  End Function

End Class
