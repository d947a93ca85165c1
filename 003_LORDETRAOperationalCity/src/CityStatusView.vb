' Draws the footer strip beneath the map: a filled band with a one-pixel border line, a row of key
' controls and a row with frame rates, pan speed, render size and zoom ratio. Both text lines are
' cached in fields and rebuilt only when the values they show change, so most frames just redraw
' stored strings. Text positions are unscaled offsets from the strip's top, scaled by the layout's
' UI scale through Origin.
Imports LORDETRA.Core
Imports LORDETRA.Terrain
Imports System.Drawing

''' <summary>
''' Draws the city status footer in the dedicated strip below the map viewport.
''' </summary>
Friend NotInheritable Class CityStatusView
    ''' <summary>
    ''' Unscaled offset of the second text row below the strip top; the control row sits at 4.
    ''' </summary>
    Private Const StatusY As Single = 24

    Private Shared ReadOnly FooterColor As Color = Color.FromArgb(10, 23, 37)
    Private Shared ReadOnly BorderColor As Color = Color.FromArgb(52, 88, 110)
    Private Shared ReadOnly TextColor As Color = Color.FromArgb(190, 212, 226)

    Private controlLine As String
    Private statusLine As String
    Private displayMode As String
    Private artworkSaved As Boolean
    Private speed As Integer
    Private statusSize As Size
    Private zoomLevel As Integer

    Public Sub Draw(
        batch As DrawingBatch,
        layout As RenderLayout,
        panSpeed As Integer,
        modeLabel As String,
        showModeSwitch As Boolean,
        canRebuild As Boolean,
        tileArtSaved As Boolean,
        fps As FrameRateMeter)

        Dim top = layout.DiagnosticViewport.Top
        ' A strip starting at or below the screen's bottom edge has no room, so nothing is
        ' drawn.
        If top >= layout.ScreenSize.Height Then
            Return
        End If

        ' Rebuilt on the first call and whenever the mode label or saved-art flag differs from
        ' the cached copies.
        If controlLine Is Nothing OrElse displayMode <> modeLabel OrElse
            artworkSaved <> tileArtSaved Then
            displayMode = modeLabel
            artworkSaved = tileArtSaved
            Dim modeSwitch = If(showModeSwitch, "F4  " & modeLabel, modeLabel)
            Dim rebuild = ""
            If canRebuild Then
                rebuild = If(tileArtSaved, "    F5  Artwork saved", "    F5  Rebuild art")
            End If
            controlLine =
                "Numpad 5 / PgUp  Select unit    " &
                "Top row 1-6  Zoom    " &
                "WASD / Arrows / Drag  Pan    " &
                modeSwitch & rebuild &
                "    Esc  End turn"
        End If
        ' Rebuilt whenever pan speed, render size or zoom level differ from the values used
        ' last time.
        If statusLine Is Nothing _
            OrElse speed <> panSpeed _
            OrElse statusSize <> layout.RenderSize _
            OrElse zoomLevel <> layout.TileGeometry.Level Then
            speed = panSpeed
            statusSize = layout.RenderSize
            zoomLevel = layout.TileGeometry.Level
            Dim tileSize = layout.TileGeometry.Size
            ' Zoom ratio against a 128-pixel tile by integer division: size 256 gives 2:1, 64
            ' gives 1:2, and 96 gives 1:1 because 128 \ 96 is 1.
            Dim zoomOut = Math.Max(1, tileSize \ 128)
            Dim zoomIn = Math.Max(1, 128 \ tileSize)
            statusLine = String.Format(
                System.Globalization.CultureInfo.InvariantCulture,
                "+/−  Speed {0} px/s    {1} × {2}    F1  Native    F2  75%    F3  50%    Zoom  {3}:{4}",
                speed,
                statusSize.Width,
                statusSize.Height,
                zoomOut,
                zoomIn)
        End If

        Dim scale = layout.UiScale
        Dim fontSize = 14 * scale

        ' The band runs from the strip top to the screen bottom, then a one-pixel border line
        ' is drawn over its top edge.
        batch.FillRectangle(
            New Rectangle(0, top, layout.ScreenSize.Width, layout.ScreenSize.Height - top),
            FooterColor)
        batch.FillRectangle(
            New Rectangle(0, top, layout.ScreenSize.Width, 1),
            BorderColor)
        batch.DrawText(
            controlLine,
            Origin(12, 4, top, scale),
            "Segoe UI", fontSize, TextColor)
        batch.DrawText("FPS", Origin(12, StatusY, top, scale), "Segoe UI", fontSize, TextColor)
        batch.DrawText(
            fps.ActualText,
            Origin(43, StatusY, top, scale),
            "Consolas", fontSize, TextColor)
        batch.DrawText(
            "Est. FPS",
            Origin(90, StatusY, top, scale),
            "Segoe UI", fontSize, TextColor)
        batch.DrawText(
            fps.EstimatedText,
            Origin(148, StatusY, top, scale),
            "Consolas", fontSize, TextColor)
        batch.DrawText(
            statusLine,
            Origin(230, StatusY, top, scale),
            "Segoe UI", fontSize, TextColor)
    End Sub

    ''' <summary>
    ''' E.g. at UI scale 1.5 the status offset (230, 24) becomes (345, top + 36).
    ''' </summary>
    Private Shared Function Origin(x As Single, y As Single, top As Integer, scale As Single) As Point
        Return New Point(CInt(x * scale), top + CInt(y * scale))
    End Function
End Class
