' Wraps the city status strip as a drawable sub-part: it keeps the camera, frame-rate meter and
' two fixed flags from construction, and on each draw hands them with the current mode label and
' tile-art flag to a single CityStatusView.
Imports System.Drawing
Imports LORDETRA.Core

''' <summary>The city status strip.</summary>
Friend Class StatusSubPartClass
    Inherits SubPartClass

    Private ReadOnly view As CityStatusView = New CityStatusView,
        camera As CameraController,
        frameRate As FrameRateMeter,
        showModeSwitch As Boolean,
        canRebuild As Boolean

    Public Property ModeLabel As String

    Public Property TileArtSaved As Boolean

    Public Sub New(camera As CameraController, frameRate As FrameRateMeter, showModeSwitch As Boolean, canRebuild As Boolean)
        MyBase.New(False)
        Me.camera = camera
        Me.frameRate = frameRate
        Me.showModeSwitch = showModeSwitch
        Me.canRebuild = canRebuild
    End Sub

    Public Overrides Sub BuildDrawCommands(batch As DrawingBatch, outputBounds As Rectangle)
        ' outputBounds is not passed on; the camera's layout is passed instead.
        view.Draw(batch, camera.Layout, camera.PanSpeed, ModeLabel, showModeSwitch, canRebuild, TileArtSaved, frameRate)
    End Sub
End Class
