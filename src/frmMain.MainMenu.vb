' Main-window code that handles menu commands, shutdown and sign-out, connection status display,
' reconnect timing and window sizing. Exit and sign-out share one path: CloseForms drains every
' tracked child-form collection and signs off plugins, and then the connection is closed. A
' one-second timer, driven by StartTimer and EndTimer, keeps a countdown in lblUsername.Tag and an
' attempt count in ServerReconnecting. While lblServer.Tag is "D" it retries the connection, and
' in server-less mode it re-announces presence. lblServer.Tag acts as shared state: "S", set by
' sign-out, stops the timer and blocks the log viewer.
Imports OM.Common
Imports OM.RD
Imports OM.ChatCommands
Imports System.Drawing.Drawing2D
Imports OM.Packet
Imports OM.Client
Imports TortaTro.ServerPluginServices
Imports System.IO
Imports OM.File

Partial Public Class frmMain
    Inherits TortaTro.frmResize

#Region "Declarations"

#End Region

#Region "Functions/Methods"

#Region "MainMenu Events"

    ''' <summary>
    ''' Asks for confirmation only when there is no settings database or the "chkGenexit" setting is
    ''' "True". Otherwise the app closes at once. Child forms are closed before the connection, and
    ''' the connection before this window, so chat forms can end voice and video while the client
    ''' still exists.
    ''' </summary>
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Try
            If OMDB Is Nothing OrElse OMDB.GetSettingsValue("chkGenexit", "", False) = "True" Then
                ' _SExit stays True only while the prompt is open and after a Yes answer; a No
                ' answer clears it again.
                _SExit = True
                If MsgBox(ChangeLanguageForText("Are you sure to exit from " & PRODUCT_NAME & "?"), MsgBoxStyle.Question + MsgBoxStyle.YesNo, PRODUCT_NAME) = MsgBoxResult.Yes Then
                    _Exit = True
                    CLOSETAB_CANCEL = True
                    CloseForms()
                    ' Its Disconnected change must not reach this window once closed (Mono still runs queued calls).
                    RemoveHandler _xClient.ServerStatusChange, AddressOf OnServerStatusChange
                    CloseConnection()
                    Me.Close()
                    Application.Exit()
                Else
                    _SExit = False
                    Exit Sub
                End If
            Else
                _Exit = True
                CloseForms()
                RemoveHandler _xClient.ServerStatusChange, AddressOf OnServerStatusChange
                CloseConnection()
                Me.Close()
                Application.Exit()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuSettingsT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSettingsT.Click
        ' SHOWLOGIN is True only when a current main form exists and it is the login form.
        If Not CURRENTMAIN_FORM Is Nothing AndAlso IsLoginForm() Then
            SHOWLOGIN = True
        Else
            SHOWLOGIN = False
        End If
        ShowSettingsForm("", False)
    End Sub

    Private Sub mnuViewLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewLog.Click
        Try
            ' Does nothing when lblServer.Tag is "S" (set by ApplicationSignout) or "SS".
            If lblServer.Tag = "S" OrElse lblServer.Tag = "SS" Then Exit Sub
            frmViewLog.Show()
            ' Restores a minimized log window, because Show alone does not un-minimize it.
            If frmViewLog.WindowState = FormWindowState.Minimized Then
                frmViewLog.WindowState = FormWindowState.Normal
            End If
            frmViewLog.BringToFront()

        Catch ex As Exception
        End Try
    End Sub

    Private Sub mnuReceivedFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuReceivedFiles.Click
        Try
            OpenReceivedFolder()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the menu check and the global flag together, then saves the new checked state so the
    ''' choice persists.
    ''' </summary>
    Private Sub mnuHideWhenMinimized_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHideWhenMinimized.Click
        If mnuHideWhenMinimized.Checked = True Then
            mnuHideWhenMinimized.Checked = False
            HIDE_WHENMINIMIZED = False
        Else
            mnuHideWhenMinimized.Checked = True
            HIDE_WHENMINIMIZED = True
        End If
        OMDB.SaveSettingstoDB("HideWhenMinimized", mnuHideWhenMinimized.Checked)
    End Sub

