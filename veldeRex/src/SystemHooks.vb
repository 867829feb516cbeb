' Windows CE native calls for window placement, taskbar visibility and single-instance detection.
' GetHWnd finds a control's native handle through mouse capture, and SetFullScreen, CenterScreen
' and UnsetFullScreen pass that handle to MoveWindow. The taskbar is found by window class and
' moved partly or wholly off the bottom of a 240 by 320 screen. All placement uses fixed pixel
' coordinates.
Imports System.Runtime.InteropServices
Public Class SystemHooks

    <Flags()> _
    Public Enum FullScreenFlags
        SwHide = 0
        ShowTaskbar = 1
        HideTaskbar = 2
        ShowSipButton = 4
        HideSipButton = 8
        SwRestore = 9
        ShowStartIcon = 16
        HideStartIcon = 32
    End Enum

    Private Declare Function GetCapture Lib "CoreDll.Dll" () As IntPtr
    Private Declare Function SetCapture Lib "CoreDll.Dll" (ByVal IhWnd As IntPtr) As IntPtr
    Private Declare Function SHFullScreen Lib "aygshell.dll" Alias "SHFullScreen" (ByVal hwnd As IntPtr, ByVal state As Integer) As Boolean
    Private Declare Function FindWindowW Lib "coredll.dll" (<MarshalAs(UnmanagedType.LPWStr)> ByVal lpClass As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpWindow As String) As IntPtr
    Private Declare Function MoveWindow Lib "coredll.dll" (ByVal hwnd As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal l As Integer, ByVal repaint As Integer) As IntPtr
    Private Declare Function RegisterWindowMessage Lib "CoreDll.Dll" (ByVal lpString As String) As Integer
    Private Declare Function GetLastError Lib "CoreDll.Dll" () As Integer
    Private Declare Unicode Function CreateMutex Lib "CoreDll.Dll" Alias "CreateMutexW" (ByVal lpMutexAttributes As IntPtr, ByVal InitialOwner As Boolean, ByVal MutexName As String) As Integer

    ''' <summary>
    ''' CenterScreen uses these as the area to center within.
    ''' </summary>
    Private Const SCREEN_HEIGHT As Integer = 311
    Private Const SCREEN_WIDTH As Integer = 244
    Private Const ERROR_ALREADY_EXISTS As Integer = 183

    ''' <summary>
    ''' Setting Capture to True makes the control's window the capture window, so GetCapture returns
    ''' its handle. The capture window from before the call is then restored.
    ''' </summary>
    Public Shared Function GetHWnd(ByVal c As System.Windows.Forms.Control) As IntPtr
        Dim hwnd As IntPtr
        'see http://msdn.microsoft.com/library/deflt/ms646261.aspx
        hwnd = GetCapture()
        c.Capture = True
        Dim ret As IntPtr = GetCapture()
        c.Capture = False
        SetCapture(hwnd)
        Return ret
    End Function
    Public Shared Sub SetFullScreen(ByVal c As System.Windows.Forms.Control)
        Try
            Dim ret As IntPtr = GetHWnd(c)
            ' 240 by 320 covers the whole screen, including the taskbar strip. Any exception is
            ' swallowed, leaving the window where it was.
            MoveWindow(ret, 0, 0, 240, 320, 1)
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub CenterScreen(ByVal c As System.Windows.Forms.Control, ByVal width As Integer, ByVal height As Integer)
        Dim wnd As IntPtr = GetHWnd(c)
        ' VB's / is floating-point division, and assigning to Integer rounds half to even. For
        ' example, height 100 gives 155.5 - 50 = 105.5, which becomes 106.
        Dim y As Integer = SCREEN_HEIGHT / 2 - height / 2
        Dim x As Integer = SCREEN_WIDTH / 2 - width / 2

        MoveWindow(wnd, x, y, width, height, 1)

    End Sub

    Public Shared Sub HideTaskbar()
        Dim wnd As IntPtr = FindWindowW("HHTaskBar", Nothing)
        ' y = 320 puts the 18-pixel bar just below a 320-pixel screen. ShowTaskbar puts it back at
        ' 302, and UnsetFullScreen sizes windows to end at that line.
        MoveWindow(wnd, 0, 320, 240, 18, 1)
    End Sub

    Public Shared Sub ShowTaskbar()
        Dim wnd As IntPtr = FindWindowW("HHTaskBar", Nothing)
        MoveWindow(wnd, 0, 302, 240, 18, 1)
    End Sub

    Public Shared Sub UnsetFullScreen(ByVal c As System.Windows.Forms.Control)
        Dim ret As IntPtr = GetHWnd(c)
        MoveWindow(ret, 0, 0, 240, 302, 1)
    End Sub

    Public Shared Function IsInstanceRunning() As Boolean
        Dim appName As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
        ' A named mutex that already exists still returns a handle, with ERROR_ALREADY_EXISTS as
        ' the last error, which Declare keeps for Marshal.GetLastWin32Error. The handle is never
        ' closed, so the name stays taken while this process runs. The name is the assembly name,
        ' so any program with that assembly name counts as an instance.
        If CreateMutex(IntPtr.Zero, True, appName) Then
            Return (Marshal.GetLastWin32Error() = ERROR_ALREADY_EXISTS)
        Else
            Return False
        End If
    End Function

End Class
