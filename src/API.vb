Imports System.Runtime.InteropServices

Public Class API

#Region " Variables "
    Private Declare Auto Function pfFindWindow Lib "user32" Alias "FindWindow" (<MarshalAs(UnmanagedType.LPTStr)> ByVal lpClassName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpWindowName As String) As Integer

    Private Declare Auto Function pfFindWindowEx Lib "user32" Alias "FindWindowEx" (ByVal hWnd1 As Integer, ByVal hWnd2 As Integer, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpsz1 As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpsz2 As String) As Integer

    Private Declare Auto Function pfGetParent Lib "user32.dll" Alias "GetParent" (ByVal hwnd As Integer) As Integer

    Private Declare Auto Function pfGetWindowText Lib "user32" Alias "GetWindowText" (ByVal hwnd As Integer, ByVal lpString As String, ByVal cch As Integer) As Integer

    Private Declare Auto Function pfMoveWindow Lib "user32.dll" Alias "MoveWindow" (ByVal hwnd As Integer, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal bRepaint As Integer) As Integer

    Private Declare Auto Function pfPostMessage Lib "user32.dll" Alias "PostMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    Private Declare Auto Function pfSendMessage Lib "user32.dll" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    Private Declare Auto Function pfSendMessageByString Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Integer

    Private Declare Auto Function pfSetParent Lib "user32.dll" Alias "SetParent" (ByVal hWndChild As Integer, ByVal hWndNewParent As Integer) As Integer

    Private Declare Auto Function pfSetWindowPos Lib "user32.dll" Alias "SetWindowPos" (ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer

    Private Declare Auto Function pfSetWindowText Lib "user32.dll" Alias "SetWindowTextA" (ByVal hwnd As Integer, ByVal lpString As String) As Integer

    Private Declare Auto Function pfShowWindow Lib "user32.dll" Alias "ShowWindow" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer


    Private Declare Sub keybd_event Lib "user32.dll" Alias "keybd_event" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Long, ByVal dwExtraInfo As Long)
#End Region

#Region " SearchWindow "
    Private moTmpClassName As String
    Private moTmpWindowName As String
#End Region

#Region " Singleton implementation "
    Private Shared _instance As API

    ''' <summary>
    ''' Passing True makes this object the shared instance, replacing any earlier one. Handlers
    ''' for WindowFound must be attached to the same object that calls SearchWindow.
    ''' </summary>
    Public Sub New(Optional ByVal RegisterAsMainInstance As Boolean = False)
        If RegisterAsMainInstance Then _instance = Me
    End Sub

    Public Shared ReadOnly Property instance() As API
        Get
            ' This lazily creates one instance when none has been registered.
            If _instance Is Nothing Then
                _instance = New API
            End If
            Return _instance
        End Get
    End Property
#End Region

