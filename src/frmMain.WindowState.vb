' Decides how the main window or a separate chat/plugin form is shown when a message or item
' arrives. The choice depends on the view mode (DEFAULTVIEW tabs vs separate windows), the
' CHAT_POPUP setting, the idle counter, Away/DND status and whether the chat is sealed.
' ChangeWindowState and ChangeWindowStateAfterShow share CheckTopWindowExists, ResetWindowSize and
' the WinMod no-focus helpers. The remaining members serve the plugin host: they cascade new
' detail forms from the shared CHAT_LEFT/CHAT_TOP values, which they can rewrite, restack
' announcement panels, refresh recent-tab rows and raise note, mail and task alerts.
Imports System.Net.Mail
Imports System.Web
Imports System.Runtime.InteropServices
Imports TortaTro.My
Imports NAudio.Wave
Imports OM.Plugin
Imports OM.Client
Imports OM.ChatCommands
Imports OM.DragDrop
Imports OM.RD
Imports OM.OMDB
Imports OM.File
Imports OM.User
Imports OM.Common
Imports OM.Snip

Imports System.Threading
Imports System.Text.RegularExpressions.Regex

Imports TortaTro.Util
Imports TortaTro.ActiveChatHelper
Imports Newtonsoft.Json
Imports System.Net.Http

