' Computes, for one screen size, scaling percentage and zoom level, where the map, gameplay panel
' and diagnostic strip sit, and how the map is rendered offscreen and stretched back to the
' screen. The work is done in cells, where each output cell of outputStep screen pixels comes from
' renderStep rendered pixels. MapOrigin and MapDestination together turn a camera position into a
' cell-aligned source origin plus a sub-cell destination offset.
Imports System.Drawing
Imports LORDETRA.Terrain

''' <summary>
''' Scales the gameplay panel and divides the map viewport into output cells,
''' each covering one or more rendered pixels.
''' </summary>
Friend NotInheritable Class RenderLayout
    Private Const DiagnosticHeight As Integer = 48

    Public ReadOnly ScreenSize As Size
    Public ReadOnly RenderSize As Size
    Public ReadOnly Viewport As Rectangle
    Public ReadOnly GameplayHeight As Integer
    Public ReadOnly GameplayViewport As Rectangle
    Public ReadOnly DiagnosticViewport As Rectangle

    Public ReadOnly TileGeometry As HexTileGeometry

    ''' <summary>Extra gameplay panel height granted on narrow screens.</summary>
    Public ReadOnly RosterExtraHeight As Integer
    ''' <summary>True when the control column stands beside the unit meters and can
    ''' therefore stay a full cell shorter; false when the screen is too narrow and
    ''' the two stack.</summary>
    Public ReadOnly ControlsBesideMeters As Boolean

    Public ReadOnly UiScale As Single
    Public ReadOnly GameplayScale As Single
    Public ReadOnly MapViewport As Rectangle
    Private ReadOnly outputStep As Integer
    Private ReadOnly renderStep As Integer
    ''' <summary>Offscreen render size behind the visible map viewport.</summary>
    Public ReadOnly MapBufferSize As Size
    Public ReadOnly MapOutputSize As Size
    Public ReadOnly WorldOutputSize As Size
    Public ReadOnly WorldTop As Integer

    Public Sub New(map As PlayerMapView, screen As Size, percent As Integer, zoomLevel As Integer)

        ScreenSize = screen
        ' At 50 percent one pixel is rendered for every two on screen, and at 75 percent three
        ' for every four. Any other value renders natively, so 1920×1080 at 75 gives a
        ' RenderSize of 1440×810.
        Select Case percent
            Case 50
                outputStep = 2
                renderStep = 1
            Case 75
                outputStep = 4
                renderStep = 3
            Case Else
                outputStep = 1
                renderStep = 1
        End Select
        RenderSize = New Size(Math.Max(1, screen.Width * renderStep \ outputStep), Math.Max(1, screen.Height * renderStep \ outputStep))
        ' The UI grows with the render size up to 1:1 and is then converted back to screen
        ' pixels, so 1440×810 at 75 percent yields 1 × 4/3.
        UiScale = CSng(Math.Min(1.0, Math.Min(RenderSize.Width / 680.0, RenderSize.Height / 240.0)) * outputStep / renderStep)
        GameplayScale = CSng(Math.Min(1.0, {screen.Width / 810.0, screen.Height / 660.0}.Min))
        ControlsBesideMeters = screen.Width >= 1336.0F * GameplayScale
        ' For example, a 1000×700 screen has a GameplayScale of 1 and is narrower than both
        ' 1336 and 1021, so the panel is 266 + 38 = 304 tall.
        If screen.Width < 1021.0F * GameplayScale Then RosterExtraHeight = 38
        GameplayHeight = (If(ControlsBesideMeters, 232, 266)) + RosterExtraHeight

        ' The stack runs top to bottom as map, gameplay panel and diagnostic strip. The map
        ' takes whatever height is left, which can be none.
        Dim statusHeight = Math.Min(screen.Height, CInt(DiagnosticHeight * UiScale))
        Dim gameplayPixels = Math.Min(screen.Height - statusHeight, CInt(GameplayHeight * GameplayScale))
        Dim statusTop = screen.Height - statusHeight
        Dim mapHeight = statusTop - gameplayPixels
        Viewport = New Rectangle(0, 0, screen.Width, mapHeight)
        GameplayViewport = New Rectangle(0, mapHeight, screen.Width, gameplayPixels)
        DiagnosticViewport = New Rectangle(0, statusTop, screen.Width, statusHeight)

        TileGeometry = New HexTileGeometry(zoomLevel)
        Dim worldSize = map.SizeAt(TileGeometry)

        Dim tallest = 0
        ' Only the first row's highest ground is considered, and a missing elevation counts as
        ' 0. The lift is 8 per level capped at 72, and WorldTop becomes negative, leaving room
        ' above row 0 for that raised terrain.
        For column = 0 To map.Width - 1 : tallest = Math.Max(tallest, map.GroundElevationAt(column, 0).GetValueOrDefault()) : Next
        Dim maximumLift = Math.Min(72L, tallest * 8L)
        WorldTop = -DivideUp(TileGeometry.ScalePixels(CInt(maximumLift)) * outputStep, renderStep)
        WorldOutputSize = New Size(DivideUp(worldSize.Width * outputStep, renderStep), DivideUp(worldSize.Height * outputStep, renderStep) - WorldTop)

        ' A world smaller than the viewport is centered, while a larger one fills it.
        Dim viewportWidth = Math.Min(Viewport.Width, WorldOutputSize.Width)
        Dim viewportHeight = Math.Min(Viewport.Height, WorldOutputSize.Height)
        MapViewport = New Rectangle((Viewport.Width - viewportWidth) \ 2, (Viewport.Height - viewportHeight) \ 2, viewportWidth, viewportHeight)
        ' For example, a 100-wide viewport at outputStep 2 gets 51 cells, or 102 output
        ' pixels. That still covers the viewport after MapDestination shifts the image left by
        ' up to outputStep - 1 pixels.
        Dim bufferOutputWidth = DivideUp(MapViewport.Width + outputStep - 1, outputStep)
        Dim bufferOutputHeight = DivideUp(MapViewport.Height + outputStep - 1, outputStep)
        MapBufferSize = New Size(bufferOutputWidth * renderStep, bufferOutputHeight * renderStep)
        MapOutputSize = New Size(bufferOutputWidth * outputStep, bufferOutputHeight * outputStep)

    End Sub

    Private Shared Function DivideUp(value As Integer, divisor As Integer) As Integer
        Return (value + divisor - 1) \ divisor
    End Function

    Public ReadOnly Property WorldScale As Double
        Get
            ' For example, outputStep 4, renderStep 3 and a tile Size of 96 give 4×96/(3×128)
            ' = 1.
            Return outputStep * TileGeometry.Size / (renderStep * 128.0)
        End Get
    End Property

    Public ReadOnly Property IsNative As Boolean
        Get
            Return outputStep = 1
        End Get
    End Property

    Public Function MapOrigin(camera As Point) As Point
        ' X uses truncating division and Y uses Floor, and MapDestination subtracts the
        ' matching remainder for each. For a camera Y of −3 at outputStep 2 and renderStep 1,
        ' the origin row is −2 and the destination shifts up by 1, giving −4 + 1 = −3.
        Return New Point(camera.X \ outputStep * renderStep, CInt(Math.Floor(camera.Y / outputStep)) * renderStep)
    End Function

    Public Function MapDestination(camera As Point) As Rectangle
        Dim diagonalOffset = (camera.Y Mod outputStep + outputStep) Mod outputStep
        Return New Rectangle(New Point(MapViewport.X - camera.X Mod outputStep, MapViewport.Y - diagonalOffset), MapOutputSize)
    End Function
End Class
