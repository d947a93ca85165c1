' Shows one campaign story window for a given level and stage on a screen with a fixed dark
' background, creating and attaching the window in the constructor. PrepareFrame passes the focus
' flag to the window's Advance and returns its result, while HandleKey lets Escape leave the
' story.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports LORDETRA.Core

''' <summary>
''' Standard LORDETRA screen wrapper for campaign stories.
''' </summary>
Friend NotInheritable Class CampaignStoryScreen
    Inherits ScreenClass

    Private ReadOnly scene As CampaignStoryWindow
    Private ReadOnly ui As OperationalCityUserInterfaceEngine
    Private ReadOnly returnScreen As ScreenClass
    Public ReadOnly IsDebrief As Boolean

    Public Sub New(
        ByVal ui As OperationalCityUserInterfaceEngine,
        ByVal level As Integer,
        ByVal stage As CampaignStoryStage,
        Optional ByVal firstTurn As ScreenClass = Nothing,
        Optional ByVal returnScreen As ScreenClass = Nothing)
        MyBase.New(Color.FromArgb(21, 37, 46))

        Me.ui = ui
        Me.returnScreen = returnScreen
        ' Exposed so callers can tell a debrief screen from a briefing without holding the stage
        ' value.
        IsDebrief = (stage = CampaignStoryStage.Debrief)
        scene = New CampaignStoryWindow(ui, level, stage, firstTurn, returnScreen)
        AddWindow(scene)
    End Sub

    Protected Overrides Sub HandleKey(ByVal input As InputEvent)
        ' Repeats are ignored so holding Escape sends one request rather than many.
        If input.Kind = InputEventKind.KeyPressed AndAlso
                input.Key = InputKey.Escape AndAlso
                Not input.IsRepeat Then
            ' With no return screen given, Escape falls back to the main menu.
            If returnScreen Is Nothing Then
                ui.RequestMainMenu()
            Else
                ui.RequestScreen(returnScreen)
            End If
        End If
    End Sub

    Public Function PrepareFrame(ByVal focused As Boolean) As Boolean
        Return scene.Advance(focused)
    End Function
End Class
