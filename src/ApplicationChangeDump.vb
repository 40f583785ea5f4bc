' Redirects mouse-wheel messages to the registered control or embedded browser under the pointer,
' so scrolling works without first clicking to focus it. Attach hooks mouse enter and leave
' events, or document mouse move and leave events, which record the hovered, unfocused target in
' the single shared instance. The application-wide message filter reads that target on each wheel
' message and resends the message to the target's window handle. A browser is matched through its
' document title, which Attach sets to the caller's key and which also keys the table of inner
' browser window handles. A second class connects, disconnects or sends idle status as network
' availability and the session lock state change.
Imports System.Net.NetworkInformation
Imports Microsoft.Win32
Imports OM
Imports OM.Common
Imports OM.Packet.protocol.client

Public Class MouseWheelRedirector
    Implements IMessageFilter

    Private Shared _key As String
    ''' <summary>
    ''' The hovered, unfocused control that wheel messages are resent to; it is cleared on leave,
    ''' dispose, detach or a filter failure.
    ''' </summary>
    Private currentControl As Control

    ''' <summary>
    ''' Hovered, unfocused browser document; when set, it takes precedence over currentControl in
    ''' PreFilterMessage.
    ''' </summary>
    Private currentWebDocument As HtmlDocument

    ''' <summary>
    ''' Created lazily by Active and kept after deactivation, so delegates bound by Attach still
    ''' match the same target in Detach.
    ''' </summary>
    Private Shared instance As MouseWheelRedirector = Nothing

    ''' <summary>
    ''' Maps each browser key, which is also its document title, to the last window handle found by
    ''' the FindWindowEx chain in Attach.
    ''' </summary>
    Private Shared _webBrowserHashtable As Hashtable = New Hashtable()


    Private Shared _active As Boolean = False

