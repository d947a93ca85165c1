' Serves as the base for order popups. Subclasses advance over time through Advance and report
' closing through Finished, and ShouldDismiss turns raw input into a dismiss decision.
' ShouldDismiss remembers the last pressed mouse button between calls, so a click counts only when
' the release of that same button arrives with no focus change in between. DrawLandscape is a
' shared helper that subclasses use to paint a terrain tile.
Imports System.Drawing
Imports LORDETRA.Core

''' <summary>
''' Base of the order popups: dismissed by a key press or a complete mouse click.
''' </summary>
Friend MustInherit Class OrderPopupWindow
    Inherits WindowClass

    ''' <summary>
    ''' Holds the button of the last unmatched mouse press, or None. It is set on a press and
    ''' cleared on a release or on any focus change.
    ''' </summary>
    Private pressed As MouseButton

    Public MustOverride Sub Advance(delta As Double)

    ''' <summary>Draws a map tile's landscape into <paramref name="area"/>, or a plain fill
    ''' for kinds without landscape art.</summary>
    Protected Shared Sub DrawLandscape(batch As DrawingBatch, terrain As Global.LORDETRA.Terrain.TerrainKind, area As Rectangle)
        Dim sprite As Integer
        Select Case terrain
            Case Global.LORDETRA.Terrain.TerrainKind.Plains, Global.LORDETRA.Terrain.TerrainKind.River, Global.LORDETRA.Terrain.TerrainKind.Road,
                 Global.LORDETRA.Terrain.TerrainKind.Bridge, Global.LORDETRA.Terrain.TerrainKind.DestroyedBridge
                sprite = 193
            Case Global.LORDETRA.Terrain.TerrainKind.Forest
                sprite = 194
            Case Global.LORDETRA.Terrain.TerrainKind.CrushedForest
                sprite = 195
            Case Global.LORDETRA.Terrain.TerrainKind.Beach
                sprite = 196
            Case Global.LORDETRA.Terrain.TerrainKind.Sea
                sprite = 197
            ' Kinds not listed get the flat fill and return early, so they never reach the overlay
            ' below, whatever their place in the enum.
            Case Else
                batch.FillRectangle(area, Color.FromArgb(45, 58, 65))
                Return
        End Select
        batch.DrawSprite(sprite, area)
        'Later kinds add a route overlay, stretched to three widths and clipped to the area.
        If terrain >= Global.LORDETRA.Terrain.TerrainKind.River Then
            Dim sprite2 = Global.LORDETRA.Terrain.TerrainArt.RouteSprite(terrain, 18,
                If(terrain = Global.LORDETRA.Terrain.TerrainKind.Road, 18, 9))
            ' For example, a 40x40 area at (100,100) gives an overlay rectangle at (60,110) sized
            ' 120x40, and the clip keeps only its middle third, a quarter tile lower.
            batch.PushClip(area)
            batch.DrawSprite(sprite2, New Rectangle(area.X - area.Width, area.Y + area.Height \ 4,
                area.Width * 3, area.Height))
            batch.PopClip()
        End If
    End Sub

    ''' <summary>True once the popup wants to close; default state is "stays open".</summary>
    Public Overridable ReadOnly Property Finished As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>True when the input should dismiss the popup: a key press that is not a
    ''' repeat, or a complete click (press then release with the same button).</summary>
    Public Overridable Function ShouldDismiss(input As InputEvent) As Boolean
        Dim dismiss As Boolean
        Select Case input.Kind
            Case InputEventKind.KeyPressed
                dismiss = Not input.IsRepeat
            Case InputEventKind.MousePressed
                ' A press alone never dismisses; it only arms the click that the matching release
                ' completes.
                pressed = input.Button
            Case InputEventKind.MouseReleased
                ' A release with no armed press does not dismiss, for example when its press came
                ' before a focus change.
                Dim clicked = pressed <> MouseButton.None AndAlso input.Button = pressed
                pressed = MouseButton.None
                dismiss = clicked
            Case InputEventKind.FocusLost, InputEventKind.FocusGained
                pressed = MouseButton.None
            Case Else
                dismiss = False
        End Select
        Return dismiss
    End Function
End Class
