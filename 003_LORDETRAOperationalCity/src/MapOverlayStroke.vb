' Draws thick straight overlay strokes out of filled rectangles. DrawLine picks the major axis and
' clamps the span to the viewport widened by the stroke. It then splits the course into runs that
' share one cross coordinate. DrawRun turns each run into a stroke-wide rectangle, clips it to the
' viewport and fills it.
Imports System.Drawing
Imports LORDETRA.Core

Module MapOverlayStroke
    ''' <summary> Draws a line of the stated pixel width between two screen points,
    ''' clamped to the viewport.  It walks the major axis at pixel resolution, and
    ''' contiguous runs at the same cross coordinate become rectangles, so the width
    ''' stays constant along the whole line. </summary>
    Public Sub DrawLine(batch As DrawingBatch, viewport As Rectangle, source As Point, target As Point, stroke As Integer, color As Color)
        ' Clamp the run to the viewport, widened by the stroke, so the loop below
        ' covers only what can show.
        Dim horizontal = Math.Abs(target.X - source.X) >= Math.Abs(target.Y - source.Y)
        ' The longer span becomes the along axis (a to b) and the other the cross axis, so the
        ' slope is never above 1 in size; ties count as horizontal.
        Dim a As Integer = If(horizontal, source.X, source.Y)
        Dim b As Integer = If(horizontal, target.X, target.Y)
        Dim across As Integer = If(horizontal, source.Y, source.X)
        Dim spanAcross As Integer = If(horizontal, target.Y, target.X)
        Dim slope As Double = If(a = b, 0.0, CDbl(spanAcross - across) / CDbl(b - a))
        ' Example: a horizontal line from x 0 to 10, in a viewport whose Left is 4, with stroke 2,
        ' starts at 2, not 0.
        Dim start As Integer = Math.Max(Math.Min(a, b), If(horizontal, viewport.Left, viewport.Top) - stroke)
        Dim finish As Integer = Math.Min(Math.Max(a, b), If(horizontal, viewport.Right, viewport.Bottom) + stroke)
        If start > finish Then Return
        ' Run-length encode the course along its major axis.  Only the readings where
        ' the course steps to another cross row start a new run; each run ends before
        ' the column where the next one begins.
        Dim runStart As Integer = start
        Dim runCross As Integer = across + CInt((start - a) * slope)
        ' Example for (0,0) to (10,3), slope 0.3: CInt rounds halves to even, so the readings
        ' 0,0,1,1,1,2,2,2,2,3,3 give the runs [0,2), [2,5), [5,9) and [9,11).
        For x = start + 1 To finish
            Dim crossAt As Integer = across + CInt((x - a) * slope)
            If crossAt <> runCross Then
                DrawRun(batch, viewport, horizontal, runStart, x, runCross, stroke, color)
                runStart = x
                runCross = crossAt
            End If
        Next
        DrawRun(batch, viewport, horizontal, runStart, finish + 1, runCross, stroke, color)
    End Sub

    ''' <summary> One segment of the stroke, centred on the course and clipped to the
    ''' viewport. </summary>
    ''' <param name="first">The along coordinate of the segment start (column or row
    ''' for a horizontal or vertical run, respectively).</param>
    ''' <param name="pastLast">One past the along coordinate of the segment’s last
    ''' pixel.</param>
    ''' <param name="cross">The course’s cross coordinate across this segment.</param>
    Private Sub DrawRun(batch As DrawingBatch, viewport As Rectangle, horizontal As Boolean, first As Integer, pastLast As Integer, cross As Integer, stroke As Integer, color As Color)
        ' Example with stroke 2 and a run [0,2) at cross 5: along -1, across 4, length 3, a block
        ' over columns -1..1 and rows 4..5; neighbouring runs so overlap by stroke-1 pixels where
        ' the course steps.
        Dim along As Integer = first - stroke \ 2
        Dim across As Integer = cross - stroke \ 2
        Dim length As Integer = pastLast - first + stroke - 1
        Dim run = If(horizontal, New Rectangle(along, across, length, stroke), New Rectangle(across, along, stroke, length))
        run = Rectangle.Intersect(run, viewport)
        If run.Width > 0 AndAlso run.Height > 0 Then batch.FillRectangle(run, color)
    End Sub

End Module
