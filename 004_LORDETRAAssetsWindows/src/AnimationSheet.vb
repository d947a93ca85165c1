' Saves animation frames to PNG sheets and reads them back. Each frame sits inside a one-pixel
' ring of pure green, frames run left to right with a one-pixel gap, and loading finds the frames
' again by tracing closed green rectangles. LoadOrBuild reads a sheet from disk, or calls a frame
' factory and writes the result through SaveFrames. ShippedPlantFrames reads the same format from
' embedded resources. Each path that builds bitmaps disposes them before rethrowing an exception.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Security.Cryptography
Imports LORDETRA.Core

Friend Module AnimationSheet
    ''' <summary>
    ''' Opaque pure green marks borders, so an artwork pixel of exactly this colour is read as
    ''' border when loading.
    ''' </summary>
    Private ReadOnly BorderColor As Color = Color.FromArgb(0, 255, 0)
    Private ReadOnly BorderArgb As Integer = BorderColor.ToArgb()

    Public Function LoadOrBuild(filePath As String, rebuild As Boolean, createFrames As Func(Of Bitmap()), Optional ByRef origin As String = Nothing) As Bitmap()
        ' Without rebuild, a load error that IsArtworkLoadError accepts is dropped and the code
        ' falls through to generating frames.
        If Not rebuild Then
            Try
                origin = "Loaded from PNG"
                Return LoadFrames(filePath)
            Catch ex As Exception When TerrainTileBuilder.IsArtworkLoadError(ex)
            End Try
        End If

        Dim frames = createFrames()
        origin = "Generated in memory"
        ' A save error is dropped only when rebuild is off and IsArtworkLoadError accepts it; the
        ' frames are then returned with origin still "Generated in memory". With rebuild on, or
        ' for any other error, the frames are disposed and the error rethrown.
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(filePath))
            SaveFrames(frames, filePath)
            origin = "Generated and saved"
        Catch ex As Exception When Not rebuild AndAlso TerrainTileBuilder.IsArtworkLoadError(ex)
        Catch
            DisposeFrames(frames)
            Throw
        End Try
        Return frames
    End Function

    ''' <summary>
    ''' count must be at least one. Frame 0 is made first with Nothing, and each later frame
    ''' receives frame 0 as its second argument.
    ''' </summary>
    Public Function CreateFrames(count As Integer, createFrame As Func(Of Integer, Bitmap, Bitmap)) As Bitmap()
        Dim frames(count - 1) As Bitmap
        Try
            frames(0) = createFrame(0, Nothing)
            For i = 1 To frames.Length - 1
                frames(i) = createFrame(i, frames(0))
            Next
            Return frames
        Catch
            DisposeFrames(frames)
            Throw
        End Try
    End Function

    Friend Function ShippedPlantFrames(fileName As String) As Bitmap()
        ' Reads the resource "PlantSheets." plus fileName from the assembly holding
        ' TerrainTileBuilder.
        Using stream = GetType(TerrainTileBuilder).Assembly.GetManifestResourceStream("PlantSheets." & fileName)
            If stream Is Nothing Then Throw New InvalidDataException("Missing packaged plant sheet " & fileName)
            Return LoadFrames(stream, fileName)
        End Using
    End Function

    Private Function LoadFrames(filePath As String) As Bitmap()
        Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read,
                                       FileShare.Read Or FileShare.Delete)
            Return LoadFrames(stream, Path.GetFileName(filePath))
        End Using
    End Function

    Friend Function LoadFrames(stream As Stream, fileName As String) As Bitmap()
        Dim frames As New List(Of Bitmap)
        Try
            Using sheet As Bitmap = OpenSheet(stream, fileName)
                If sheet.RawFormat.Guid <> Imaging.ImageFormat.Png.Guid Then Throw New InvalidDataException(fileName & " must be a PNG.")
                ' The comparison includes alpha, so translucent green is not border.
                Dim border(sheet.Width - 1, sheet.Height - 1) As Boolean
                For y = 0 To sheet.Height - 1
                    For x = 0 To sheet.Width - 1
                        border(x, y) = sheet.GetPixel(x, y).ToArgb() = BorderArgb
                    Next
                Next

                ' A candidate top-left corner needs green to its right and below. Frames are
                ' collected row by row, then left to right, which for a saved sheet is the order
                ' SaveFrames wrote.
                For top = 0 To sheet.Height - 3
                    For left As Integer = 0 To sheet.Width - 3
                        If border(left, top) AndAlso border(left + 1, top) AndAlso border(left, top + 1) Then
                            Dim bounds = FindFrameBounds(border, left, top)
                            If Not bounds.IsEmpty Then
                                ' Clears the top and left edges and the interior so green inside
                                ' the art cannot start another frame. The right column and bottom
                                ' row stay marked, so a neighbour sharing that edge can still find
                                ' its corner.
                                For y = bounds.Top To bounds.Bottom - 2
                                    For x = bounds.Left To bounds.Right - 2
                                        border(x, y) = False
                                    Next
                                Next
                                ' A 24×16 frame saved at x 0 has its ring at columns 0 and 25 and
                                ' rows 0 and 17. Its bounds run from 0,0 to 26,18 and shrink to
                                ' 1,1 with size 24×16.
                                bounds.Inflate(-1, -1)
                                frames.Add(TerrainTileBuilder.CopyBitmapRegion(sheet, bounds))
                            End If
                        End If
                    Next
                Next
            End Using
            If frames.Count = 0 Then Throw New InvalidDataException(fileName & " has no complete green frame rectangles.")
            Return frames.ToArray()
        Catch
            DisposeFrames(frames)
            Throw
        End Try
    End Function

    Private Function OpenSheet(stream As Stream, fileName As String) As Bitmap
        ' A 308-byte tree.png whose SHA-256 equals the listed digest is refused with
        ' InvalidDataException.
        If stream.Length = 308 AndAlso String.Equals(fileName, "tree.png", StringComparison.OrdinalIgnoreCase) Then
            Using hash = SHA256.Create()
                If BitConverter.ToString(hash.ComputeHash(stream)).Replace("-", "") =
                   "1112F5BAB71E3613F727926C7EE66D167B15A956A9C84CF6CDAF35DC74069924" Then
                    Throw New InvalidDataException("Rebuild the retired tree sheet.")
                End If
            End Using
            ' Hashing reads the stream to its end, so it is rewound before the Bitmap decodes it.
            stream.Position = 0
        End If
        Return New Bitmap(stream)
    End Function

    ''' <summary>
    ''' Measures how far the top row and left column stay green, then tries bottom rows from top+2
    ''' downward. Along each row, the first column from left+2 that is green from top down to that
    ''' row closes the rectangle, border included. Rectangle.Empty means no rectangle closed.
    ''' </summary>
    Private Function FindFrameBounds(border As Boolean(,), left As Integer, top As Integer) As Rectangle
        Dim right = left + 2
        While right < border.GetLength(0) AndAlso border(right, top)
            right += 1
        End While

        Dim bottom = top + 2
        While bottom < border.GetLength(1) AndAlso border(left, bottom)
            bottom += 1
        End While

        For y = top + 2 To bottom - 1
            Dim x = left + 1
            While x < right AndAlso border(x, y)
                If x >= left + 2 AndAlso HasRightBorder(border, x, top, y) Then
                    Return Rectangle.FromLTRB(left, top, x + 1, y + 1)
                End If
                x += 1
            End While
        Next
        Return Rectangle.Empty
    End Function

    Private Function HasRightBorder(border As Boolean(,), right As Integer, top As Integer, bottom As Integer) As Boolean
        For y = top + 1 To bottom - 1
            If Not border(right, y) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Width is each frame plus two border pixels, plus one gap between neighbours; height is the
    ''' tallest frame plus two. Four 24×16 frames give 3 + 4 × 26 = 107 by 18.
    ''' </summary>
    Private Sub SaveFrames(frames() As Bitmap, filePath As String)
        Dim width = frames.Length - 1
        Dim height = 0
        For Each frame In frames
            width += frame.Width + 2
            height = Math.Max(height, frame.Height + 2)
        Next

        Using sheet As New Bitmap(width, height, Imaging.PixelFormat.Format32bppPArgb),
              canvas = Graphics.FromImage(sheet),
              border As New SolidBrush(BorderColor)
            ' SourceCopy writes frame pixels with their alpha unchanged instead of blending them.
            canvas.CompositingMode = CompositingMode.SourceCopy
            Dim x = 0
            For Each frame In frames
                Dim frameRight = x + frame.Width + 1
                Dim bottom = frame.Height + 1
                canvas.FillRectangle(border, x, 0, frame.Width + 2, 1)
                canvas.FillRectangle(border, x, bottom, frame.Width + 2, 1)
                canvas.FillRectangle(border, x, 1, 1, frame.Height)
                canvas.FillRectangle(border, frameRight, 1, 1, frame.Height)
                canvas.DrawImageUnscaled(frame, x + 1, 1)
                x = frameRight + 2
            Next
            TerrainTileBuilder.SaveBitmap(sheet, filePath)
        End Using
    End Sub

    ''' <summary>
    ''' Skips Nothing entries, which CreateFrames leaves when it fails partway.
    ''' </summary>
    Private Sub DisposeFrames(frames As IEnumerable(Of Bitmap))
        For Each frame In frames
            If frame IsNot Nothing Then frame.Dispose()
        Next
    End Sub
End Module
