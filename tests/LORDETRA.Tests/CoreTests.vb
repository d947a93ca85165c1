''' <summary>
''' Tests the two core buffers: DrawingBatch records commands in order and converts fades by
''' opacity, and InputBuffer folds queued events into one snapshot per Poll while keeping held state
''' between polls.
''' </summary>
Public Class CoreTests
    <Fact>
    Public Sub DrawingBatchRecordsFadesTextAndClipsInOrder()
        Dim batch As New DrawingBatch()
        Dim area As New Rectangle(1, 2, 3, 4)
        ' Opacity 0.5 stays a faded sprite, 0.99 is recorded as a plain DrawSprite, and 0.01
        ' records nothing. That is why five commands appear, not six.
        batch.DrawFadedSprite(7, area, 0.5)
        batch.DrawFadedSprite(7, area, 0.99)
        batch.DrawFadedSprite(7, area, 0.01)
        batch.PushClip(area)
        batch.DrawText("Hi", New Point(5, 6), "Arial", 9, Color.Red)
        batch.PopClip()

        Dim kinds = batch.Commands.Select(Function(c) c.Kind).ToArray()
        Assert.Equal({DrawCommandKind.DrawFadedSprite, DrawCommandKind.DrawSprite, DrawCommandKind.PushClip,
            DrawCommandKind.DrawText, DrawCommandKind.PopClip}, kinds)
        Assert.Equal(16, batch.Commands(0).FadeStep)
        Dim text = batch.Commands(3)
        ' Text is recorded at its point with a zero-size rectangle.
        Assert.Equal(New Rectangle(5, 6, 0, 0), text.Bounds)
        Assert.Equal("Hi", text.Text)
        Assert.Equal(Color.Red.ToArgb(), text.Color.ToArgb())
        batch.Reset()
        Assert.Empty(batch.Commands)
    End Sub

    <Fact>
    Public Sub InputBufferFoldsEventsIntoOneSnapshot()
        Dim input As New InputBuffer()
        input.Enqueue(New InputEvent(InputEventKind.KeyPressed, InputKey.A))
        input.Enqueue(New InputEvent(InputEventKind.MousePressed, position:=New Point(3, 4), button:=MouseButton.Left))
        input.Enqueue(New InputEvent(InputEventKind.MouseWheel, position:=New Point(5, 6), wheelDelta:=120))
        input.Enqueue(New InputEvent(InputEventKind.MouseWheel, position:=New Point(5, 6), wheelDelta:=-40))
        input.Enqueue(New InputEvent(InputEventKind.MouseCaptureLost))

        Dim first = input.Poll()
        Assert.Equal(5, first.Events.Count)
        ' Wheel deltas add up within one poll: 120 + (−40) = 80. The mouse position is the one
        ' from the last positioned event, (5,6).
        Assert.Equal(80, first.WheelDelta)
        Assert.Equal(New Point(5, 6), first.MousePosition)
        Assert.True(first.IsKeyDown(InputKey.A))
        ' MouseCaptureLost comes after the press and releases the left button.
        Assert.False(first.IsMouseDown(MouseButton.Left))

        ' A poll with nothing queued clears the events and the wheel but keeps keys held, because
        ' A got no KeyReleased.
        Dim idle = input.Poll()
        Assert.Empty(idle.Events)
        Assert.Equal(0, idle.WheelDelta)
        Assert.True(idle.IsKeyDown(InputKey.A))

        input.Enqueue(New InputEvent(InputEventKind.FocusLost))
        ' FocusLost drops every held key, just as the host clears its own held keys on deactivate.
        Assert.False(input.Poll().IsKeyDown(InputKey.A))
    End Sub
End Class
