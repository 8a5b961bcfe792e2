''' <summary>
''' Finds a top-level window titled Logger32 through user32 calls and, once found, registers a named
''' window message and posts it to that window with this program's handle GhW. Module-level fields
''' hold state shared with FrmMain: while the window is missing, FrmMain's timer is started with
''' isLogger32Interval as its interval, and it is disabled once the window appears.
''' </summary>
Module Module1
    Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hwnd As IntPtr, ByVal wmsg As IntPtr, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As IntPtr, ByVal wParam As IntPtr, ByVal lParam As String) As IntPtr
    Declare Function FindWindow Lib "user32" Alias "FindWindowA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    Declare Function RegisterWindowMessage Lib "user32" Alias "RegisterWindowMessageA" (ByVal lpString As String) As IntPtr
    Declare Function CallWindowProc Lib "user32" Alias "CallWindowProcA" (ByVal lpPrevWndFunc As Integer, ByVal hwnd As Integer, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Public Const GWL_WNDPROC As Short = (-4)
    ''' <summary>
    ''' Sent as lParam of the posted message, so whatever handle it holds when connectToLogger32
    ''' runs is what Logger32 receives.
    ''' </summary>
    Public GhW As IntPtr
    Public L32Msg As IntPtr
    Public L32hWnd As IntPtr
    Public tBuffer As String
    Public Connected As Boolean
    ''' <summary>
    ''' Used as FrmMain.Timer's interval in milliseconds, so it needs to be at least 1.
    ''' </summary>
    Public isLogger32There As Short
    Public rejectRetry As Short
    Public Logger32TextBoxhWnd As IntPtr
    Public RadioInUse As String
    Public FileName As String
    Public FileTitle As String
    Public strCall As String
    Public posCall As Integer
    Public lenCall As Integer
    Public strSplitArray() As String
    Public strLine As String
    Public myFont As Object
    Public myForeColor As Object
    Public myBackColor As Object

    Public Sub connectToLogger32()
        ' vbNullString passes no class name, so only the window title is matched.
        L32hWnd = FindWindow(vbNullString, "Logger32")
        With FrmMain
            If L32hWnd = 0 Then
                .Label6.Text = "Logger32 not found"
                .Timer.Interval = isLogger32There
                .Timer.Enabled = True
            Else
                .Timer.Enabled = False
                .Label6.Text = "Found Logger32 !!!"
                tBuffer = "Logger32 1"
                ' The same string yields the same message number in every process, so both
                ' programs agree on it.
                L32Msg = RegisterWindowMessage("Logger32 1")
                ' PostMessage queues the message and returns without waiting for Logger32 to
                ' handle it.
                PostMessage(L32hWnd, L32Msg, 1, GhW)
            End If
        End With
    End Sub

End Module
