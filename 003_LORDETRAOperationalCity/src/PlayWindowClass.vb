' Hosts the in-game layout: map, gameplay panel, unit roster, status strip and a row of eight
' command buttons. Each button's sub-part id maps to a PlayControl, and a click is forwarded to
' the activate callback, so the window holds no game logic. UpdateControls sets enabled states
' from flags the caller computes, and LayoutSubParts takes every rectangle from the camera's
' RenderLayout. While CombatPanel is set, the combat report replaces the gameplay panel, and the
' roster and buttons are not drawn.
Imports System.Drawing
Imports LORDETRA.Core

Friend NotInheritable Class PlayWindowClass : Inherits WindowClass
    Private ReadOnly camera As CameraController, frameRate As FrameRateMeter, activate As Action(Of PlayControl)
    Private ReadOnly buttons As New Dictionary(Of Integer, PlayControl), inspectButton As New ButtonSubPartClass("Inspect"), commandButton As New ButtonSubPartClass("Move/Attack"), nextUnitButton As New ButtonSubPartClass("Next unit")
    Private ReadOnly endTurnButton As New ButtonSubPartClass("End turn"), rulesButton As New ButtonSubPartClass("Rules")
    Private ReadOnly recruitButton As New ButtonSubPartClass("Recruit"), cargoButton As New ButtonSubPartClass("Load"), menuButton As New ButtonSubPartClass("Main menu")
    Public CombatPanel As CombatReportWindow
    Public ReadOnly MapPart As MapSubPartClass, GameplayPart As New GameplayPanelPart, RosterPart As New UnitRosterPart, StatusPart As StatusSubPartClass
    Public Overrides Sub BuildDrawCommands(batch As DrawingBatch)
        ' Each remaining part draws under a clip of its own bounds; the combat report is laid
        ' out into the gameplay area on every draw, so it follows resizes.
        If CombatPanel Is Nothing Then MyBase.BuildDrawCommands(batch) : Return
        batch.PushClip(MapPart.Bounds) : MapPart.BuildDrawCommands(batch, MapPart.Bounds) : batch.PopClip()
        CombatPanel.Layout(GameplayPart.Bounds) : batch.PushClip(GameplayPart.Bounds) : CombatPanel.BuildDrawCommands(batch) : batch.PopClip()
        batch.PushClip(StatusPart.Bounds) : StatusPart.BuildDrawCommands(batch, StatusPart.Bounds) : batch.PopClip()
    End Sub
    Public Sub New(data As PlayerView, camera As CameraController, frameRate As FrameRateMeter, showModeSwitch As Boolean, canRebuild As Boolean, hexClicked As Action(Of Point?, Integer), hexTargeted As Action(Of Point), activate As Action(Of PlayControl), animationFrameCount As Func(Of Integer, Integer, Integer), spriteHitTest As Func(Of Integer, Size, Point, Boolean))
        ' MapPart gets the click, target and sprite callbacks, while StatusPart shares the
        ' camera and frame-rate meter.
        Me.camera = camera : Me.frameRate = frameRate : Me.activate = activate : MapPart = New MapSubPartClass(data, camera, hexClicked, hexTargeted, animationFrameCount, spriteHitTest) : StatusPart = New StatusSubPartClass(camera, frameRate, showModeSwitch, canRebuild)
        AddSubPart(MapPart) : AddSubPart(GameplayPart) : AddSubPart(RosterPart) : AddSubPart(StatusPart) : AddControl(inspectButton, PlayControl.Inspect) : AddControl(commandButton, PlayControl.MoveOrAttack) : AddControl(nextUnitButton, PlayControl.NextUnit)
        AddControl(endTurnButton, PlayControl.EndTurn) : AddControl(rulesButton, PlayControl.Rules) : AddControl(recruitButton, PlayControl.Recruit) : AddControl(cargoButton, PlayControl.Cargo) : AddControl(menuButton, PlayControl.MainMenu)
    End Sub
    Private Sub AddControl(button As ButtonSubPartClass, control As PlayControl)
        ' AddSubPart's return value is the id later passed to OnButtonActivated;
        ' Dictionary.Add throws if the same id is added twice.
        buttons.Add(AddSubPart(button), control)
    End Sub
    Protected Overrides Sub OnButtonActivated(id As Integer)
        Dim control As PlayControl
        ' Ids of the map, panels and other parts are not in the dictionary and are ignored.
        If buttons.TryGetValue(id, control) Then activate(control)
    End Sub
    Public Sub UpdateControls(canInspect As Boolean, canCommand As Boolean, canNextUnit As Boolean, canEndTurn As Boolean, canRecruit As Boolean, selectedTruck As PlayerUnitView, choosingCargo As Boolean)
        ' Cargo is shown only while a truck is selected, and enabled only when ending the turn
        ' is allowed and the truck has at least 25 action points.
        cargoButton.Visible = selectedTruck IsNot Nothing : cargoButton.Enabled = canEndTurn AndAlso selectedTruck IsNot Nothing AndAlso selectedTruck.ActionPoints >= 25
        ' While cargo is being chosen the button cancels; otherwise it loads an empty truck
        ' and unloads a loaded one.
        cargoButton.Caption = If(choosingCargo, "Cancel", If(selectedTruck?.CargoName Is Nothing, "Load", "Unload")) : recruitButton.Enabled = canRecruit : inspectButton.Enabled = canInspect : commandButton.Enabled = canCommand
        ' Rules shares the end-turn flag; the main menu button is never disabled here.
        nextUnitButton.Enabled = canNextUnit : endTurnButton.Enabled = canEndTurn : rulesButton.Enabled = canEndTurn
    End Sub
    Protected Overrides Sub LayoutSubParts()
        ' A size change reported by the camera resets the frame-rate meter.
        If camera.Resize(Bounds.Size) Then frameRate.Reset()
        ' Without a layout, all parts keep their previous bounds.
        Dim layout = camera.Layout : If layout Is Nothing Then Return
        MapPart.Bounds = layout.Viewport : GameplayPart.Bounds = layout.GameplayViewport : GameplayPart.PanelScale = layout.GameplayScale : GameplayPart.RosterExtraHeight = layout.RosterExtraHeight : Dim scale = layout.GameplayScale
        ' The roster begins 449 design units from the left and 56 below the gameplay
        ' viewport's top, stretches to 12 units from the right edge, and grows in height with
        ' RosterExtraHeight.
        Dim rosterLeft = CInt(449 * scale) : RosterPart.Bounds = New Rectangle(rosterLeft, layout.GameplayViewport.Top + CInt(56 * scale), Bounds.Width - rosterLeft - CInt(12 * scale), CInt((85 + layout.RosterExtraHeight) * scale)) : RosterPart.PanelScale = scale : StatusPart.Bounds = layout.DiagnosticViewport
        ' Beside the meters the row starts 750 design units before the right edge; the eight
        ' widths total 684, plus seven 8-unit gaps gives 740, so the row ends 10 units short
        ' of the edge.
        Dim x = If(layout.ControlsBesideMeters, CInt(Bounds.Width / layout.GameplayScale) - 750, 12)
        ' x is passed ByRef and advanced by each width plus 8, so call order is on-screen
        ' order; the cargo button keeps its slot even when hidden.
        PlaceButton(inspectButton, x, 76, layout) : PlaceButton(commandButton, x, 112, layout) : PlaceButton(nextUnitButton, x, 96, layout)
        PlaceButton(recruitButton, x, 84, layout) : PlaceButton(endTurnButton, x, 84, layout) : PlaceButton(rulesButton, x, 70, layout) : PlaceButton(cargoButton, x, 62, layout) : PlaceButton(menuButton, x, 100, layout)
    End Sub
    Private Shared Sub PlaceButton(button As ButtonSubPartClass, ByRef x As Integer, width As Integer, layout As RenderLayout)
        ' Buttons sit on the top row beside the meters or below the roster, whose extra height
        ' pushes them down.
        Dim scale = layout.GameplayScale, y = If(layout.ControlsBesideMeters, 12, 233 + layout.RosterExtraHeight)
        button.Bounds = New Rectangle(CInt(x * scale), layout.GameplayViewport.Top + CInt(y * scale), CInt(width * scale), CInt(28 * scale))
        x += width + 8
    End Sub
End Class
