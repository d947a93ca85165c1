' Geometry for a 100 × 100 hex map stored in offset rows, where odd rows are shifted half a hex
' right. Distance and Line convert to cube coordinates with CubeX. Line rounds interpolated cube
' points back to cells with RoundCube.
Imports System.Drawing

Public Module HexRulesClass

#Region "Constants"

    Private Const mapSize As Integer = 100

#End Region

#Region "Funciones"

    Public Function IsInsideMap(ByVal cell As Point) As Boolean
        Return cell.X >= 0 AndAlso cell.X < mapSize AndAlso cell.Y >= 0 AndAlso cell.Y < mapSize
    End Function

    Public Function Neighbors(ByVal cell As Point) As Point()
        ' On odd rows the diagonal neighbours shift one column right. For example the even-row
        ' cell (5,2) gives (6,2), (5,3), (4,3), (4,2), (4,1), (5,1).
        Dim odd As Integer = cell.Y And 1
        Return {
            New Point(cell.X + 1, cell.Y), New Point(cell.X + odd, cell.Y + 1), New Point(cell.X + odd - 1, cell.Y + 1),
            New Point(cell.X - 1, cell.Y), New Point(cell.X + odd - 1, cell.Y - 1), New Point(cell.X + odd, cell.Y - 1)}
    End Function

    ''' <summary>
    ''' This is the cube distance, the largest absolute cube offset. Example: (0,0) to (2,3) has
    ''' CubeX 0 and 1, so the offsets are 1, 3 and -4 and the distance is 4.
    ''' </summary>
    Public Function Distance(ByVal first As Point, ByVal second As Point) As Integer
        Dim offsetX As Integer = CubeX(second) - CubeX(first)
        Dim offsetY As Integer = second.Y - first.Y
        Dim offsetZ As Integer = -offsetX - offsetY
        Return Math.Max(Math.Abs(offsetX), Math.Max(Math.Abs(offsetZ), Math.Abs(offsetY)))
    End Function

    Public Function Line(ByVal start As Point, ByVal finish As Point) As IReadOnlyList(Of Point)
        Dim lineLength As Integer = Distance(start, finish)
        If lineLength = 0 Then Return Array.AsReadOnly({start})

        Dim startX As Integer = CubeX(start)
        Dim finishX As Integer = CubeX(finish)
        Dim result(lineLength) As Point
        For [step] = 0 To lineLength
            Dim x As Double = CDbl(startX * (lineLength - [step]) + finishX * [step]) / lineLength
            Dim y As Double = CDbl(start.Y * (lineLength - [step]) + finish.Y * [step]) / lineLength
            Dim z As Double = -x - y
            ' The small offsets move points off exact halves so ties round the same way every
            ' time. The arguments go in as cube x, cube z and row, matching the parameter order
            ' RoundCube uses internally.
            result([step]) = RoundCube(x + 1.0E-06, z + 1.0E-06, y - 2.0E-06)
        Next
        Return Array.AsReadOnly(result)
    End Function

    Private Function CubeX(ByVal cell As Point) As Integer
        Return cell.X - (cell.Y - (cell.Y And 1)) \ 2
    End Function

    Private Function RoundCube(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Point
        ' CInt rounds halves to even. The component with the largest rounding error is then
        ' rebuilt from the other two, so the three still sum to zero.
        Dim roundedX As Integer = CInt(x)
        Dim roundedY As Integer = CInt(y)
        Dim roundedZ As Integer = CInt(z)
        Dim deltaX As Double = Math.Abs(roundedX - x)
        Dim deltaY As Double = Math.Abs(roundedY - y)
        Dim deltaZ As Double = Math.Abs(roundedZ - z)

        If deltaX > deltaY AndAlso deltaX > deltaZ Then
            roundedX = -roundedY - roundedZ
        ElseIf deltaZ >= deltaY Then
            roundedZ = -roundedX - roundedY
        End If
        ' The third component is the row; the column is converted back from cube x to odd-row
        ' offset.
        Return New Point(roundedX + (roundedZ - (roundedZ And 1)) \ 2, roundedZ)
    End Function

#End Region

End Module