Partial Public Class frmMain
    Inherits frmResize
    Implements OM.Plugin.IPluginHost

    ''' <summary>
    ''' Resolves the key to act on first. For a ChatMaster it takes the key and sealed flag from the
    ''' tab's extended args. If an auto-reply applies, it runs it and returns without touching any
    ''' window.
    ''' </summary>
    Private Sub ChangeWindowState(fchat As Details) Implements OM.Plugin.IPluginHost.ChangeWindowState
        Try
            Dim msgFormKey = fchat.Key
            Dim frm = TryCast(fchat, ChatMaster)
            Dim isSeal As Boolean
            If (frm IsNot Nothing) Then
                ' The extended-args key replaces fchat.Key, so the tab lookup and activation below
                ' use the tab's own key.
                Dim extChatArgs = ICHAT_TABS.GetExtendsArg(fchat.Key)
                msgFormKey = extChatArgs.Key
                isSeal = extChatArgs.IsSeal
                If frm.CheckAutoReplyMsg(extChatArgs) Then
                    frm.CheckForAutoReply(False)
                    Return
                End If
            End If

            ' Tabbed view: only the main form's state changes, because chats live in its tabs.
            If DEFAULTVIEW Then
                ' Captured before any visibility change, so the tab switch at the end happens only
                ' when the window was hidden on entry.
                Dim isMainFormVisibl = Visible
                If Not Me.Visible Then
                    ' Move the window back on screen if poosible
                    If Me.Location.X < 0 OrElse Me.Location.Y < 0 Then SetWindowSize()
                ElseIf Not WinMod.IsActiveMainWindow Then
                    ' Visible but not active: the tab is marked active (second argument True)
                    ' without stealing focus.
                    ActiveChatHelper.SetActiveKey(msgFormKey, True)
                End If
                ' Idle and Away: the main window is sent back, minimized and then made visible, so
                ' it is present but not raised. Exit Sub also skips the tab switch at the end.
                If (CHAT_IDLE AndAlso UserServices.GetCurrentUser.UserStatus = UserStatus.Away) Then
                    If (Me.WindowState <> FormWindowState.Minimized) Then
                        SendToBack()
                        Me.WindowState = FormWindowState.Minimized
                    End If
                    Me.Visible = True
                    Exit Sub
                Else
                    ' As a LANVELIN, not be interrupted when I am replying to a chat and another appears
                    If (Not isSeal) Then
                        ' Both sides are uppercased, so the stored setting's case does not matter.
                        ' "Always on Top" has no case here and falls to Case Else, which only
                        ' shows the window.
                        Select Case CHAT_POPUP.ToUpper

                            Case ("In Minimized State").ToUpper
                                If (Not Me.Visible) Then
                                    ' Set minimized without focus before Visible is set, so the
                                    ' window first appears minimized instead of flashing up.
                                    WinMod.SetMinimizedNoFocusWindow(Me.Handle)
                                    Me.Visible = True
                                End If
                            Case ("Non-Disturb Display").ToUpper
                                If Not Me.Visible Then
                                    ' The window is shown normally only when IDLECOUNT lies within
                                    ' the inclusive range. For example, with limits 5 and 30, a
                                    ' count of 10 shows it and 40 minimizes it.
                                    If IDLECOUNT < NON_DISTURB_MINIMUM_TIME OrElse IDLECOUNT > NON_DISTURB_MAXIMUM_TIME Then WinMod.SetMinimizedNoFocusWindow(Me.Handle)
                                    Me.Visible = True
                                End If
                                ' Runs even when the window was already visible. Unless the user
                                ' is DND it is minimized, so this mode leaves the window up only
                                ' in DND.
                                If UserServices.GetCurrentUser.UserStatus <> UserStatus.DND Then
                                    WinMod.SetMinimizedNoFocusWindow(Me.Handle)
                                End If
                            Case Else
                                If (Not Me.Visible) Then Me.Visible = True
                        End Select
                    ElseIf (Not Me.Visible) Then
                        ' Sealed chats never interrupt: a hidden window only comes back minimized
                        ' without focus.
                        WinMod.SetMinimizedNoFocusWindow(Me.Handle)
                        Me.Visible = True
                    End If
                End If
                If isMainFormVisibl = False Then
                    ' Switches to the message's tab only if the main window was hidden when the
                    ' call began.
                    ICHAT_TABS.ChangeActiveTab(msgFormKey, True, False)
                End If
            Else
                ' Separate-window mode acts on the chat form itself. Away-idle or sealed chats are
                ' minimized. ResetWindowSize runs first so a maximized form is returned to the
                ' stored bounds before minimizing.
                If (CHAT_IDLE AndAlso UserServices.GetCurrentUser.UserStatus = UserStatus.Away) OrElse isSeal Then
                    ResetWindowSize(fchat)
                    WinMod.SetMinimizedNoFocusWindow(fchat.Handle)
                    If fchat.WindowState <> FormWindowState.Minimized Then
                        fchat.WindowState = FormWindowState.Minimized
                    End If
                Else
                    Select Case CHAT_POPUP.ToUpper
                        Case "Always on Top".ToUpper
                            ' An existing non-new window for this key is flashed by
                            ' CheckTopWindowExists, and nothing else is done. Otherwise the form
                            ' is shown normal without focus.
                            If CheckTopWindowExists(fchat.Key) Then Exit Sub
                            WinMod.SetNormalNoFocusWindow(fchat.Handle)

                        Case ("In Minimized State").ToUpper
                            ResetWindowSize(fchat)
                            WinMod.SetMinimizedNoFocusWindow(fchat.Handle)
                            If fchat.WindowState <> FormWindowState.Minimized Then
                                fchat.WindowState = FormWindowState.Minimized
                            End If
                        Case ("Non-Disturb Display").ToUpper
                            ' Same inclusive idle range as the tabbed branch. Outside it the form
                            ' is minimized; inside it the form is minimized only when the user is
                            ' not DND.
                            If IDLECOUNT < NON_DISTURB_MINIMUM_TIME OrElse IDLECOUNT > NON_DISTURB_MAXIMUM_TIME Then
                                ResetWindowSize(fchat)
                                WinMod.SetMinimizedNoFocusWindow(fchat.Handle)
                                If fchat.WindowState <> FormWindowState.Minimized Then
                                    fchat.WindowState = FormWindowState.Minimized
                                End If
                            Else
                                If UserServices.GetCurrentUser.UserStatus <> UserStatus.DND Then
                                    ResetWindowSize(fchat)
                                    WinMod.SetMinimizedNoFocusWindow(fchat.Handle)
                                    If fchat.WindowState <> FormWindowState.Minimized Then
                                        fchat.WindowState = FormWindowState.Minimized
                                    End If
                                End If
                            End If
                    End Select
                End If
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, so part of the window change may already have been
            ' applied.
            LogData("ChangeWindowState", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only a maximized form changes. It is set to Normal, gets the stored CHAT_* bounds and has
    ''' its max button image and Tag switched to "Restore". It is then pulled left if it overflows:
    ''' with a screen width of 1920, CHAT_LEFT 1500 and width 600, Left becomes 1920-600-20 = 1300.
    ''' </summary>
    Private Sub ResetWindowSize(pluginDetail As OM.Plugin.Details)
        Try
            If pluginDetail Is Nothing Then
                Exit Sub
            End If
            If pluginDetail.WindowState = FormWindowState.Maximized Then
                pluginDetail.WindowState = FormWindowState.Normal
                pluginDetail.lblMax.Image = GetMaxImg()
                pluginDetail.lblMax.Tag = "Restore"
                pluginDetail.Width = CHAT_WIDTH
                pluginDetail.Height = CHAT_HEIGHT
                pluginDetail.Left = CHAT_LEFT
                pluginDetail.Top = CHAT_TOP
                If pluginDetail.Left + pluginDetail.Width > SystemVirtualScreenWidth Then
                    pluginDetail.Left = SystemVirtualScreenWidth - pluginDetail.Width - 20
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Looks for a one-to-one chat form first and a group chat form second. Returns True only when
    ''' a form exists and its args are not NewChat; in that case the form is flashed. Callers treat
    ''' True as "already handled" and stop. On an exception the function falls through and returns
    ''' False, the Boolean default.
    ''' </summary>
    Public Function CheckTopWindowExists(Optional cckey As String = "") As Boolean _
        Implements OM.Plugin.IPluginHost.CheckWindowExists
        Try
            Dim frm As ChatMaster = Nothing
            If ICHAT_TABS.IsChatFormExsits(cckey) Then
                frm = ICHAT_TABS.GetChatForm(cckey)
            End If
            If frm Is Nothing AndAlso ICHAT_TABS.IsGroupChatFormExsits(cckey) Then
                frm = ICHAT_TABS.GetGroupChatForm(cckey)
            End If
            If frm Is Nothing Then Return False
            If (frm.ExtendsArgs.NewChat) Then
                Return False
            Else
                frm.FlashBeginChat(frm.Handle)
                Return True
            End If
        Catch ex As Exception
            LogData("CheckWindowActive", ex)
        End Try

    End Function
    ''' <summary>
    ''' Picks the key by view. Popup view uses cckey or else CHAT_KEY; tabbed view uses the active
    ''' tab's key; otherwise the key is empty. Returns True when that form is the foreground window,
    ''' its send box has focus, or its handle, as text, equals cckey.
    ''' </summary>
    Public Function CheckWindowActive(Optional cckey As String = "") As Boolean _
        Implements OM.Plugin.IPluginHost.CheckWindowActive
        Try
            Dim userKey As String
            If (WINDOW_VIEW = WindowViewType.Popup) Then
                If (Not String.IsNullOrEmpty(cckey)) Then
                    userKey = cckey
                Else
                    userKey = CHAT_KEY
                End If
            ElseIf ICHAT_TABS.IsTabExists Then
                userKey = ICHAT_TABS.GetActiveChatKey
            End If
            ' userKey stays Nothing when neither branch assigns it, so it is normalised to empty
            ' before the lookups.
            If userKey Is Nothing OrElse userKey = "" Then
                userKey = String.Empty
            End If
            Dim frm As ChatMaster = Nothing
            If ICHAT_TABS.IsChatFormExsits(userKey) Then
                frm = ICHAT_TABS.GetChatForm(userKey)
            End If
            If frm Is Nothing AndAlso ICHAT_TABS.IsGroupChatFormExsits(userKey) Then
                frm = ICHAT_TABS.GetGroupChatForm(userKey)
            End If
            If frm Is Nothing Then
                Return False
            Else
                ' Handles are compared as strings, which also lets a caller pass a window handle
                ' as cckey.
                If WinMod.GetActiveWindowHandle.ToString.Equals(frm.Handle.ToString) OrElse frm.txtSend.Focused OrElse frm.Handle.ToString.Equals(cckey) Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            LogData("CheckWindowActive", ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs the popup policy once the form is shown. Unlike ChangeWindowState, the key here is the
    ''' sender's bare JID, not the tab key. brd holds the chat panel's Tag; it is compared with "M"
    ''' below to pick maximized over normal when restoring.
    ''' </summary>
    Private Sub ChangeWindowStateAfterShow(fchat As Details, prevActiveWin As Long) Implements OM.Plugin.IPluginHost.ChangeWindowStateAfterShow
        Try
            Dim msgFormKey = fchat.Key
            Dim frm = TryCast(fchat, ChatMaster)
            Dim isSeal As Boolean
            Dim isGrpChat As Boolean
            Dim isNotifyChat As Boolean
            Dim isChatRoom = False
            Dim brd As String = Nothing

            If frm IsNot Nothing Then
                Dim extChatArgs = ICHAT_TABS.GetExtendsArg(fchat.Key)
                msgFormKey = frm._sendKey.BareJid.ToString()
                isSeal = extChatArgs.IsSeal
                isGrpChat = extChatArgs.IsGroupChat
                isNotifyChat = extChatArgs.IsNotification
                isChatRoom = extChatArgs.IsChatRoom
                brd = frm.ChatPanel.Tag
            End If
            ' DND status is read once here and reused by both branches.
            Dim IsDND As Boolean = UserServices.GetCurrentUser.UserStatus = UserStatus.DND

            If DEFAULTVIEW Then
                Dim key As String = msgFormKey
                ' Away-idle: the main window is minimized and only the chat is flashed. Exit Sub
                ' skips the final flash below.
                If CHAT_IDLE AndAlso UserServices.GetCurrentUser.UserStatus = UserStatus.Away Then
                    HIDE_MIN = True
                    If (Me.WindowState <> FormWindowState.Minimized) Then
                        SendToBack()
                        Me.WindowState = FormWindowState.Minimized
                    End If
                    If (Not Me.Visible) Then Me.Visible = True
                    If (frm IsNot Nothing) Then
                        frm.FlashBeginChat(fchat.Handle)
                    Else
                        FlashBeginChatAlways(fchat.Handle)
                    End If
                    Exit Sub
                End If
                ' do not pop up
                If (isGrpChat AndAlso Not isNotifyChat) Then
                    ' Group chats that are not notifications never change the window.
                    Exit Sub
                End If
                ' Negates IsActiveTabIsNotChat, so this is True when the active tab is a chat. It
                ' is passed on as SetActiveKey's second argument.
                Dim isNotActiveTabIsChat = Not IsActiveTabIsNotChat()
                If (Not isSeal) Then

                    Select Case CHAT_POPUP.ToUpper
                        Case ("Always on Top").ToUpper
                            ' Restores the main window if minimized. It is raised when the current
                            ' chat is not active, or whenever it has just been restored.
                            If CheckTopWindowExists(fchat.Key) Then Exit Sub
                            Dim isSetRestore As Boolean
                            If Me.WindowState = FormWindowState.Minimized Then
                                isSetRestore = True
                                ChangeMinimizedWindowState()
                            End If
                            ' Called without a key, so CheckWindowActive uses CHAT_KEY or the
                            ' active tab.
                            If Not CheckWindowActive OrElse (isSetRestore) Then
                                Me.Activate()
                                Me.BringToFront()
                                WinMod.MakeWindowTop(Me.Handle)
                                If (frm IsNot Nothing) Then frm.SetSendFocus(False)
                            End If
                        Case ("Non-Disturb Display").ToUpper
                            ' Not DND: the tab is only marked active. In DND, a notification
                            ' raises the main window only while IDLECOUNT is inside the inclusive
                            ' range.
                            If (Not IsDND) Then
                                If Not WinMod.IsActiveMainWindow Then
                                    ActiveChatHelper.SetActiveKey(key, True)
                                End If
                            Else
                                If (IDLECOUNT >= NON_DISTURB_MINIMUM_TIME AndAlso IDLECOUNT <= NON_DISTURB_MAXIMUM_TIME) Then
                                    If isNotifyChat Then
                                        ChangeMinimizedWindowState()
                                        Me.Activate()
                                        Me.BringToFront()
                                        WinMod.MakeWindowTop(Me.Handle)
                                        If (frm IsNot Nothing) Then frm.SetSendFocus(False)
                                    End If
                                End If
                                ' Switches tabs when the main window is inactive or the current
                                ' tab is not a chat. It focuses the tab only if the active tab is
                                ' a chat.
                                If (Not WinMod.IsActiveMainWindow() OrElse Not isNotActiveTabIsChat) Then
                                    ActiveChatHelper.SetActiveKey(key, isNotActiveTabIsChat)
                                End If
                            End If

                        Case ("In Minimized State").ToUpper
                            If Not WinMod.IsActiveMainWindow Then ActiveChatHelper.SetActiveKey(key, True)
                    End Select
                Else
                    If Not WinMod.IsActiveMainWindow Then
                        ActiveChatHelper.SetActiveKey(key, True)
                    End If
                End If

            Else
                ' Separate-window mode outside DND only flashes the form; the popup settings below
                ' apply only in DND.
                If Not IsDND Then
                    FlashBeginChatAlways(fchat.Handle)
                    Exit Sub
                End If
                If (Not isSeal) Then

                    Select Case CHAT_POPUP.ToUpper
                        Case ("Always on Top").ToUpper
                            If CheckTopWindowExists(fchat.Key) Then Exit Sub
                            If fchat.WindowState = FormWindowState.Minimized Then
                                ' A panel tag of "M" restores the form maximized; any other value
                                ' restores it normal.
                                If (brd = "M") Then
                                    fchat.WindowState = FormWindowState.Maximized
                                Else
                                    fchat.WindowState = FormWindowState.Normal
                                End If
                            End If
                            fchat.Activate()
                            fchat.BringToFront()
                            WinMod.MakeWindowTop(fchat.Handle)
                            If (frm IsNot Nothing) Then frm.SetSendFocus(False)
                        Case ("Non-Disturb Display").ToUpper
                            If UserServices.GetCurrentUser.UserStatus <> UserStatus.DND Then
                                WinMod.SetMinimizedNoFocusWindow(fchat.Handle)
                                If fchat.WindowState <> FormWindowState.Minimized Then
                                    fchat.WindowState = FormWindowState.Minimized
                                End If
                                If (frm IsNot Nothing) Then
                                    frm.FlashBeginChat(fchat.Handle)
                                Else
                                    FlashBeginChatAlways(fchat.Handle)
                                End If
                            Else
                                ' Inside the idle range only notification chats are raised on top;
                                ' others stay as they are.
                                If (IDLECOUNT >= NON_DISTURB_MINIMUM_TIME AndAlso IDLECOUNT <= NON_DISTURB_MAXIMUM_TIME) Then
                                    If isNotifyChat Then
                                        fchat.Activate()
                                        fchat.BringToFront()
                                        WinMod.MakeWindowTop(fchat.Handle)
                                        If (frm IsNot Nothing) Then frm.SetSendFocus(False)
                                    End If
                                End If
                            End If
                    End Select
                End If
            End If
            ' Every path that did not exit early ends with a flash of the form.
            FlashBeginChatAlways(fchat.Handle)
        Catch ex As Exception
            LogData("ChangeWindowStateAfterShow", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Finds an already open form of the same kind and key. If it is visible, it is un-minimized,
    ''' brought to front and True is returned. Chat forms are looked up by type; the others by title
    ''' text, where Select Case True takes the first match, so "Mail" beats "Announcement". A Mail
    ''' title with a tag other than "M" is looked up among announcements. found stays Nothing when
    ''' no case matches, which returns False.
    ''' </summary>
    Private Function CheckFormExists(frm As Details, tag As String) As Boolean
        Try
            Dim found As Details

            If (frm.GetType() Is GetType(frmChat)) Then
                If (ICHAT_TABS.IsChatFormExsits(frm.Key)) Then
                    found = ICHAT_TABS.GetChatForm(frm.Key)
                End If
            Else
                Select Case True
                    Case frm.Text.Contains("Mail")
                        If (tag = "M") Then
                            found = MailForms.Item(frm.Key)
                        Else
                            found = AnnouncementForms.Item(frm.Key)
                        End If

                    Case frm.Text.Contains("Announcement")
                        found = AnnouncementForms.Item(frm.Key)
                    Case frm.Text.Contains("Reminder")
                        found = ReminderForms.Item(frm.Key)
                        If found IsNot Nothing Then
                            ' Reminder forms are reset to a fixed 450x300 and repainted before
                            ' being shown.
                            found.MinimumSize = New Size(450, 300)
                            found.Size = New Size(450, 300)
                            found.Invalidate()
                        End If
                    Case frm.Text.Contains("Note")
                        found = NotesForms.Item(frm.Key)
                    Case frm.GetType().ToString().Equals("OM.Desk.TicketDetail")
                        found = DeskForms.Item(frm.Key)
                End Select
            End If


            If (found IsNot Nothing AndAlso found.Visible) Then
                If (found.WindowState = FormWindowState.Minimized) Then
                    found.WindowState = FormWindowState.Normal
                End If
                found.BringToFront()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            LogData(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Places chat, mail, desk and task forms at the stored CHAT_* bounds, then cascades every
    ''' non-maximized form by 20 pixels per open detail form. i counts all collections, so a form
    ''' already added counts itself. For example, with 3 forms open and CHAT_LEFT/TOP of 100/80, the
    ''' position becomes 140/120.
    ''' </summary>
    Public Sub AdjustFormPosition(frm As Details)
        Dim newX, newY As Integer
        Dim i As Integer = 1
        Try
            i = AnnouncementForms.Count + ChatForms.Count
            i += GroupChatForms.Count + MailForms.Count
            i += NotesForms.Count + ReminderForms.Count + TaskForms.Count

            If IsChatWindow(frm) OrElse IsMailWindow(frm) OrElse IsDeskWindow(frm) OrElse IsTaskWindow(frm) Then
                ' CHAT_MAX "M" opens the form maximized to the working area, with the restore
                ' image and the "Max" tag. Maximized forms skip the cascade below.
                If CHAT_MAX.Equals("M") Then
                    frm.MaximumSize = SystemScreenWorkingAreaSize()
                    frm.Location = New Point(0, 0)
                    frm.Size = frm.MaximumSize
                    frm.WindowState = FormWindowState.Maximized
                    frm.lblMax.Image = GetRestoreImg()
                    frm.lblMax.Tag = "Max"
                    frm.Location = New Point(CHAT_LEFT, CHAT_TOP)
                    frm.Left = CHAT_LEFT
                    frm.Top = CHAT_TOP
                    frm.Width = CHAT_WIDTH
                    frm.Height = CHAT_HEIGHT

                Else
                    frm.Left = CHAT_LEFT
                    frm.Top = CHAT_TOP
                    frm.Width = CHAT_WIDTH
                    frm.Height = CHAT_HEIGHT

                End If
            End If
            If (frm.WindowState <> FormWindowState.Maximized) Then
                ' The cascade starts from a Left already clamped to the screen width, with the
                ' same 20-pixel margin as ResetWindowSize.
                If frm.Left + frm.Width > SystemVirtualScreenWidth Then frm.Left = SystemVirtualScreenWidth - frm.Width - 20
                newX = frm.Left + (20 * (i - 1))
                newY = frm.Top + (20 * (i - 1))
                If Not IsValidWindowPosition(newX, newY, frm.Width, frm.Height) Then
                    ' When the position is invalid and off the left edge, both coordinates reset
                    ' to 20 and are written back to CHAT_LEFT/CHAT_TOP, so later cascades start
                    ' from there.
                    If (newX <= 0) Then
                        newX = 20
                        CHAT_LEFT = newX
                        newY = 20
                        CHAT_TOP = newY
                    End If
                    If (newY <= 0) Then newY = 20
                End If
                ' A form within 200 pixels of the virtual screen's bottom wraps to Top 20, and
                ' CHAT_TOP is updated to match.
                If (newY > SystemVirtualScreenHeight - 200) Then
                    newY = 20
                    CHAT_TOP = newY
                End If
                frm.Left = newX
                frm.Top = newY
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Each child is sized to the panel width minus 30. Its height is its pnlTop height plus the
    ''' scroll height of its web content plus 50; every child must contain both named controls.
    ''' Leftover panel height, less 30, is shared equally among the children. For example, with a
    ''' panel of 600 and children totalling 400 in two controls, cH is 170 and each child grows by
    ''' 85.
    ''' </summary>
    Public Sub pnlAnnouncement_SizeChanged(sender As Object, e As System.EventArgs)
        Try
            Dim iH As Short
            Dim pH As Short = pnlAnnouncement.Height
            ' Layout is suspended while all children are resized, then resumed and performed once.
            pnlAnnouncement.SuspendLayout()
            For Each wn As Control In pnlAnnouncement.Controls
                wn.Width = pnlAnnouncement.Width - 30
                If (wn.MinimumSize.Width > 0 OrElse wn.MinimumSize.Height > 0) Then
                    ' A minimum size is cleared so it cannot block the computed height.
                    wn.MinimumSize = New Size(0, 0)
                End If
                wn.Height = wn.Controls.Find("pnlTop", True)(0).Height + DirectCast(wn.Controls.Find("webrmail", True)(0), WebBrowser).Document.Body.FirstChild.ScrollRectangle.Height + 50
                iH = CShort(iH + wn.Height)
            Next
            If (iH < pH) Then
                Dim cH As Short = CShort((pH - iH) - 30)
                ' Spreads the space only when it exceeds the child count, so each child gets at
                ' least one pixel.
                If (pnlAnnouncement.Controls.Count > 0) AndAlso (cH > pnlAnnouncement.Controls.Count) Then
                    Dim iDev As Short = CShort(cH / pnlAnnouncement.Controls.Count)
                    If (iDev > 0) Then
                        For Each c As Control In pnlAnnouncement.Controls
                            c.Height += iDev
                        Next
                    End If
                End If
            End If
            pnlAnnouncement.ResumeLayout()
            pnlAnnouncement.PerformLayout()
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Rewrites each recent-tab row with the fixed removal text. A key containing "conference."
    ''' counts as a bare group chat unless the user is already flagged as a group chat. The inner
    ''' Try logs a failing row and carries on with the rest.
    ''' </summary>
    Private Sub ResetOTRUsersInRecentTab(newRecentUsers As List(Of NewRecentUserDetail))
        Try
            Dim msgid As String = "This message has been removed"
            For Each user As NewRecentUserDetail In newRecentUsers
                Dim isGrpChatBare As Boolean = user.Key.Contains("conference.")
                If isGrpChatBare AndAlso user.IsGroupchat Then isGrpChatBare = False
                Try
                    frmUsers.ChangeRecentTabUserGrid(user.Key, False, msgid, user.IsGroupchat, isGrpChatBare, False, False, "", True, "", False, "", False, False, Nothing)
                Catch ex As Exception
                    LogData("ResetOTRUsersInRecentTab", ex)
                End Try

            Next
        Catch ex As Exception
            LogData("ResetOTRUsersInRecentTab", ex)
        End Try
    End Sub
    Sub ShowDetailForm(frm As Details, Optional isTryToChat As Boolean = False, Optional isBlink As Boolean = False) Implements OM.Plugin.IPluginHost.ShowDetailForm
        Try
            ' Forwards to ShowDetailScreen with both string arguments empty.
            ShowDetailScreen(frm, "", "", isTryToChat, isBlink)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub ShowNewNotesAlert(noteID As String, noteTitle As String, userID As Long) Implements OM.Plugin.IPluginHost.ShowNoteAlert
        Try
            ' BeginInvoke moves the work onto the form's UI thread, so the host may call this from
            ' another thread.
            Me.BeginInvoke(New MethodInvoker(
                              Sub()
                                  ' A new note is added before AdjustFormPosition runs, so the
                                  ' cascade count includes it. An existing note only plays its
                                  ' sound.
                                  If Not Util.NotesForms.ContainsKey(noteID) Then
                                      Util.NotesForms.Add(noteID, New Notes(noteID, noteTitle, userID))
                                      AdjustFormPosition(Util.FindFormByNeighbourKey(noteID, Util.NotesForms))
                                      CType(Util.NotesForms(noteID), Details).Show()
                                      CType(Util.NotesForms(noteID), Details).JumpTaskBar()
                                  Else
                                      Util.FindFormByNeighbourKey(noteID, Util.NotesForms).StartSound()
                                  End If
                              End Sub))
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates mail notifications of exactly type MessageNotification. One with unread mail gets
    ''' its count refreshed; a mail notification with no unread mail that is not a notes
    ''' notification is closed.
    ''' </summary>
    Private Sub ChangeUnreadMailcountInNotification()
        Try
            If (Util.ChatBottomForms.Count > 0) Then
                ' Keys are copied to an array first, so the loop walks a fixed snapshot even if
                ' closing a notification changes the collection.
                Dim keys(ChatBottomForms.Count - 1) As String
                ChatBottomForms.Keys.CopyTo(keys, 0)
                For Each key As String In keys
                    Dim msgNotif As Object = Util.ChatBottomForms(key)
                    If msgNotif IsNot Nothing Then
                        Dim notif As Notification = DirectCast(msgNotif, Notification)
                        If notif.Mmail AndAlso notif.UnReadmails AndAlso notif.GetType().Equals(GetType(MessageNotification)) Then
                            CType(msgNotif, MessageNotification).ChangeUnreadMailcount()
                        ElseIf notif.Mmail AndAlso Not notif.Notes AndAlso notif.GetType().Equals(GetType(MessageNotification)) Then
                            notif.Close()
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Sub ShowNewMailAlert(maildate As String) Implements IPluginHost.ShowMailAlert
        ' The title passes through ChangeLanguageForText so the alert appears in the current
        ' language; False is passed as the third argument.
        ShowUnreadMailnotify(ChangeLanguageForText("New Mail Message"), maildate, False)
    End Sub

    Sub ShowTasksAlert(taskcount As String) Implements IPluginHost.ShowTaskAlert
        ' The task count string is passed on unchanged, with a localized title.
        ShowTaskListAlert(ChangeLanguageForText("Tasks Available"), taskcount)
    End Sub
End Class