#End Region

#Region "CloseForms"

    ''' <summary>
    ''' Each collection sits in its own Try, so a failure in one is logged and the remaining
    ''' collections are still closed. Plugins are signed off after the task forms and before the
    ''' property and notification forms.
    ''' </summary>
    Public Sub CloseForms()
        Dim key As String
        Try
            If _settingsFrm IsNot Nothing AndAlso _settingsFrm.Visible Then
                _settingsFrm.Close()
            End If

            If frmViewLog IsNot Nothing AndAlso frmViewLog.Visible Then
                frmViewLog.Close()
            End If
        Catch ex As Exception
            Func.LogData("CloseForms0", ex)
        End Try

        Try
            If ChatForms IsNot Nothing Then
                ' Always takes the first key and removes it before closing, so every pass shrinks
                ' the collection and the loop ends. If Close throws, the loop for that collection
                ' stops and the catch logs it.
                While ChatForms.Keys.Count > 0
                    key = CStr(ChatForms.Keys(0))
                    Dim frm As ChatMaster = DirectCast(ChatForms(key), ChatMaster)
                    ChatForms.Remove(key)
                    ' Voice or video is terminated before the window closes.
                    frm.VoiceVideoTerminate()
                    frm.Close()
                End While
            End If

        Catch ex As Exception
            Func.LogData("CloseForms1", ex)
        End Try
        Try
            ' Here the session is terminated before the entry is removed; the net effect matches
            ' the one-to-one chat loop.
            While GroupChatForms.Keys.Count > 0

                key = CStr(GroupChatForms.Keys(0))
                Dim frm As ChatMaster = DirectCast(GroupChatForms(key), ChatMaster)
                frm.VoiceVideoTerminate()
                GroupChatForms.Remove(key)
                frm.Close()
            End While
        Catch ex As Exception
            Func.LogData("CloseForms2", ex)
        End Try
        Try
            While MailForms.Keys.Count > 0
                key = CStr(MailForms.Keys(0))
                Dim frm As OM.Plugin.Details = DirectCast(MailForms(key), OM.Plugin.Details)
                MailForms.Remove(key)
                frm.Close()
            End While
        Catch ex As Exception
            Func.LogData("CloseForms3", ex)
        End Try
        Try
            While AnnouncementForms.Keys.Count > 0
                key = CStr(AnnouncementForms.Keys(0))
                Dim frm As OM.Plugin.Details = DirectCast(AnnouncementForms(key), OM.Plugin.Details)
                AnnouncementForms.Remove(key)
                frm.Close()
            End While
        Catch ex As Exception
            Func.LogData("CloseForms4", ex)
        End Try
        Try
            While ReminderForms.Keys.Count > 0
                key = CStr(ReminderForms.Keys(0))
                ' Indexing by Keys(0) reads the same entry as indexing by key, because key was
                ' just taken from Keys(0).
                Dim frm As OM.Plugin.Details = DirectCast(ReminderForms.Item(ReminderForms.Keys(0)), OM.Plugin.Details)
                ReminderForms.Remove(key)
                frm.Close()
            End While
        Catch ex As Exception
            Func.LogData("CloseForms5", ex)
        End Try
        Try
            While NotesForms.Keys.Count > 0
                key = CStr(NotesForms.Keys(0))
                Dim frm As OM.Plugin.Details = DirectCast(NotesForms.Item(NotesForms.Keys(0)), OM.Plugin.Details)
                NotesForms.Remove(key)
                frm.Close()
            End While
        Catch ex As Exception
            Func.LogData("CloseForms6", ex)
        End Try
        Try
            While DeskForms.Keys.Count > 0
                key = CStr(DeskForms.Keys(0))
                Dim frm As OM.Plugin.Details = DirectCast(DeskForms.Item(DeskForms.Keys(0)), OM.Plugin.Details)
                DeskForms.Remove(key)
                frm.Close()
            End While
        Catch ex As Exception
            Func.LogData("CloseForms6", ex)
        End Try

        Try
            While TaskForms.Keys.Count > 0
                key = CStr(TaskForms.Keys(0))
                Dim frm As OM.Plugin.Details = DirectCast(TaskForms.Item(TaskForms.Keys(0)), OM.Plugin.Details)
                TaskForms.Remove(key)
                frm.Close()
            End While
        Catch ex As Exception
            Func.LogData("CloseForms7", ex)
        End Try
        ' Runs between the plugin detail forms and the property forms, outside any local Try.
        SignOffPlugins(_plugins)

        Try
            While PropertyForms.Keys.Count > 0
                key = CStr(PropertyForms.Keys(0))
                Dim frm As UserProperties = DirectCast(PropertyForms.Item((key)), UserProperties)
                PropertyForms.Remove(key)
                frm.Close()
            End While
        Catch ex As Exception
            Func.LogData("CloseForms7", ex)
        End Try

        Try
            While ChatBottomForms.Keys.Count > 0
                key = CStr(ChatBottomForms.Keys(0))
                Dim frm As Notification = DirectCast(ChatBottomForms.Item((key)), Notification)
                ChatBottomForms.Remove(key)
                frm.Close()
            End While
        Catch ex As Exception
            Func.LogData("CloseForms7", ex)
        End Try

    End Sub

#End Region

#Region "Timer"

    ''' <summary>
    ''' In server-less mode the UDP listener is started every time. A new one-second timer is
    ''' created only when none exists or the old one is disabled, and never while the system is
    ''' locked.
    ''' </summary>
    Public Sub StartTimer()
        If SERVER_LESS_COMMUNICATION Then
            _udpListener.StartUDPListener()
        End If
        If (_timer Is Nothing) OrElse Not _timer.Enabled Then
            If Not Client().IsSystemLocked Then
                _timer = New Timer
                _timer.Enabled = True
                _timer.Interval = 1000
                AddHandler _timer.Tick, AddressOf TimerElapsed
            End If
        End If
    End Sub

    ''' <summary>
    ''' Also resets the countdown and attempt counter, so the next StartTimer begins a fresh cycle.
    ''' </summary>
    Public Sub EndTimer()
        ResetReconnectingValues()
        If _timer IsNot Nothing Then
            _timer.Enabled = False
            _timer = Nothing
        End If
    End Sub

    Public Sub ResetReconnectingValues()
        ServerReconnecting = 0
        lblUsername.Tag = 0
    End Sub

    ''' <summary>
    ''' Each one-second tick decrements a countdown kept in lblUsername.Tag. Trace from a reset (Tag
    ''' 0): the first tick sets 3 then 2, the second gives 1, and the third reaches 0. At 0 the
    ''' countdown reloads to 10 and ServerReconnecting increments. So the first action runs about 3
    ''' s after a reset and then every 10 ticks. Ticks that do not reach 0 return early.
    ''' </summary>
    Private Sub TimerElapsed()
        Try
            If Val(lblUsername.Tag) = 0 Then lblUsername.Tag = 3
            lblUsername.Tag = Val(lblUsername.Tag) - 1

            If Val(lblUsername.Tag) = 0 Then
                lblUsername.Tag = 10
                ServerReconnecting += 1
                ' Server-less presence cycle. On the first action an "am online" message goes to
                ' the current server. On the third, about 23 s after a reset, the timer stops and
                ' the server search timer takes over. The count still increments when this
                ' condition is false.
                If SERVER_LESS_COMMUNICATION AndAlso IPLUGIN_SERVER IsNot Nothing AndAlso CURRENTMAIN_FORM IsNot Nothing AndAlso Not CURRENTMAIN_FORM.GetType.Equals(GetType(frmLogin)) Then
                    Select Case ServerReconnecting
                        Case 1
                            _udpListener.SendAmOnlineMessage(_xClient.ServerIP, _xClient.ServerPort)
                        Case 3
                            'No response from any of the server, timer is turned off
                            ServerReconnecting = 0
                            EndTimer()
                            _udpListener.StartFindServerTimer()
                            Exit Sub
                    End Select

                End If
            Else
                Exit Sub
            End If

            ' A signed-out state stops the timer for good until StartTimer is called again.
            If lblServer.Tag = "S" Then
                EndTimer()
                Exit Sub
            End If
            If lblServer.Tag = "D" Then 'Lost Connection
                Select Case _xClient.XmppConnectionState
                    ' Only the Disconnected, Timeout and TryAgain states trigger a reconnect; a
                    ' connection already in progress is left alone.
                    Case ConnectionState.Disconnected, ConnectionState.Timeout, ConnectionState.TryAgain
                        ShowRetryIcon(True)
                        _xClient.Connect()
                End Select
            End If
        Catch ex As Exception
            Func.LogData("TimerElapsed", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Swaps the status icon for the retry icon and back. DoEvents paints the change at once,
    ''' before the Connect call that follows in the callers.
    ''' </summary>
    Public Sub ShowRetryIcon(isShow As Boolean)
        lblServer.Visible = Not isShow
        PicRetryIcon.Visible = isShow
        Application.DoEvents()
    End Sub

#End Region

#Region "Offline Message Methods"

    ''' <summary>
    ''' Thin wrapper over SaveOfflineMessage that passes every argument through in order. It also
    ''' inserts a fixed False between sid and isRetryFile for a parameter not exposed here.
    ''' Exceptions are logged and not rethrown.
    ''' </summary>
    Public Sub Saveofflinemsg(ByVal createdTime As Date, ByVal FromID As Long, ByVal ToID As Long, ByVal ToName As String, ByVal FromName As String, ByVal messageId As String, ByVal Message As String, _
    Optional ByVal format As String = "", Optional ByVal subject As String = "", Optional ByVal priority As String = "", Optional ByVal readusers As String = "", Optional ByVal isunread As Boolean = False, Optional ByVal isannouncement As Boolean = False, Optional ByVal ismail As Boolean = False, Optional ByVal isfile As Boolean = False, Optional ByVal filesattached As String = "", Optional ByVal filename As String = "", _
    Optional ByVal filepath As String = "", Optional ByVal filesize As String = "", Optional ByVal filemode As String = "", Optional ByVal pluginid As Long = 0, Optional ByVal autoclose As String = "", Optional ByVal mtype As Boolean = True, Optional ByVal ccusers As String = "", Optional ByVal plugin As String = "", Optional ByVal serverkey As String = "", Optional ByVal ischatroom As Boolean = False, Optional ByVal sid As String = "", Optional ByVal isRetryFile As Boolean = False, Optional replyID As String = "", Optional isAcknowledgement As Boolean = False, Optional isHtml As Boolean = False)
        Try
            SaveOfflineMessage(createdTime, FromID, ToID, ToName, FromName, messageId, Message, format, subject, priority, readusers, isunread, isannouncement, ismail, isfile, filesattached, filename, filepath, filesize, filemode, pluginid, autoclose, mtype, ccusers, plugin, serverkey, ischatroom, sid, False, isRetryFile, replyID, isAcknowledgement, isHtml)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Search Functions"

    Public Function SearchFocusExists() As Boolean
        Return txtSearch.Focused
    End Function

