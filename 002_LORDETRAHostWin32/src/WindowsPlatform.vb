' Wraps user32 window, focus, cursor, capture, timer and message-box calls, and runs the thread's
' blocking message loop. RunMessageLoop takes each queued message with GetMessage and hands it to
' DispatchMessage until a quit message arrives, so PostQuitMessage is how other code ends it. The
' private WindowMessage structure is the one buffer both native calls share by reference.
Imports System.Runtime.InteropServices

Friend Module WindowsPlatform
    Private Const ScreenWidthMetric As Integer = 0
    Private Const ScreenHeightMetric As Integer = 1

    ''' <summary>
    ''' Sequential layout keeps X and then Y as two 32-bit integers, the order the native point
    ''' calls below read and write through ByRef.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure NativePoint
        Public X As Integer
        Public Y As Integer
    End Structure

    ''' <summary>
    ''' Mirrors the native message record field by field in sequential order, so GetMessage can
    ''' fill it in place and DispatchMessage can read it back.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure WindowMessage
        Public Handle As IntPtr
        Public Message As UInteger
        Public WParam As IntPtr
        Public LParam As IntPtr
        Public Time As UInteger
        Public PointX As Integer
        Public PointY As Integer
        Public Reserved As UInteger
    End Structure

    <DllImport("user32.dll", ExactSpelling:=True)>
    Private Function GetSystemMetrics(index As Integer) As Integer
    End Function

    ''' <summary>
    ''' SetLastError lets RunMessageLoop read the native error code with
    ''' Marshal.GetLastWin32Error when this returns -1.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetMessageW", ExactSpelling:=True, SetLastError:=True)>
    Private Function GetMessage(ByRef message As WindowMessage, handle As IntPtr, minimum As UInteger, maximum As UInteger) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="DispatchMessageW", ExactSpelling:=True)>
    Private Function DispatchMessage(ByRef message As WindowMessage) As IntPtr
    End Function

    ''' <summary>
    ''' Posts a quit message to the calling thread's queue; GetMessage then returns 0 and
    ''' RunMessageLoop exits.
    ''' </summary>
    <DllImport("user32.dll", ExactSpelling:=True)>
    Public Sub PostQuitMessage(exitCode As Integer)
    End Sub

    <DllImport("user32.dll", ExactSpelling:=True)>
    Public Function SetForegroundWindow(window As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", ExactSpelling:=True)>
    Public Function GetForegroundWindow() As IntPtr
    End Function

    <DllImport("user32.dll", ExactSpelling:=True)>
    Public Function SetFocus(window As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", ExactSpelling:=True)>
    Public Function SetWindowPos(window As IntPtr, insertAfter As IntPtr, x As Integer, y As Integer, width As Integer, height As Integer, flags As UInteger) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="PostMessageW", ExactSpelling:=True)>
    Public Function PostMessage(window As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", ExactSpelling:=True)>
    Public Function IsWindowVisible(window As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", ExactSpelling:=True)>
    Public Function IsIconic(window As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", ExactSpelling:=True)>
    Public Function InvalidateRect(window As IntPtr, bounds As IntPtr, eraseBackground As Boolean) As Boolean
    End Function

    <DllImport("user32.dll", ExactSpelling:=True)>
    Public Function SetCapture(window As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", ExactSpelling:=True)>
    Public Function GetCapture() As IntPtr
    End Function

    <DllImport("user32.dll", ExactSpelling:=True)>
    Public Function ReleaseCapture() As Boolean
    End Function

    <DllImport("user32.dll", ExactSpelling:=True)>
    Public Function SetCursor(cursor As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="LoadCursorW", ExactSpelling:=True)>
    Public Function LoadCursor(instance As IntPtr, cursor As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", ExactSpelling:=True)>
    Public Function ScreenToClient(window As IntPtr, ByRef point As NativePoint) As Boolean
    End Function

    <DllImport("user32.dll", ExactSpelling:=True)>
    Public Function MapWindowPoints(fromWindow As IntPtr, toWindow As IntPtr, ByRef point As NativePoint, pointCount As UInteger) As Integer
    End Function

    ''' <summary>
    ''' Returns zero when no timer is created; SetLastError keeps the cause readable through
    ''' Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("user32.dll", ExactSpelling:=True, SetLastError:=True)>
    Public Function SetTimer(window As IntPtr, timerId As UIntPtr, interval As UInteger, callback As IntPtr) As UIntPtr
    End Function

    <DllImport("user32.dll", ExactSpelling:=True)>
    Public Function KillTimer(window As IntPtr, timerId As UIntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Unicode marshaling sends text and title as UTF-16, which the W entry point expects;
    ''' ExactSpelling stops any A or W suffix lookup, hence the explicit entry name.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="MessageBoxW", ExactSpelling:=True, CharSet:=CharSet.Unicode)>
    Public Function MessageBox(window As IntPtr, text As String, title As String, options As UInteger) As Integer
    End Function

    ''' <summary>
    ''' The origin is always 0,0, so on a 1920 by 1080 primary screen this returns (0, 0, 1920,
    ''' 1080).
    ''' </summary>
    Public Function PrimaryScreenBounds() As Drawing.Rectangle
        Return New Drawing.Rectangle(0, 0, GetSystemMetrics(ScreenWidthMetric), GetSystemMetrics(ScreenHeightMetric))
    End Function

    Public Sub RunMessageLoop()
        Dim message As New WindowMessage()
        While True
            ' Blocks until a message for this thread arrives; the zero handle and zero range
            ' filters accept every window and message number.
            Dim name As Integer = GetMessage(message, IntPtr.Zero, 0UI, 0UI)
            ' Zero means a quit message was retrieved, so the loop ends and control returns to
            ' the caller.
            If name = 0 Then
                Exit While
            End If

            ' A value of -1 signals a native failure, which is raised as a Win32Exception
            ' carrying the last error code.
            If name = -1 Then
                Throw New ComponentModel.Win32Exception(Marshal.GetLastWin32Error())
            End If

            DispatchMessage(message)
        End While
    End Sub
End Module