#Region " Functions "
    Public Function FindWindow(ByVal ClassName As String, ByVal WindowName As String) As Integer
        Return pfFindWindow(ClassName, WindowName)
    End Function

    Public Function FindWindowEx(ByVal hwndParent As Integer, ByVal hwndChild As Integer, ByVal ClassName As String, ByVal WindowName As String) As Integer
        Return pfFindWindowEx(hwndParent, hwndChild, ClassName, WindowName)
    End Function

    ''' <summary>
    ''' Passing the previous child as the second FindWindowEx argument continues the
    ''' enumeration. This yields only direct children, in z-order. An empty list means no
    ''' children or an invalid parent.
    ''' </summary>
    Public Function GetChildrenOfParent(ByVal lHwndParent As Integer) As ArrayList
        Dim lHwndChildren As Integer = 0
        Dim aResult As New ArrayList

        lHwndChildren = pfFindWindowEx(lHwndParent, lHwndChildren, Nothing, Nothing)
        While lHwndChildren <> 0
            Try
                aResult.Add(lHwndChildren)
                lHwndChildren = pfFindWindowEx(lHwndParent, lHwndChildren, Nothing, Nothing)
            Catch
                ' On an exception, the handles collected so far are returned instead of an
                ' error.
                Return aResult
            End Try
        End While

        Return aResult
    End Function

    Public Function Getparent(ByVal hwndChild As Integer) As Integer
        Return pfGetParent(hwndChild)
    End Function

    Public Function GetWindowText(ByVal hwnd As Integer) As String
        ' The buffer holds 255 characters, so longer titles come back cut to what fits.
        Dim lpString As String = New String(Chr(0), 255)
        Dim lResult As Integer
        lResult = pfGetWindowText(hwnd, lpString, lpString.Length)
        ' The result is the number of characters copied. For example, the title "Emulator"
        ' gives 8, and Substring(0, 8) drops the trailing null padding. Zero, which covers an
        ' empty title or a failed call, yields "".
        If lResult > 0 AndAlso lResult <= lpString.Length Then
            Return lpString.Substring(0, lResult)
        Else
            Return ""
        End If
    End Function

    Public Function MoveWindow(ByVal hwnd As Integer, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal repaint As Boolean) As Integer
        ' True becomes 1 and False becomes 0.
        Return pfMoveWindow(hwnd, x, y, width, height, Convert.ToInt32(repaint))
    End Function

    Public Function PostMessage(ByVal hwnd As Integer, ByVal Msg As API._WM, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Return pfPostMessage(hwnd, Msg, wParam, lParam)
    End Function

    ''' <summary>
    ''' This always returns 0. The handle arrives later through WindowFound, raised from a
    ''' background thread.
    ''' </summary>
    Public Function SearchWindow(ByVal ClassName As String, ByVal WindowName As String, ByVal SearchPriority As System.Threading.ThreadPriority) As Integer
        ' The search thread reads these fields on every pass, so a later SearchWindow call
        ' also changes what a search already running looks for.
        moTmpClassName = ClassName
        moTmpWindowName = WindowName
        Dim searchThread As New System.Threading.Thread(AddressOf SearchWindowThread)
        ' As a background thread it does not keep the process alive, which matters because the
        ' loop below has no timeout.
        searchThread.IsBackground = True
        searchThread.Priority = SearchPriority
        searchThread.Start()
        Return 0
    End Function

    ''' <summary>
    ''' This polls every 10 ms until FindWindow returns a non-zero handle. WindowFound then runs
    ''' on this worker thread, so Windows Forms handlers must marshal to the UI thread before
    ''' touching controls.
    ''' </summary>
    Private Sub SearchWindowThread()
        Dim result As Integer
        Do
            result = pfFindWindow(moTmpClassName, moTmpWindowName)
            System.Threading.Thread.Sleep(10)
        Loop Until result <> 0
        RaiseEvent WindowFound(result)

    End Sub

    Public Function SendMessage(ByVal hwnd As Integer, ByVal Msg As API._WM, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Return pfSendMessage(hwnd, Msg, wParam, lParam)
    End Function

    Public Function SetParent(ByVal hwndChild As Integer, ByVal hwndNewParent As Integer) As Integer
        Return pfSetParent(hwndChild, hwndNewParent)
    End Function

    ''' <summary>
    ''' The _SWP flags combine with Or.
    ''' </summary>
    Public Function SetWindowPos(ByVal hwnd As Integer, ByVal hWndInsertAfter As API._HWND, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal wFlags As API._SWP) As Integer
        Return pfSetWindowPos(hwnd, hWndInsertAfter, x, y, width, height, wFlags)
    End Function

    Public Function ShowWindow(ByVal hwnd As Integer, ByVal CmdShow As Integer) As Integer
        Return pfShowWindow(hwnd, CmdShow)
    End Function
#End Region

#Region " Types "
    Enum _HWND
        HWND_BOTTOM = 1
        HWND_NOTOPMOST = -2
        HWND_TOP = 0
        HWND_TOPMOST = -1
    End Enum


    ''' <summary>
    ''' Some names share a value: DRAWFRAME and FRAMECHANGED are both &amp;H20, and
    ''' NOOWNERZORDER and NOREPOSITION are both &amp;H200. The pairs cannot be told apart once
    ''' combined.
    ''' </summary>
    Enum _SWP
        SWP_ASYNCWINDOWPOS = &H4000
        SWP_DEFERERASE = &H2000
        SWP_DRAWFRAME = &H20
        SWP_FRAMECHANGED = &H20
        SWP_HIDEWINDOW = &H80
        SWP_NOACTIVATE = &H10
        SWP_NOCOPYBITS = &H100
        SWP_NOMOVE = &H2
        SWP_NOOWNERZORDER = &H200
        SWP_NOREDRAW = &H8
        SWP_NOREPOSITION = &H200
        SWP_NOSENDCHANGING = &H400
        SWP_NOSIZE = &H1
        SWP_NOZORDER = &H4
        SWP_SHOWWINDOW = &H40
    End Enum


    Enum _WM
        WM_CHAR = &H102
        WM_CLOSE = &H10
        WM_COMMAND = &H111
        WM_LBUTTONDOWN = &H201
        WM_LBUTTONUP = &H202
        WM_MOUSEACTIVATE = &H21
    End Enum
#End Region

#Region " Events "
    Public Delegate Sub WindowFoundEventHandler(ByVal hwnd As Integer)
    Public Event WindowFound As WindowFoundEventHandler
#End Region
End Class
