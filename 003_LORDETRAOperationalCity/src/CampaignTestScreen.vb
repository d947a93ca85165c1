' A mission picker for the test campaign. The outer screen sets a dark backdrop, hosts a single
' MissionWindow, and returns to the menu on Escape. The window creates one numbered button per
' entry in CampaignMissionNotes.Missions, plus play, victory-preview and back buttons. It keeps a
' 1-based selected mission number, and SelectMission refreshes the matching preview and map
' sketch. Layout and drawing share a 1000 by 630 design canvas, scaled uniformly and centred by
' Box. Scale and origin are set only in LayoutSubParts, so drawing depends on layout having run.
Imports System.Drawing
Imports LORDETRA.Core

''' <summary>The first playable campaign: a dedicated test line of jeu, deliberately
''' distinct from the embryonic procedural battles.  Its screen names its missions,
''' reports the power arrayed against the Guard, and presents the terrain read from
''' the production campaign map so that the developer can actually see the battlefields.</summary>
Friend NotInheritable Class CampaignTestScreen
    Inherits ScreenClass

    Private ReadOnly ui As OperationalCityUserInterfaceEngine
    Private ReadOnly menu As ScreenClass

    ''' <summary>
    ''' The screen passes itself as the browser, which the window hands on to the victory story
    ''' screen.
    ''' </summary>
    Friend Sub New(ui As OperationalCityUserInterfaceEngine, menu As ScreenClass)
        MyBase.New(Color.FromArgb(21, 37, 46))
        Me.ui = ui
        Me.menu = menu

        Me.AddWindow(New MissionWindow(ui, menu, Me))
    End Sub

    Protected Overrides Sub HandleKey(input As InputEvent)
        ' Ignoring repeats means that holding Escape issues one screen request rather than a
        ' stream of them.
        If input.Kind = InputEventKind.KeyPressed AndAlso input.Key = InputKey.Escape AndAlso Not input.IsRepeat Then
            ui.RequestScreen(menu)
        End If
    End Sub

    Private NotInheritable Class MissionWindow
        Inherits WindowClass

        ''' <summary>
        ''' Indexed by selected - 1 alongside forces, so each position must describe the same
        ''' mission as the entry at that position in CampaignMissionNotes.Missions.
        ''' </summary>
        Private Shared ReadOnly terrainNames As String() = {
            "Open plains / two occupied villages",
            "Woodland / a branching post road",
            "River valley / one road bridge",
            "Twin approaches / ridges and a switchyard",
            "Two islands / a sheltered sound",
            "Three islands / two sea channels",
            "River valley / two timber bridges",
            "Wooded valley / two battery ridges",
            "Island lagoon / two landing beaches",
            "River bridge / inlet / fortified capital"
        }

        Private Shared ReadOnly forces As String() = {
            "Two rifle squads face three dog packs.",
            "A mail truck joins the Guards. Condors cover the packs.",
            "Three rifle squads face Char and her heavy hippos.",
            "Riveters screen a Dynamo and a long-range Coil Gun.",
            "Landing craft and cutter face packs, an orca and a Monstrosaurus.",
            "Two landing craft face a forward garrison and an Arc Monitor.",
            "Dog packs and condors cover a bridge-breaking Monstrosaurus.",
            "Two powered Coil Guns overlook the village approaches.",
            "Two cutters escort your troops past Tusk Rams and heavy hippos.",
            "Five rifle squads face three Coil Guns and two Arc Monitors."
        }

        Private Shared ReadOnly paper As Color = Color.FromArgb(242, 230, 202)
        Private Shared ReadOnly ink As Color = Color.FromArgb(37, 55, 57)

        Private ReadOnly ui As OperationalCityUserInterfaceEngine
        Private ReadOnly menu As ScreenClass
        Private ReadOnly browser As ScreenClass
        Private ReadOnly levels As New List(Of ButtonSubPartClass)
        Private ReadOnly back As New ButtonSubPartClass("Main menu")
        Private ReadOnly play As New ButtonSubPartClass("Play mission")
        Private ReadOnly victory As New ButtonSubPartClass("Preview victory")
        ''' <summary>
        ''' A 1-based mission number; mission button index i corresponds to mission i + 1.
        ''' </summary>
        Private selected As Integer
        Private preview As ProceduralPreview
        Private sketch As ScenarioMapSketch
        Private scale As Single
        Private origin As Point

        Friend Sub New(ui As OperationalCityUserInterfaceEngine, menu As ScreenClass, browser As ScreenClass)
            Me.ui = ui
            Me.menu = menu
            Me.browser = browser

            For Each notes As CampaignMissionNotes In CampaignMissionNotes.Missions
                ' The count is read before the Add, so the first button reads "1.  " followed by
                ' the mission's name.
                Dim level As New ButtonSubPartClass(String.Format("{0}.  {1}", levels.Count + 1, notes.Name))
                levels.Add(level)
                Me.AddSubPart(level)
            Next

            Me.AddSubPart(play)
            Me.AddSubPart(victory)
            Me.AddSubPart(back)

            ' Selecting mission 1 here means preview and sketch are populated before the first
            ' draw reads them.
            SelectMission(1)
        End Sub

        Private Sub SelectMission(level As Integer)
            selected = level
            ' The preview and the sketch built from it are replaced together, so they always
            ' describe the same mission.
            preview = ui.PreviewCampaignMission(level)
            sketch = New ScenarioMapSketch(preview)
        End Sub

        Protected Overrides Sub OnButtonActivated(id As Integer)
            If id = back.Id Then
                ui.RequestScreen(menu)
            ElseIf id = play.Id Then
                ui.RequestCampaignLevel(selected)
            ElseIf id = victory.Id Then
                ' Opens the story screen at its Debrief stage for the selected mission, passing
                ' Nothing as the fourth argument.
                ui.RequestScreen(New CampaignStoryScreen(ui, selected, CampaignStoryStage.Debrief, Nothing, browser))
            Else
                ' Any other id is looked up among the mission buttons. An unknown id gives -1 and
                ' is ignored, and clicking the already selected mission skips rebuilding the
                ' preview.
                Dim index As Integer = levels.FindIndex(Function(button) button.Id = id)
                If index >= 0 AndAlso selected <> index + 1 Then
                    SelectMission(index + 1)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Maps design units to window pixels. For example, with scale 0.5 and origin (10, 0),
        ''' Box(30, 104, 274, 38) gives (25, 52, 137, 19). The Max calls keep each size at least one
        ''' pixel.
        ''' </summary>
        Private Function Box(x As Integer, y As Integer, w As Integer, h As Integer) As Rectangle
            Return New Rectangle(origin.X + CInt(x * scale), origin.Y + CInt(y * scale), Math.Max(1, CInt(w * scale)), Math.Max(1, CInt(h * scale)))
        End Function

        Protected Overrides Sub LayoutSubParts()
            ' The smaller ratio fits the whole canvas and the remainder is split evenly as
            ' margins. A 1200 by 630 window gives scale 1.0 and origin (100, 0).
            scale = Math.Min(Me.Bounds.Width / 1000.0F, Me.Bounds.Height / 630.0F)
            origin = New Point((Me.Bounds.Width - CInt(1000.0F * scale)) \ 2, (Me.Bounds.Height - CInt(630.0F * scale)) \ 2)

            For i As Integer = 0 To levels.Count - 1
                ' Rows are 44 units apart and 38 tall, leaving 6-unit gaps. Ten rows end at 538,
                ' above the bottom buttons at 558.
                levels(i).Bounds = Box(30, 104 + i * 44, 274, 38)
                levels(i).MaxFontSize = 18.0F * scale
            Next

            back.Bounds = Box(30, 558, 170, 48)
            victory.Bounds = Box(524, 558, 208, 48)
            play.Bounds = Box(748, 558, 222, 48)
            For Each button As ButtonSubPartClass In {back, victory, play}
                button.MaxFontSize = 20.0F * scale
            Next
        End Sub

        Private Sub Write(batch As DrawingBatch, value As String, x As Integer, y As Integer, size As Single, tint As Color, Optional font As String = "Segoe UI")
            ' Box is used with a 1 by 1 size only to obtain the scaled location. The font size
            ' scales too but never falls below 1.
            batch.DrawText(value, Box(x, y, 1, 1).Location, font, Math.Max(1.0F, scale * size), tint)
        End Sub

        Public Overrides Sub BuildDrawCommands(batch As DrawingBatch)
            Dim mission As CampaignMissionNotes = CampaignMissionNotes.Missions(selected - 1)

            Write(batch, "Test Campaign", 30, 19, 37.0F, paper, "Georgia")
            Write(batch, "AZURE ISLANDS", 31, 78, 14.0F, Color.Wheat)
            ' The gold marker uses the same 104 + (n - 1) * 44 row formula as the mission buttons,
            ' so it sits beside the selected one.
            batch.FillRectangle(Box(22, 104 + (selected - 1) * 44, 5, 38), Color.Gold)

            batch.FillRectangle(Box(327, 30, 643, 510), paper)
            Write(batch, String.Format("MISSION {0}   /   {1}", selected, mission.Difficulty.ToUpperInvariant()), 350, 46, 15.0F, ink)
            Write(batch, mission.Name, 348, 67, 33.0F, ink, "Georgia")
            Write(batch, mission.Brief1, 350, 115, 16.0F, ink)
            Write(batch, forces(selected - 1), 350, 143, 17.0F, ink)
            Write(batch, terrainNames(selected - 1), 350, 172, 17.0F, ink)
            Write(batch, String.Format("{0} x {1} hexes", preview.MapSize.Width, preview.MapSize.Height), 350, 201, 16.0F, ink)
            Write(batch, String.Format("{0} flag points to win", preview.FlagsToWin), 540, 201, 16.0F, ink)
            sketch.Draw(batch, Box(348, 237, 600, 238), scale)
            ' Legend markers are at least 4 pixels across. The True and False flags distinguish
            ' the base symbol from the village symbol, as the labels show.
            ScenarioMapSketch.DrawSite(batch, Box(358, 504, 1, 1).Location, Math.Max(4, CInt(12.0F * scale)), True)
            Write(batch, "Base", 371, 491, 16.0F, ink)
            ScenarioMapSketch.DrawSite(batch, Box(457, 504, 1, 1).Location, Math.Max(4, CInt(12.0F * scale)), False)
            Write(batch, "Village", 470, 491, 16.0F, ink)

            ' Side 1 and side 2 legend entries sit at x 606 and 772. Each is a 2-unit pole with a
            ' pennant in that side's colour.
            For side As Integer = 1 To 2
                Dim x As Integer = 606 + (side - 1) * 166
                batch.FillRectangle(Box(x, 497, 2, 16), ink)
                batch.FillRectangle(Box(x + 2, 497, 13, 8), ProceduralScenarioSettings.SideColor(side))
                Write(batch, If(side = 1, "Guard start", "Enemy start"), x + 22, 491, 16.0F, ink)
            Next

            MyBase.BuildDrawCommands(batch)
        End Sub
    End Class
End Class
