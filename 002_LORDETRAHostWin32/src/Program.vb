' The program's start. It builds the artwork, the graphics engine with the four render modes and
' the memory meter, the game engine with its user interface and player session, and the sound
' player when it can be made; opens the first mode's window and runs frames on a timer, obeying
' each FrameDecision until the game's quit screen or the window's close ends the program.
Imports System.Runtime.CompilerServices
Imports LORDETRA.OperationalCity

Public Module Program
    Private ReadOnly frameTimer As New Timer()
    Private graphics As GraphicsEngine
    Private setup As WindowsSetup
    Private ui As OperationalCityUserInterfaceEngine
    Private host As WindowsHostBase

    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Dim assets As New WindowsBitmapAssets()
        graphics = New GraphicsEngine({
            New RenderMode(WindowsRenderModeId.GdiPlusWinForms, "GDI+"),
            New RenderMode(WindowsRenderModeId.Direct2DWinForms, "Direct2D"),
            New RenderMode(WindowsRenderModeId.Direct2DDxgi, "Direct2D on DXGI"),
            New RenderMode(WindowsRenderModeId.Direct3D11, "Direct3D 11")},
            assets, New LORDETRA.Gfx.DXGI.WindowsMemoryMeter())
        setup = New WindowsSetup(graphics, assets)
        Dim sounds = CreateSounds()
        ui = New OperationalCityUserInterfaceEngine(graphics, New OperationalCityGameEngine().OpenPlayerSession(), sounds:=sounds)
        Dim failure = OpenMode(graphics.Modes(0))
        If failure IsNot Nothing Then
            Windows.Forms.MessageBox.Show(failure, OperationalCityUserInterfaceEngine.GameTitle)
            Return
        End If
        AddHandler frameTimer.Tick, AddressOf RunFrame
        RequestFrame(0)
        Application.Run()
        frameTimer.Stop()
        graphics.Dispose()
        TryCast(sounds, IDisposable)?.Dispose()
    End Sub

    ''' <summary>WPF's MediaPlayer is missing under Mono; the game then runs silent.</summary>
    Private Function CreateSounds() As SoundEffectsPlayer
        Try
            Return CreateWindowsSounds()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function CreateWindowsSounds() As SoundEffectsPlayer
        Return New WindowsSoundEffects()
    End Function

    ''' <summary>
    ''' Puts the mode on screen, in the current window when the setup lets it stay, and returns
    ''' why the mode could not start, or Nothing. A refused mode leaves the current one running.
    ''' </summary>
    Private Function OpenMode(mode As RenderMode) As String
        Dim reuse = host IsNot Nothing AndAlso setup.CanReuseHost(graphics.ActiveMode.Id, mode.Id)
        Dim nextHost = If(reuse, host, setup.CreateHost(mode.Id))
        Dim renderer As RendererBase
        Try
            renderer = setup.CreateRenderer(mode.Id, nextHost.Handle)
        Catch ex As Exception
            If Not reuse Then nextHost.Dispose()
            Return $"{mode.Label} cannot start here: {ex.Message}"
        End Try
        graphics.SelectRenderer(mode, renderer)
        If Not reuse Then
            Dim previous = host
            host = nextHost
            If previous IsNot Nothing Then host.Bounds = previous.Bounds
            AddHandler host.FrameWanted, AddressOf FrameWanted
            AddHandler host.FormClosed, AddressOf HostClosed
            host.Show()
            If previous IsNot Nothing Then
                RemoveHandler previous.FormClosed, AddressOf HostClosed
                RemoveHandler previous.FrameWanted, AddressOf FrameWanted
                previous.Close()
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Tries the requested mode and, while modes are refused, each one after it, so F4 moves
    ''' through every mode; the game keeps its current mode when none of them starts.
    ''' </summary>
    Private Sub ChangeMode(requestedId As String)
        Dim modes = graphics.Modes
        Dim activeId = graphics.ActiveMode.Id
        Dim index = Enumerable.Range(0, modes.Count).First(Function(i) modes(i).Id = requestedId)
        Dim refusals As New List(Of String)
        While modes(index).Id <> activeId
            Dim failure = OpenMode(modes(index))
            If failure Is Nothing Then Exit While
            refusals.Add(failure)
            index = (index + 1) Mod modes.Count
        End While
        If refusals.Count > 0 Then Report(String.Join(Environment.NewLine, refusals))
    End Sub

    Private Sub RunFrame(sender As Object, e As EventArgs)
        frameTimer.Stop()
        graphics.UpdateDisplay(host.Display)
        Dim decision = ui.UpdateFrame()
        If decision.CloseRequested Then
            host.Close()
            Return
        End If
        If decision.IsDragging AndAlso Not host.Capture Then host.Capture = True
        If decision.RequestedModeId IsNot Nothing Then ChangeMode(decision.RequestedModeId)
        ' A negative delay waits for the next input, resize or repaint.
        If decision.NextFrameDelayMilliseconds >= 0 Then RequestFrame(decision.NextFrameDelayMilliseconds)
        If decision.ErrorMessage IsNot Nothing Then Report(decision.ErrorMessage)
    End Sub

    Private Sub RequestFrame(delay As Integer)
        delay = Math.Max(1, delay)
        If frameTimer.Enabled AndAlso frameTimer.Interval <= delay Then Return
        frameTimer.Interval = delay
        frameTimer.Start()
    End Sub

    Private Sub FrameWanted(sender As Object, e As EventArgs)
        RequestFrame(0)
    End Sub

    ''' <summary>Shown once the current frame has finished; frames go on behind the message.</summary>
    Private Sub Report(message As String)
        host.BeginInvoke(New MethodInvoker(Sub() Windows.Forms.MessageBox.Show(host, message, OperationalCityUserInterfaceEngine.GameTitle)))
    End Sub

    Private Sub HostClosed(sender As Object, e As FormClosedEventArgs)
        Application.ExitThread()
    End Sub
End Module