#Region " Redirector Control Methods "
    Private Const WM_MOUSEWHEEL As Integer = &H20A

    Private Declare Function SendMessage Lib "user32.dll" Alias _
    "SendMessage" (ByVal hWnd As IntPtr, ByVal msg As Integer, _
      ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Declare Function FindWindowEx Lib "user32.dll" (ByVal hwndParent As IntPtr, ByVal hwndChildAfter As IntPtr, _
                                                    ByVal className As String, ByVal windowName As String) As IntPtr

    Public Shared Property Active() As Boolean
        Get
            Return _active
        End Get
        Set(value As Boolean)
            ' The filter list is touched only on a real change, so setting True twice does not
            ' register the filter twice.
            If _active <> value Then
                _active = value
                If _active Then
                    If instance Is Nothing Then
                        instance = New MouseWheelRedirector()
                    End If
                    Application.AddMessageFilter(instance)
                Else
                    If instance IsNot Nothing Then
                        Application.RemoveMessageFilter(instance)
                    End If
                End If
            End If
        End Set
    End Property

    Public Shared Sub Attach(ByVal control As Control)
        Try
            ' Activating first guarantees that instance exists before its methods are bound as
            ' delegates below.
            If Not _active Then
                Active = True
            End If
            AddHandler control.MouseEnter, AddressOf instance.ControlMouseEnter
            AddHandler control.MouseLeave, AddressOf instance.ControlMouseLeaveOrDisposed
            AddHandler control.Disposed, AddressOf instance.ControlMouseLeaveOrDisposed
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub Detach(ByVal control As Control)
        Try
            If instance Is Nothing Then
                Return
            End If
            RemoveHandler control.MouseEnter, AddressOf instance.ControlMouseEnter
            RemoveHandler control.MouseLeave, AddressOf instance.ControlMouseLeaveOrDisposed
            RemoveHandler control.Disposed, AddressOf instance.ControlMouseLeaveOrDisposed
            ' Clears the target so a later wheel message is not sent to a detached control.
            If instance.currentControl Is control Then
                instance.currentControl = Nothing
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub Attach(key As String, control As WebBrowser)
        If Not _active Then
            Active = True
        End If
        Try
            If control.IsDisposed Then Return
            ' A key that is already attached is detached first, since Hashtable.Add throws on a
            ' duplicate key.
            If _webBrowserHashtable.Contains(key) Then
                Detach(key, control)
            End If

            Dim doc As HtmlDocument = control.Document
            ' The title doubles as the lookup key PreFilterMessage uses to find this browser's
            ' handle, so it must equal key.
            doc.Title = key
            _key = key

            ' Walks down the native window tree from the WebBrowser handle; each call takes the
            ' first child of the named class under the previous handle.
            Dim ptr As IntPtr = control.Handle
            ptr = FindWindowEx(ptr, (IntPtr.Zero), "Shell Embedding", vbNullString)
            ptr = FindWindowEx(ptr, (IntPtr.Zero), "Shell DocObject View", vbNullString)
            ptr = FindWindowEx(ptr, (IntPtr.Zero), "Internet Explorer_Server", vbNullString)
            AddHandler doc.MouseMove, AddressOf instance.webControl_MouseMove
            AddHandler doc.MouseLeave, AddressOf instance.webControl_MouseLeave
            _webBrowserHashtable.Add(key, ptr)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub Detach(key As String, control As WebBrowser)
        Try
            ' The entry is removed before the early returns, so a disposed or documentless browser
            ' still loses its handle mapping.
            If _webBrowserHashtable.ContainsKey(key) Then
                _webBrowserHashtable.Remove(key)
            End If

            If instance Is Nothing Then Return
            If control Is Nothing OrElse control.IsDisposed Then Return
            If control.Document Is Nothing Then Return

            Dim doct As HtmlDocument = control.Document
            RemoveHandler doct.MouseMove, AddressOf instance.webControl_MouseMove
            RemoveHandler doct.MouseLeave, AddressOf instance.webControl_MouseLeave
            ' This clears the target regardless of which document was current, so no browser gets
            ' redirected wheel input until the pointer moves over one again.
            instance.currentWebDocument = Nothing
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Function webControl_MouseMove(sender As Object, e As HtmlElementEventArgs) As Boolean
        Try
            Dim doc As HtmlDocument = CType(sender, HtmlDocument)
            ' A focused document already receives wheel input itself, so it is recorded only while
            ' unfocused; moving over it after it gains focus clears the target.
            If Not doc.Focused Then
                currentWebDocument = doc
            Else
                currentWebDocument = Nothing
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

    Private Function webControl_MouseLeave(sender As Object, e As System.Windows.Forms.HtmlElementEventArgs) As Boolean
        Try
            ' Clears only if the leaving document is the recorded one, so a leave event from
            ' another browser does not cancel the current target.
            If currentWebDocument Is sender Then
                Dim doc As Object = CType(sender, HtmlDocument)
                currentWebDocument = Nothing
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Function

#End Region

#Region " Constructor and Singleton code "
    Private Sub New()

    End Sub

#End Region

#Region " Control event handles "

    Private Sub ControlMouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        Dim control As Control = CType(sender, Control)
        ' Same focus rule as the browser handler: redirect only to an unfocused control.
        If Not control.Focused Then
            currentControl = control
        Else
            currentControl = Nothing
        End If
    End Sub

    Private Sub ControlMouseLeaveOrDisposed(ByVal sender As Object, ByVal e As EventArgs)
        ' The identity check keeps a late leave or dispose event from an earlier control from
        ' clearing a newer target.
        If currentControl Is sender Then
            currentControl = Nothing
        End If
    End Sub

#End Region

#Region " IMessageFilter implementation "

    Public Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage
        Try
            ' With no hovered target, every message passes through untouched.
            If currentControl Is Nothing AndAlso currentWebDocument Is Nothing Then
                Return False
            End If

            If m.Msg = WM_MOUSEWHEEL Then
                ' A browser target wins; for example, a document titled "chat1" resolves to the
                ' handle that Attach stored under key "chat1".
                If currentWebDocument IsNot Nothing Then
                    Dim wnd As HtmlDocument = CType(currentWebDocument, HtmlDocument)
                    SendMessage(CType(_webBrowserHashtable(currentWebDocument.Title), IntPtr), m.Msg, m.WParam, m.LParam)
                Else
                    SendMessage(currentControl.Handle, m.Msg, m.WParam, m.LParam)
                End If
                ' Returning True swallows the original wheel message so the focused control does
                ' not scroll as well.
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' On any failure, both targets are dropped and the function returns its default False,
            ' letting the message continue normally.
            currentWebDocument = Nothing
            currentControl = Nothing
        End Try
    End Function
#End Region

End Class


Public Class NetworkSessionChanges
    ''' <summary>
    ''' Both events are static, so each call adds another subscription and handlers would run once
    ''' per call.
    ''' </summary>
    Public Shared Sub Init()
        AddHandler NetworkChange.NetworkAvailabilityChanged, AddressOf NetworkChange_NetworkAvailabilityChanged
        AddHandler SystemEvents.SessionSwitch, AddressOf SystemEvents_SessionSwitch
    End Sub

    Private Shared Sub NetworkChange_NetworkAvailabilityChanged(sender As Object, e As NetworkAvailabilityEventArgs)
        Try
            LogData("NetworkChange_NetworkAvailabilityChanged: " & e.IsAvailable & ", " & ExClient.Client.XmppConnectionState)
            ' Available triggers a connect attempt and unavailable closes the connection; both go
            ' through DoConnect's guards.
            DoConnect(e.IsAvailable)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Private Shared Sub SystemEvents_SessionSwitch(sender As Object, e As SessionSwitchEventArgs)

        If e.Reason = SessionSwitchReason.SessionLock Then
            ExClient.Client.IsSystemLocked = True
            ' On lock, idle status is sent only when the status is Busy or NULL; other statuses
            ' are left alone.
            If ExClient.Client.UserStatus = ShowType.Busy OrElse ExClient.Client.UserStatus = ShowType.NULL Then
                SystemIdleTimer.SendIdleStatus()
            End If
        ElseIf e.Reason = SessionSwitchReason.SessionUnlock Then
            ExClient.Client.IsSystemLocked = False
            ' Unlock reconnects only if the client is not already authenticated.
            If Not ExClient.Client.Authenticated Then
                DoConnect(True)
            End If
        End If
    End Sub

    Private Shared Sub DoConnect(val As Boolean)
        Try
            If val = True Then
                ' Connecting requires a stored username and password; without them, an
                ' availability change does nothing.
                If Not ExClient.Client.Authenticated AndAlso Not String.IsNullOrEmpty(ExClient.Client.Username) AndAlso Not String.IsNullOrEmpty(ExClient.Client.Password) Then
                    ExClient.Client.Connect()
                End If
            Else
                ' Closing is skipped when not authenticated, so repeated offline events do not
                ' close the connection twice.
                If ExClient.Client.Authenticated Then
                    ExClient.Client.CloseConnection()
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
End Class
