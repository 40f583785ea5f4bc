' Window state helpers: which window is active/foreground, bring a window to the top, minimise or restore without focus.
Imports System.Runtime.InteropServices
Imports OM.Common

Public Module WinMod
    ''' <summary>
    ''' ShowWindow command 4 shows the window at its last size and place without activating it.
    ''' Command 7 minimises it without activating it.
    ''' </summary>
    Private Const SW_SHOWNOACTIVATE As Integer = 4
    Private Const SW_SHOWMINNOACTIVE As Integer = 7

    <DllImport("user32.dll")>
    Private Function GetForegroundWindow() As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Handle of the foreground window; where user32 is missing, the handle of the active form of this program.
    ''' </summary>
    Public Function GetForegroundwindowHandle() As IntPtr
        Try
            ' Only a missing user32 or a missing entry point falls back to this program's active
            ' form. Any other exception propagates.
            Return GetForegroundWindow()
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return GetActiveWindowHandle()
        End Try
    End Function

    Public Function GetActiveWindowHandle() As IntPtr
        Dim f As Form = Form.ActiveForm
        ' Form.ActiveForm sees only this program's forms, so Zero is returned while another
        ' program is active.
        If f Is Nothing Then Return IntPtr.Zero
        Return f.Handle
    End Function

    Public Function IsActiveWindow(handle As IntPtr) As Boolean
        Try
            ' A zero handle is never reported active, even when the foreground lookup also gives
            ' Zero.
            Return handle <> IntPtr.Zero AndAlso GetForegroundwindowHandle() = handle
        Catch ex As Exception
            Func.LogData(ex)
            Return False
        End Try
    End Function

    Public Function IsActiveMainWindow() As Boolean
        Try
            ' IsHandleCreated is checked first so that reading Handle does not create the main
            ' window's handle.
            Return My.Forms.frmMain.IsHandleCreated AndAlso IsActiveWindow(My.Forms.frmMain.Handle)
        Catch ex As Exception
            Func.LogData(ex)
            Return False
        End Try
    End Function

    Public Function IsWindowMinimized(state As FormWindowState) As Boolean
        Return state = FormWindowState.Minimized
    End Function

    Public Sub MakeWindowTop(handle As IntPtr)
        Try
            SetForegroundWindow(handle)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            ' The fallback reaches only this program's forms, found by their handle. Any other
            ' handle does nothing.
            Dim f As Form = TryCast(Control.FromHandle(handle), Form)
            If f IsNot Nothing Then f.Activate()
        End Try
    End Sub

    Public Sub MakeWindowTop(handle As Long)
        ' New IntPtr with a Long throws OverflowException in a 32-bit process for a value outside
        ' the 32-bit range.
        MakeWindowTop(New IntPtr(handle))
    End Sub

    ''' <summary>Shows the window minimized or normal without taking the focus.</summary>
    Public Sub ExShowWindow(ByVal hWnd As IntPtr, ByVal style As AppWinStyle)
        ' Only the two no-focus styles are handled. Any other AppWinStyle throws
        ' ArgumentOutOfRangeException.
        Select Case style
            Case AppWinStyle.MinimizedNoFocus
                SetMinimizedNoFocusWindow(hWnd)
            Case AppWinStyle.NormalNoFocus
                SetNormalNoFocusWindow(hWnd)
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(style), style, "Only the no-focus styles are supported.")
        End Select
    End Sub

    Public Sub ExShowWindow(ByVal hWnd As Long, ByVal style As AppWinStyle)
        ExShowWindow(New IntPtr(hWnd), style)
    End Sub

    Public Sub SetMinimizedNoFocusWindow(handle As IntPtr)
        ShowNoFocus(handle, SW_SHOWMINNOACTIVE, FormWindowState.Minimized)
    End Sub

    Public Sub SetNormalNoFocusWindow(handle As IntPtr)
        ShowNoFocus(handle, SW_SHOWNOACTIVATE, FormWindowState.Normal)
    End Sub

    Private Sub ShowNoFocus(handle As IntPtr, cmd As Integer, state As FormWindowState)
        Try
            ShowWindow(handle, cmd)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            ' Without user32, the form itself is shown if it is hidden and then given the
            ' requested window state.
            Dim f As Form = TryCast(Control.FromHandle(handle), Form)
            If f IsNot Nothing Then
                If Not f.Visible Then f.Show()
                f.WindowState = state
            End If
        End Try
    End Sub
End Module