#End Region
    Public Sub SendOfflineMsgFromDB(ByVal userid As Integer)
        'Check if offline messages exists in database for user and send it out!
        Actions.SendOfflineMsgFromDB(userid)
    End Sub
    ''' <summary>
    ''' Reloads the custom statuses before showing the menu, so it reflects current entries. The
    ''' menu opens 20 pixels below the arrow label.
    ''' </summary>
    Private Sub lblPMArrow_Click(sender As Object, e As EventArgs) Handles lblPMArrow.Click
        Try
            frmUsers.LoadCustomStatus()
            frmUsers.mnuCustomStatus.Show(lblPMArrow, New Point(0, 20))
        Catch ex As Exception

        End Try
    End Sub

    Private Sub lblCloseSearch_MouseHover(sender As Object, e As EventArgs) Handles lblCloseSearch.MouseHover
        lblCloseSearch.Image = My.Resources.closegc1
    End Sub

    ''' <summary>
    ''' Restores the idle close image that matches the current theme.
    ''' </summary>
    Private Sub lblCloseSearch_MouseLeave(sender As Object, e As EventArgs) Handles lblCloseSearch.MouseLeave
        If IS_DARK_THEME Then
            lblCloseSearch.Image = My.Resources.closegc2
        Else
            lblCloseSearch.Image = My.Resources.closegc
        End If
    End Sub

    Private Sub mnuSignout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSignout.Click
        ApplicationSignout()
    End Sub

    ''' <summary>
    ''' Stops the timer first so no reconnect tick fires mid sign-out. CLOSETAB_CANCEL is held True
    ''' for the duration.
    ''' </summary>
    Public Sub ApplicationSignout()
        Try
            lblUsername.Text = String.Empty
            CLOSETAB_CANCEL = True
            EndTimer()
            mnuStatusT.Visible = False
            mnuMyProfile.Visible = False
            mnuViewLog.Visible = False
            DeSelectMenuStatus()
            ' Captures the user id before the client is closed.
            loginuserid = _xClient.UserId
            ' "S" makes later TimerElapsed ticks stop the timer and makes the log menu handler do
            ' nothing.
            lblServer.Tag = "S"
            ClearPassw()
            _xClient.Close()
            Signoff()
            CLOSETAB_CANCEL = False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Always returns an empty string.
    ''' </summary>
    Public Function GetActiveTabText() As String
        Return String.Empty
    End Function
    ''' <summary>
    ''' Always returns False.
    ''' </summary>
    Public Function IsActiveTabIsNotChat() As Boolean
        Return False
    End Function

#End Region

    ''' <summary>
    ''' Picks the saved size record by layout. With a chat tab open and the right split shown, the
    ''' default view size is saved. With both second panels collapsed, the plain window size is
    ''' saved. With only the centre right panel shown, the size is saved with the right panel. Any
    ''' other layout saves nothing.
    ''' </summary>
    Private Sub frmMain_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        Try
            If ICHAT_TABS IsNot Nothing AndAlso ICHAT_TABS.IsTabExists AndAlso Not stcMain.Panel2Collapsed Then
                SaveDefaultViewSize(Me.Width, Me.Height, Me.Location)
            ElseIf stcMain.Panel2Collapsed AndAlso stcCenter.Panel2Collapsed Then
                SaveWindowSize(Me.Width, Me.Height, Me.Location)
            ElseIf stcMain.Panel2Collapsed AndAlso Not stcCenter.Panel2Collapsed Then
                SaveWindowSizewithRightPanel(Me.Width, Me.Height, Me.Location)
            End If
            ' Pins Panel1 while the second panel is shown, so later resizes grow or shrink only
            ' the detail side.
            If Not stcMain.Panel2Collapsed AndAlso stcMain.FixedPanel <> FixedPanel.Panel1 Then stcMain.FixedPanel = FixedPanel.Panel1
            _isResizeStarted = False
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblServer.Click
        Try
            Func.LogData("lblServer_Click-_xClient.Authenticated: " & _xClient.Authenticated & ", _xClient.XmppConnectionState: " & _xClient.XmppConnectionState & ", _xClient.HasConnection: " & _xClient.HasConnection)
            ' Acts only while a user form is current and the client is not authenticated.
            If CURRENTMAIN_FORM Is Nothing OrElse Not IsUserForm() Then Return
            If _xClient.Authenticated = False Then
                If _xClient Is Nothing Then Return
                Select Case _xClient.XmppConnectionState
                    Case ConnectionState.Disconnected, ConnectionState.Timeout, ConnectionState.TryAgain
                        Reconnect()
                    Case Else
                        Func.LogData("lblServer_Click-XmppConnectionState:" & _xClient.XmppConnectionState & ", _xClient.HasConnection: " & _xClient.HasConnection)
                        ' For any other state a reconnect is forced only when the client reports
                        ' no live connection, so an attempt in progress is not restarted.
                        If Not _xClient.HasConnection Then
                            Reconnect()
                        End If
                End Select
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tag 10 sets the timer countdown so the next timed action comes a full 10 ticks after this
    ''' manual attempt. The attempt counter restarts from zero.
    ''' </summary>
    Private Sub Reconnect()
        Try
            ServerReconnecting = 0
            lblUsername.Tag = 10
            ShowRetryIcon(True)
            _xClient.Connect()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub lblServer_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblServer.MouseHover
        Try
            ' The server address tooltip is set only once authenticated.
            If _xClient.Authenticated Then
                ToolTip1.SetToolTip(lblServer, _xClient.ServerIP)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' While the login form shows its server-IP panel, the status icon is hidden for every state
    ''' except TryAgain. For all other cases it is made visible before the image is chosen.
    ''' </summary>
    Public Sub ChangeServerImage(ByVal connState As ConnectionState)
        Try
            If IsLoginForm() AndAlso DirectCast(CURRENTMAIN_FORM, frmLogin).pnlServerIP.Visible AndAlso connState <> ConnectionState.TryAgain Then
                If lblServer.Visible Then lblServer.Visible = False 'For Static instance of CURRENTMAIN_FORM changes on sending file
                Exit Sub
            End If

            lblServer.Cursor = Cursors.Default
            If lblServer.Visible = False Then
                lblServer.Visible = True
            End If
            Select Case connState
                ' The hand cursor appears only for a lost connection outside the login form,
                ' matching the states in which lblServer_Click reconnects.
                Case ConnectionState.Disconnected, ConnectionState.Timeout
                    If Not IsLoginForm() Then
                        lblServer.Cursor = Cursors.Hand
                    End If
                    lblServer.Image = My.Resources.ls_disconnect_1
                Case ConnectionState.Authenticated
                    If Not _xClient.IsPeerClient Then
                        lblServer.Image = My.Resources.ls_connect_1
                    Else
                        lblServer.Image = My.Resources.peer_server
                    End If
                Case ConnectionState.ServerLess
                    lblServer.Image = My.Resources.ls_s
                Case ConnectionState.TryAgain
                    lblServer.Image = My.Resources.ls_s
                    lblServer.Visible = False 'For Static instance of CURRENTMAIN_FORM changes on sending file
                ' Connecting keeps whatever image is already shown.
                Case ConnectionState.Connecting
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' DpiX is a Single that is converted to Integer. Only 120, 144 and 192 map to their own types;
    ''' every other value, such as 96 or 168, falls back to DPI_96.
    ''' </summary>
    Private Sub SetCurrentDPI()
        Try
            Dim dpiX As Integer = 0
            Using g As Graphics = Me.CreateGraphics
                dpiX = g.DpiX
            End Using

            Select Case dpiX
                Case 120
                    CURRENT_DPI = DPIType.DPI_120
                Case 144
                    CURRENT_DPI = DPIType.DPI_144
                Case 192
                    CURRENT_DPI = DPIType.DPI_192
                Case Else
                    CURRENT_DPI = DPIType.DPI_96
            End Select
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub frmMain_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        Try
            ' Repositions the window only when it becomes visible and is not minimized.
            If Me.Visible AndAlso Me.WindowState <> FormWindowState.Minimized Then
                CheckWindowLocation()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub SetMaxSize()
        Try
            ' Caps the maximum size at the working area of the screen under the form's current
            ' bounds; it is reassigned only when the value changes.
            Dim mSize = CurrentScreenWorkingAreaSize(Me.Location.X, Me.Location.Y, Me.Width, Me.Height)
            If Me.MaximumSize <> mSize Then
                Me.MaximumSize = mSize
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Sub mnuSignoutStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSignoutStatus.Click
        ApplicationSignout()
    End Sub

    ''' <summary>
    ''' Restores a minimized window to maximized when lblMax.Tag is "Max", and to normal otherwise;
    ''' a window that is not minimized is left alone.
    ''' </summary>
    Public Sub ChangeMinimizedWindowState()
        Try
            If Me.WindowState = FormWindowState.Minimized Then
                If lblMax.Tag = "Max" Then
                    Me.WindowState = FormWindowState.Maximized
                Else
                    Me.WindowState = FormWindowState.Normal
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Sub DisposeChatDetailPanel()
        Try
            If pnlChatDetail IsNot Nothing Then
                ' The panel is detached from its container before it is disposed.
                stcMain.Panel2.Controls.Remove(pnlChatDetail)
                pnlChatDetail.Dispose()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

End Class
