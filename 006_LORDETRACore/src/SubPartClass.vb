' Base for the pieces a window lays out and draws: each part holds window-relative Bounds,
' visibility and enabled flags, the hover and press flags WindowClass sets, and the Id its window
' assigns. Hiding or disabling a part clears its hover and press, which cancels a press in
' progress. Labels draw text and never take the pointer; buttons report activation only on a
' release that ends their own press while the pointer is over them.
Imports System
Imports System.Drawing

''' <summary>The smallest retained piece of window layout and drawing.</summary>
Public MustInherit Class SubPartClass
    Private shown As Boolean = True
    Private active As Boolean = True
    Public Property Bounds As Rectangle
    Private _idValue As Integer
    ''' <summary>Distinguishes a real interactable part from a decorative one.</summary>
    Friend ReadOnly AcceptsPointer As Boolean
    Friend ReadOnly AcceptsRightPointer As Boolean
    Private hovered As Boolean
    Private pressed As Boolean

    Public MustOverride Sub BuildDrawCommands(ByVal batch As DrawingBatch, ByVal outputBounds As Rectangle)

    ''' <summary>
    ''' 0 until a window adds the part, and reset to 0 when it is removed.
    ''' </summary>
    Public Property Id() As Integer
        Get
            Return _idValue
        End Get
        Friend Set(ByVal value As Integer)
            _idValue = value
        End Set
    End Property

    ''' <summary>Indicates whether the pointer is positioned over this enabled, visible part.</summary>
    Public Property IsHovered() As Boolean
        Get
            Return hovered
        End Get
        Friend Set(ByVal value As Boolean)
            hovered = value
        End Set
    End Property

    ''' <summary>Indicates whether this part owns the current primary press and release stream.</summary>
    Public Property IsPressed() As Boolean
        Get
            Return pressed
        End Get
        Friend Set(ByVal value As Boolean)
            pressed = value
        End Set
    End Property

    ''' <summary>
    ''' Parts built through this constructor, labels among them, accept no pointer and are never
    ''' hovered.
    ''' </summary>
    Protected Sub New(Optional ByVal acceptsPointer As Boolean = False)
        Me.New(acceptsPointer, False)
    End Sub

    Protected Sub New(ByVal acceptsPointer As Boolean, ByVal acceptsRightPointer As Boolean)
        ' A part that accepts right presses always accepts the pointer too, so it can be hovered
        ' before a right press is allowed.
        Me.AcceptsPointer = acceptsPointer OrElse acceptsRightPointer
        Me.AcceptsRightPointer = acceptsRightPointer
    End Sub

    Public Property Visible() As Boolean
        Get
            Return shown
        End Get
        Set(ByVal value As Boolean)
            shown = value

            ' The window's own reference is cleared on its next hover update or release.
            If Not shown Then
                ClearInteraction()
            End If
        End Set
    End Property

    Public Property Enabled() As Boolean
        Get
            Return active
        End Get
        Set(ByVal value As Boolean)
            active = value

            ' A release after disabling finds the part unpressed, so it does not activate.
            If Not active Then
                ClearInteraction()
            End If
        End Set
    End Property

    Public Overridable Sub ClearInteraction()
        IsHovered = False
        IsPressed = False
    End Sub

    ''' <summary>
    ''' Returns whether the event activates the part; the base part never activates.
    ''' </summary>
    Public Overridable Function HandlePointer(ByVal input As InputEvent) As Boolean
        Return False
    End Function
End Class

''' <summary>Draws retained text inside its assigned part bounds.</summary>
Public Class LabelSubPartClass
    Inherits SubPartClass

    Public ReadOnly Text As String
    Public Property FontSize() As Single
    Private ReadOnly textColor As Color

    Public Sub New(ByVal text As String, ByVal fontSize As Single, ByVal textColor As Color)
        Me.Text = text
        Me.FontSize = fontSize
        Me.textColor = textColor
    End Sub

    Public Overrides Sub BuildDrawCommands(ByVal batch As DrawingBatch, ByVal outputBounds As Rectangle)
        ' Text starts at the top-left of the bounds at a fixed size; only the window's clip trims
        ' it.
        batch.DrawText(Text, outputBounds.Location, "Segoe UI", FontSize, textColor)
    End Sub
End Class

''' <summary>A clickable part with hover, pressed, and disabled presentation.</summary>
Public Class ButtonSubPartClass
    Inherits SubPartClass

    Public Property Caption() As String
    Public Property MaxFontSize() As Single = 20.0F

    Public Sub New(ByVal caption As String)
        MyBase.New(True)
        Me.Caption = caption
    End Sub

    Public Overrides Function HandlePointer(ByVal input As InputEvent) As Boolean
        ' Moving off the part clears its hover, so a release elsewhere cancels the click.
        Return input.Kind = InputEventKind.MouseReleased AndAlso IsPressed AndAlso IsHovered
    End Function

    Public Overrides Sub BuildDrawCommands(ByVal batch As DrawingBatch, ByVal outputBounds As Rectangle)
        Dim fill As Color = Color.FromArgb(42, 72, 88)
        Dim text As Color = Color.White
        ' Disabled styling wins over pressed, and pressed shows only while the pointer is still
        ' over the part.
        If Not Enabled Then
            fill = Color.FromArgb(47, 55, 60)
            text = Color.Silver
        ElseIf IsPressed AndAlso IsHovered Then
            fill = Color.FromArgb(231, 188, 111)
            text = Color.FromArgb(23, 33, 40)
        ElseIf IsHovered Then
            fill = Color.FromArgb(64, 105, 124)
        End If
        batch.FillRectangle(outputBounds, fill)
        ' Half the height, at least 1 and at most MaxFontSize; e.g. height 30 gives 15, height 60
        ' gives 20.
        Dim size As Single = Math.Min(MaxFontSize, CSng(Math.Max(1, outputBounds.Height \ 2)))
        ' Takes a line as 1.4 times the size and centers it, 12 pixels in; e.g. height 30, size 15
        ' give a 4-pixel top offset.
        Dim location As New Point(outputBounds.X + 12,
            outputBounds.Y + Math.Max(0, (outputBounds.Height - CInt(size * 1.4F)) \ 2))
        batch.DrawText(Caption, location, "Segoe UI", size, text)
    End Sub
End Class
