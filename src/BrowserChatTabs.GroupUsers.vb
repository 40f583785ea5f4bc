' Keeps the group-chat and chat-room parts of a browser-hosted chat tab in step with its page,
' mostly by calling named scripts in the form's webChat document with the chat key as the first
' argument. Member rows come either from GetGroupUsersHtml for a whole room or from AddUserInGroup
' for one user. Each single add then re-runs ChangeGroupChatTitle and GroupChatDisableSend, so the
' title, the send box and the top icons follow the new member count. That count is read back from
' the page by GetUserCountInGroup, so the page's member list is the shared state that the
' send-box, close and count logic all rely on. Voice and video join and leave handlers swap each
' member's status images, and they end the call through cForm when nobody is left in the channel.
' Most members catch their own exceptions and pass them to LogData, so failures show up only in
' the log and callers carry on.
Imports System.Drawing
Imports System.Runtime.InteropServices.Marshal
Imports System.Text
Imports System.Threading.Thread
Imports NAudio.Wave
Imports Newtonsoft.Json
Imports OM
Imports OM.Common
Imports OM.Common.Helper
Imports OM.Common.Mod
Imports OM.Common.Template
Imports OM.Contact
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Plugin
Imports OM.RD
Imports OM.Snip
Imports OM.User
Imports OM.Win
Imports OM.Packet.ServerPacket
Imports OM.Packet.ClientPacket
Imports TortaTro.Helper
Imports TortaTro.Modcommon
Imports TortaTro.Template
Imports LANVELINNetwork
Imports System.Collections.Generic
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Text.Encoding
Imports System.Text.RegularExpressions.Regex
Imports System.Web
Imports System.Web.HttpUtility
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.PowerPacks
Imports OM.Packet
Imports OM.Packet.CommandPacket
Imports OM.Win.Control
Imports OM.Win.Mod
Imports TortaTro.Enum
Imports TortaTro.WinMod


Partial Public Class BrowserChatTabs
    Implements IChatTabs

    ''' <summary>
    ''' Takes the same string-array shape as IntervalRequestFilterVCard, and args(0) is the chat
    ''' key. The key is used to look up both the form and the chat arguments before the send-box
    ''' rules are applied again. An empty array ends in the logged exception path.
    ''' </summary>
    Public Sub ToDoGroupChatDisableSend(args As String())
        Try
            Dim key As String = args(0)
            Dim cForm As ChatMaster = GetGroupChatForm(key)
            Dim xArg As ExtendsChatArgs = GetExtendsArg(key)
            GroupChatDisableSend(cForm, xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Chat rooms and plugin group chats keep their title. For other group chats the title is
    ''' rebuilt from the current member list and pushed to the page. Returning when
    ''' GetGroupChatUsers gives Nothing means no title is written for a tab whose member list can't
    ''' be read.
    ''' </summary>
    Public Sub ChangeGroupChatTitle(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.ChangeGroupChatTitle
        Try
            If xArg.IsChatRoom OrElse xArg.IsPluginGroupChat Then Return
            Dim gUsers As String() = GetGroupChatUsers(cForm, xArg)
            If gUsers Is Nothing Then Return
            Dim userCount As Int16 = gUsers.Length
            ' The value 4 is passed as the count argument to CreateTitle, which forwards it with
            ' the member names to BrowserHelper.CreateTitle.
            Dim title As String = CreateTitle(cForm, xArg, 4)
            cForm.webChat.Document.InvokeScript("changegroupchattitle", New String() {xArg.Key, title})

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the member names from the page itself and delegates to BrowserHelper.CreateTitle. If
    ''' either step throws, the error is logged and the function falls through, returning Nothing.
    ''' </summary>
    Public Function CreateTitle(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal count As Integer) As String Implements IChatTabs.CreateTitle
        Try
            Dim gUsers As String() = GetGroupChatUsers(cForm, xArg)
            Return BrowserHelper.CreateTitle(gUsers, count)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Leaves the group on the server only when this is not a chat room, the local user was not
    ''' removed by others, and the page shows at most one member. The key is then dropped from
    ''' BrowserChatCollection whether or not the exit ran.
    ''' </summary>
    Public Sub GroupChatFormClosed(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.GroupChatFormClosed
        Try
            If xArg.Key Is Nothing Then Return
            If xArg.RemovedByOthers = False AndAlso xArg.IsChatRoom = False Then
                ' GetUserCountInGroup yields 0 when the count can't be read, so an unreadable page
                ' also takes the exit path. For example, a count of 1 exits the group, while a
                ' count of 3 only closes the tab and the user stays in the group.
                If GetUserCountInGroup(cForm, xArg) <= 1 Then
                    ExtendsGroupChat.ExitGroupChat(cForm, xArg)
                End If
            End If
            BrowserChatCollection.Remove(xArg.Key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the page script for this key's member count and parses it into an Int16. Every failure
    ''' path returns Nothing, which is 0 for Int16, so callers see an unreadable count and an empty
    ''' group the same way.
    ''' </summary>
    Private Function GetUserCountInGroup(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Int16
        Try
            If cForm Is Nothing Then Return Nothing
            If cForm.IsWebBrowserDisposed(True) = True Then Return Nothing
            If xArg Is Nothing Then Return Nothing
            Dim count As String
            ' The script result comes back as an Object and is converted to String. If there is no
            ' document, count stays Nothing and the next check returns 0.
            If cForm.webChat.Document IsNot Nothing Then count = cForm.webChat.Document.InvokeScript("getusercountingroup", New String() {xArg.Key})
            If count Is Nothing OrElse count.Equals("") Then Return Nothing
            Dim dCount As Int16
            ' TryParse leaves dCount at 0 for non-numeric text, and for numbers above 32767 it
            ' fails and also gives 0. For example, "5" gives 5 and "abc" gives 0.
            Int16.TryParse(count, dCount)
            Return dCount
        Catch ex As Exception
            LogData(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves the display name to a user object before the full add. Whatever GetUserByName
    ''' returns, including Nothing for an unknown name, is passed on together with the name.
    ''' </summary>
    Private Sub AddUserInGroup(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String)
        Try
            Dim U As LUser = UserCollection.GetUserByName(name)
            AddUserInGroup(cForm, xArg, U, name)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Registers the member's colour, builds the two list-item fragments, then appends them to the
    ''' page. The title and send-box refreshes run after the page insert because both read the
    ''' member list and the count back from the page.
    ''' </summary>
    Private Sub AddUserInGroup(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal U As LUser, ByVal name As String)
        Try
            AddUserColor(xArg, U, name)
            Dim vUser As String
            Dim hUser As String
            ' vUser and hUser are filled through ByRef parameters. A single add passes False and
            ' True here, while GetGroupUsersHtml passes True and its own wantVUsers value.
            GetGroupUserLi(xArg.Key, U, name, vUser, hUser, False, True)
            If cForm IsNot Nothing Then
                cForm.webChat.Document.InvokeScript("addgroupuser", New String() {xArg.Key, name, vUser, hUser})
                ChangeGroupChatTitle(cForm, xArg)
                GroupChatDisableSend(cForm, xArg)
                ' Shortcut-command users are updated when DEFAULTVIEW is off, or when this chat is
                ' the active one.
                If DEFAULTVIEW = False OrElse IsActiveChatKey(xArg) Then
                    cForm.AddShortCutCommandUser(xArg, name)
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the page to recompute the member count it shows for this key, and does nothing without
    ''' a form.
    ''' </summary>
    Private Sub SetTotalUserCountInGroup(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs)
        Try
            If cForm IsNot Nothing Then cForm.webChat.Document.InvokeScript("setgroupusercount", New String() {xArg.Key})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decides from the member count on the page whether the send box is usable and which top icons
    ''' to show. The first branch covers a missing xArg, an inactive tab in DEFAULTVIEW, and a
    ''' plugin group chat that has not been exited. In that branch it only enables the send box and
    ''' leaves the icons alone, and tabs that are neither group chats nor chat rooms are handled the
    ''' same way.
    ''' </summary>
    Public Sub GroupChatDisableSend(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.GroupChatDisableSend
        Try
            If xArg Is Nothing OrElse (DEFAULTVIEW AndAlso Not IsActiveChatKey(xArg)) OrElse (xArg.IsPluginGroupChat AndAlso Not xArg.IsExitGroupChat) Then
                ' Both inner branches call ToggleSendBox with True. The second applies it again to
                ' a plugin group chat whose box is already enabled, so its colours, tool panel and
                ' focus are set once more.
                If xArg IsNot Nothing AndAlso cForm IsNot Nothing AndAlso Not cForm.txtSend.Enabled Then
                    ToggleSendBox(cForm, xArg, True)
                ElseIf xArg IsNot Nothing AndAlso cForm IsNot Nothing AndAlso xArg.IsPluginGroupChat AndAlso cForm.txtSend.Enabled Then
                    ToggleSendBox(cForm, xArg, True)
                End If
                Return
            End If
            If xArg.IsChatRoom = False AndAlso xArg.IsGroupChat = False Then
                If Not cForm.txtSend.Enabled Then ToggleSendBox(cForm, xArg, True)
                Return
            End If

            ' With one member or fewer, including the 0 returned for an unreadable count, the chat
            ' is treated as not in progress. For example, a count of 1 on a recent tab gives
            ' "AddUser,Notify,Exit" with chatting False. A count of 3 in a chat room without
            ' ShowManage gives "Notify,Exit" with chatting True.
            Dim count As Int16 = GetUserCountInGroup(cForm, xArg)
            Dim sLink As New StringBuilder
            Dim chatting As Boolean
            If count <= 1 Then
                If xArg.IsRecentTab Then sLink.AppendFormat("{0},", "AddUser")
                sLink.AppendFormat("{0},", "Notify")
                sLink.AppendFormat("{0},", "Exit")
                chatting = False
            Else
                If xArg.IsChatRoom Then
                    If xArg.ShowManage Then
                        sLink.AppendFormat("{0},", "AddUser")
                    End If
                Else
                    sLink.AppendFormat("{0},", "AddUser")
                End If
                sLink.AppendFormat("{0},", "Notify")
                sLink.AppendFormat("{0},", "Exit")
                chatting = True
            End If
            ToggleSendBox(cForm, xArg, chatting)
            ' Each entry is appended with a trailing comma, so the last character is removed to
            ' leave a plain comma-separated list for togglechattopicons.
            If sLink.Length > 0 Then
                sLink.Remove(sLink.Length - 1, 1)
            End If
            If cForm.webChat.Document IsNot Nothing Then
                cForm.webChat.Document.InvokeScript("togglechattopicons", New String() {xArg.Key, CBit(chatting), sLink.ToString})
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Sets ReadOnly and Enabled on the send box as opposites of each other, paints the box and the
    ''' splitter with the enabled or disabled colour, and refreshes the splitter so it repaints. The
    ''' tool panel is visible only while sending is allowed. Focus moves to the send box only when
    ''' this window is active and the tab is the active chat.
    ''' </summary>
    Private Sub ToggleSendBox(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal val As Boolean)
        Try
            cForm.txtSend.ReadOnly = Not val
            cForm.txtSend.Enabled = val
            If val Then
                cForm.txtSend.BackColor = BACKGROUND_COLOR
                cForm.SplitterEX1.MainColor = BACKGROUND_COLOR

            Else
                cForm.txtSend.BackColor = DISABLED_COLOR
                cForm.SplitterEX1.MainColor = cForm.txtSend.BackColor
            End If
            cForm.SplitterEX1.Refresh()
            cForm.pnlChatToolContainer.Visible = val

            If IsActiveWindow(cForm.Handle) AndAlso IsActiveChatKey(xArg) Then
                cForm.SetSendFocus(True)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the script result converted to Boolean. There is no Try block, so a missing document
    ''' or a failing script raises the exception to the caller.
    ''' </summary>
    Public Function CheckBodyChat(ByVal cForm As ChatMaster, ByVal chatkey As String) As Boolean Implements IChatTabs.CheckBodyChat
        Return cForm.webChat.Document.InvokeScript("checkbodychat", New String() {chatkey})
    End Function

    ''' <summary>
    ''' Returns the row index that the page script reports for this name. It returns -1 when the
    ''' form or xArg is missing, or when the script call throws.
    ''' </summary>
    Public Function FindGroupUserIndex(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String) _
        As Integer Implements IChatTabs.FindGroupUserIndex

        Try
            If xArg IsNot Nothing AndAlso cForm IsNot Nothing Then
                Return cForm.webChat.Document.InvokeScript("finduserrowingroup", New String() {xArg.Key, name})
            End If

        Catch ex As Exception
            LogData(ex)
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Computes a screen position for a tool control of size ctlW by ctlH, starting 10 pixels in
    ''' from the form's right and bottom edges. It then adjusts for tiled view, for being hosted in
    ''' a parent form, and for the send area's height and padding. For example, a form with Right
    ''' 800 and ctlW 200 starts at X 590. Exceptions are swallowed, and whatever has been computed
    ''' so far is returned.
    ''' </summary>
    Public Function GetChatToolLocation(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal ctlW As Int16,
                                        ByVal ctlH As Int16) As System.Drawing.Point Implements IChatTabs.GetChatToolLocation
        Dim toolLocation As Point = New Point
        Try
            toolLocation.X = cForm.Right - ctlW - 10
            toolLocation.Y = cForm.Bottom - ctlH - 10
            If WINDOW_VIEW = WindowViewType.Tiles Then
                toolLocation.X = cForm.pnlChatToolContainer.PointToScreen(cForm.picText.Location).X + cForm.Right - _
                                 ctlW - 10
            End If
            ' When hosted in a parent form, X follows the parent's right edge and moves left by
            ' the panel's width if frmMain's stcCenter second panel is showing. Y is shifted by
            ' the parent's Top and then raised by the tool panel's height, a fixed 55 pixels and
            ' the send container's padding.
            If cForm.ParentForm IsNot Nothing Then
                If frmMain.stcCenter.Panel2Collapsed Then
                    toolLocation.X = cForm.ParentForm.Right - ctlW - 10
                Else
                    toolLocation.X = cForm.ParentForm.Right - ctlW - 10 - frmMain.stcCenter.Panel2.Width
                End If

                If WINDOW_VIEW = WindowViewType.Tiles Then
                    toolLocation.X = cForm.pnlChatToolContainer.PointToScreen(cForm.picText.Location).X + cForm.Right - _
                                     ctlW - 10
                End If
                toolLocation.Y = toolLocation.Y + cForm.ParentForm.Top - cForm.pnlChatTool.Height - 55 -
                                 cForm.pnlSendContainer.Padding.Top -
                                 cForm.pnlSendContainer.Padding.Bottom
            Else
                ' Without a parent form, Y is raised above the send container and the tool panel,
                ' then moved 4 pixels back down.
                toolLocation.Y = toolLocation.Y - cForm.pnlSendContainer.Height - cForm.pnlSendContainer.Padding.Top -
                                 cForm.pnlSendContainer.Padding.Bottom - cForm.pnlChatTool.Height + 4
            End If
        Catch
        End Try
        Return toolLocation
    End Function

    Public Sub ShowHistoryMenu(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.ShowHistoryMenu
        IBROWSER_WINDOW_VIEW.ShowHistoryMenu(cForm, xArg)
    End Sub

    ''' <summary>
    ''' Anchors the menu at the tab's title element, whose id is "cti_" followed by the key, offset
    ''' 6 pixels in X and by the view's extra height in Y. Group chats fill the group-chat menu and
    ''' show it there. Other tabs go to EditChatroom instead, and no menu is shown. Without a title
    ''' element nothing happens.
    ''' </summary>
    Public Sub ShowAddUserMenu(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) _
        Implements IChatTabs.ShowAddUserMenu
        Try
            Dim eTitlebar As HtmlElement = cForm.webChat.Document.GetElementById(String.Concat("cti_", xArg.Key))
            If eTitlebar Is Nothing Then Return
            Dim menuLocation As Point = _
                New Point(eTitlebar.OffsetRectangle.X + 6, eTitlebar.OffsetRectangle.Y + IBROWSER_WINDOW_VIEW.GroupChatAddUserMenuExtraHeight)
            If xArg.IsGroupChat Then
                ExtendsGroupChat.ShowAllUsersInMenu(cForm, xArg)
                cForm.mnuGroupChat.Show(cForm.webChat, menuLocation)
            Else
                ExtendsGroupChat.EditChatroom(xArg)

            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the whole member list. It builds both HTML fragments from the stored room members
    ''' and replaces the page list in one script call. It then sets the add-user link from
    ''' ShowManage and clears the shortcut-command users. The showadduser call has to come after the
    ''' build because ShowManage is set inside GetGroupUsersHtml.
    ''' </summary>
    Public Sub AddChatRoomUsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) _
        Implements IChatTabs.AddChatRoomUsers
        Try
            Dim vUsers As String
            Dim hUsers As String
            Dim usersCount As Int16
            GetGroupUsersHtml(cForm, xArg, vUsers, hUsers, usersCount)
            cForm.webChat.Document.InvokeScript("clearaddgroupuser", New String() {xArg.Key, vUsers, hUsers})
            cForm.webChat.Document.InvokeScript("showadduser", New String() {xArg.Key, CBit(xArg.ShowManage)})
            cForm.ClearShortCutCommandUsers(xArg)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the room's members from OMDB and concatenates list-item HTML for both fragments,
    ''' registering each member's colour as it goes. Members with no local user and no display name
    ''' get no row; their details are requested instead. On newer servers that request is made
    ''' directly and followed by one batched vCard request, and on older ones it is one deferred
    ''' interval task per member. A room with no ID returns early and leaves the ByRef outputs
    ''' untouched.
    ''' </summary>
    Private Sub GetGroupUsersHtml(ByVal cMaster As ChatMaster, ByVal xArg As ExtendsChatArgs, ByRef vUsers As String, _
                                  ByRef hUsers As String, ByRef usersCount As Int16, Optional ByVal wantVUsers As Boolean = True)
        Try
            If xArg.ChatRoomID = Nothing Then Return
            Dim vUserArr As New StringBuilder
            Dim hUserArr As New StringBuilder

            Dim userIDCollection As New List(Of Int64)


            Dim IsAbove_1_9_48_Server = Is_Above_1_9_48_Server()
            Dim NotIsAbove_1_9_48_Server = Not IsAbove_1_9_48_Server
            ' _1_9_48Text holds the inverted server check as the text "True" or "False", and it is
            ' passed to each detail request.
            Dim _1_9_48Text = NotIsAbove_1_9_48_Server.ToString

            Dim users As List(Of ChatRoomUser) = OMDB.GetChatRoomUsers(xArg.ChatRoomID)
            ' usersCount counts every stored member, including those skipped below, so it can be
            ' larger than the number of rows built.
            usersCount = users.Count
            Dim userArr As ChatRoomUser
            For Each userArr In users
                Dim U As OM.User.User = UserCollection.GetUser(userArr.ServerUserID)
                If U Is Nothing AndAlso (String.IsNullOrEmpty(userArr.UserDisplayName)) Then
                    If IsAbove_1_9_48_Server Then
                        userIDCollection.Add(userArr.ServerUserID)
                        ExtendsGroupChat.IntervalRequestUserDetails(New String() {xArg.Key, userArr.ServerUserID.ToString, _1_9_48Text})
                    Else
                        ToDoIntervalTask.Add(String.Format("REQUESTUSERDETAILS_{0}", userArr.ServerUserID), _
                                         New IntervalTaskArgDelegate( _
                                             AddressOf ExtendsGroupChat.IntervalRequestUserDetails), 1, _
                                         New String() {xArg.Key, userArr.ServerUserID.ToString, _1_9_48Text})
                    End If

                    Continue For
                End If
                Dim userName As String
                If U IsNot Nothing Then
                    userName = U.Name
                Else
                    userName = userArr.UserDisplayName
                End If
                ' The local user's own row sets ShowManage: role "M" gives False and any other
                ' role gives True. Any later row with a stored display name resets it to False, so
                ' the final value depends on row order.
                If userName.Equals(ExClient.Client().Displayname) Then
                    If userArr.Role = "M" Then
                        xArg.ShowManage = False
                    Else
                        xArg.ShowManage = True
                    End If
                End If
                If Not String.IsNullOrEmpty(userArr.UserDisplayName) Then xArg.ShowManage = False
                Dim vUser As String
                Dim hUser As String
                GetGroupUserLi(xArg.Key, U, userName, vUser, hUser, True, wantVUsers)
                ' When wantVUsers is False only hUser is collected, and vUsers ends up as an empty
                ' string.
                If wantVUsers Then vUserArr.Append(vUser)
                hUserArr.Append(hUser)
                AddUserColor(xArg, U, userName)
            Next
            ' All IDs gathered on the newer-server path go into one comma-joined request; for
            ' example, IDs 12 and 40 give "12,40". The task name uses the user ID of the last row
            ' in the loop.
            If userIDCollection.Count > 0 Then
                ToDoIntervalTask.Add(String.Format("RequestFilterVCard_{0}", userArr.ServerUserID), _
                                             New IntervalTaskArgDelegate( _
                                                 AddressOf IntervalRequestFilterVCard), 1, _
                                             New String() {String.Join(",", userIDCollection)})
            End If
            vUsers = vUserArr.ToString
            hUsers = hUserArr.ToString

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Deferred task callback: args(0) is the comma-joined ID list, passed to
    ''' Actions.RequestFilterVCard together with the client's user key and a fixed set of flags.
    ''' </summary>
    Private Sub IntervalRequestFilterVCard(args as String())
        Try
            Actions.RequestFilterVCard(ExClient.Client().UserKey, False, False, False, False, False, True, False, _
                                       False, False, False, "", args(0), False)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Adds one member through the same path as a group-chat add, using U.Name as the display name,
    ''' so the title and send box are refreshed as well.
    ''' </summary>
    Public Sub AddChatRoomUser(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal U As LUser, _
                               Optional ByVal role As String = "", Optional ByVal rowIndex As Integer = -1) _
        Implements IChatTabs.AddChatRoomUser
        Try
            AddUserInGroup(cForm, xArg, U, U.Name)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub SetTotalMembers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) _
        Implements IChatTabs.SetTotalMembers

    End Sub

    Public Sub ChangeUserNameList(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) _
        Implements IChatTabs.ChangeUserNameList

    End Sub

    ''' <summary>
    ''' Picks the on or off bell image according to xArg.IsNotification, gets its path from
    ''' EmbedImageToSourcePath, and sends that path to the page for this key.
    ''' </summary>
    Public Sub ChangeNotificationImage(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) _
        Implements IChatTabs.ChangeNotificationImage
        Try
            EmbedImageToSourcePath(My.Resources.Notifyoff2, "Notifyoff2.png")
            Dim notiImagePath As String
            If xArg.IsNotification Then
                notiImagePath = EmbedImageToSourcePath(My.Resources.Notifyon2, "Notifyon2.png")
            Else
                notiImagePath = EmbedImageToSourcePath(My.Resources.Notifyoff2, "Notifyoff2.png")
            End If
            cForm.webChat.Document.InvokeScript("setnottificationimage", New String() {xArg.Key, notiImagePath})
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the setting through ExtendsGroupChat first, then redraws the icon and shows a
    ''' translated alert. Both of those read xArg.IsNotification after the call rather than using
    ''' val directly.
    ''' </summary>
    Public Sub ChangeGroupChatNotification(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal val As Boolean, _
                                           Optional ByVal sendToServer As Boolean = True) _
        Implements IChatTabs.ChangeGroupChatNotification
        Try
            ExtendsGroupChat.ChangeGroupChatNotification(cForm, xArg, val, sendToServer)
            ChangeNotificationImage(cForm, xArg)
            Dim ntf As String
            If xArg.IsNotification Then
                ntf = ChangeLanguageForText("Notification On")
            Else
                ntf = ChangeLanguageForText("Notification Off")
            End If

            cForm.webChat.Document.InvokeScript("shownotificationalert", New String() {xArg.Key, ntf})

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Marks the exit in the local log database, leaves the group, and then closes the tab for this
    ''' key. The close comes after ExitGroupChat, which is still given cForm.
    ''' </summary>
    Public Sub GroupChatExit(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) Implements IChatTabs.GroupChatExit
        Try
            OMLOGDB.UpdateGroupChatExit(xArg.Key, True)
            ExtendsGroupChat.ExitGroupChat(cForm, xArg)
            cForm.CloseWebChat(xArg.Key, False, "")
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Sub RemoveUser(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, Optional ByVal rindex As Integer = -1) _
        Implements IChatTabs.RemoveUser

    End Sub

    ''' <summary>
    ''' Treats the chat as empty when the element "overlay_" followed by the key has no HTML or no
    ''' text. It returns False when that element is missing or when an exception is logged.
    ''' </summary>
    Public Function CheckChatIsEmpty(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Boolean Implements IChatTabs.CheckChatIsEmpty
        Try
            Dim overlayCount As HtmlElement
            overlayCount = cForm.webChat.Document.GetElementById(String.Format("overlay_{0}", xArg.Key))

            If overlayCount IsNot Nothing Then
                Return String.IsNullOrEmpty(overlayCount.InnerHtml) OrElse String.IsNullOrEmpty(overlayCount.InnerText)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function

    Public Sub ChangeBGColor(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal clr As Color) Implements IChatTabs.ChangeBGColor

    End Sub

    ''' <summary>
    ''' The same count as GetUserCountInGroup widened to Integer, so 0 still also means the count
    ''' could not be read.
    ''' </summary>
    Public Function GetGroupUserCount(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) As Integer Implements IChatTabs.GetGroupUserCount
        Return GetUserCountInGroup(cForm, xArg)
    End Function

    ''' <summary>
    ''' Sets this member's two status images in the page row to the video icons, with status code
    ''' "O".
    ''' </summary>
    Public Sub UserJoinedVideoChat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String) _
        Implements IChatTabs.UserJoinedVideoChat
        Try
            Dim vPath As String = EmbedImageToSourcePath(My.Resources.video_chat_small5, "video_chat_small5.png")
            Dim vPath2 As String = EmbedImageToSourcePath(My.Resources.video_10_small, "video_chat_small10.png")
            cForm.webChat.Document.InvokeScript("changeuserstatusingroup",
                                                New String() {xArg.Key, name, vPath, vPath2, "O"})

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets this member's two status images in the page row to the voice icons, with status code
    ''' "V".
    ''' </summary>
    Public Sub UserJoinedVoiceChat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String) _
        Implements IChatTabs.UserJoinedVoiceChat
        Try
            Dim vPath As String = EmbedImageToSourcePath(My.Resources.voice_chat_small5, "voice_chat_small5.png")
            Dim vPath2 As String = EmbedImageToSourcePath(My.Resources.voice_chat_small10, "voice_chat_small100.png")
            cForm.webChat.Document.InvokeScript("changeuserstatusingroup",
                                                New String() {xArg.Key, name, vPath, vPath2, "V"})

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies only to group chats and chat rooms. It restores the member's normal status images
    ''' with code "D" and removes the call icons when no voice tag is set. For voice tag "R" or "G"
    ''' it ends the call through cForm once CheckUsersInChannel reports nobody left. Video tags are
    ''' checked only when the voice tag is neither of those.
    ''' </summary>
    Public Sub UserLeftVoicechat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String) _
        Implements IChatTabs.UserLeftVoicechat
        Try
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                Dim U As LUser = UserCollection.GetUserByName(name)
                Dim vPath As String
                Dim vPath2 As String
                GetGroupUserStatusImagePath(U, vPath, vPath2)
                cForm.webChat.Document.InvokeScript("changeuserstatusingroup",
                                                    New String() {xArg.Key, name, vPath, vPath2, "D"})
                If xArg.VoiceChatTag.Equals("") Then RemoveVoiceChatIcon(cForm, xArg)
                If xArg.VoiceChatTag.Equals("R") OrElse xArg.VoiceChatTag.Equals("G") Then
                    If Not xArg.RDVC.CheckUsersInChannel(False) Then cForm.VoiceVideoTerminate()
                ElseIf xArg.VideoChatTag.Equals("R") OrElse xArg.VideoChatTag.Equals("G") Then
                    If Not xArg.RDV.CheckUsersInChannel(False) Then cForm.VoiceVideoTerminate()
                End If

            End If
        Catch ex As Exception
            LogData("UserLeftVoicechat", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the voice handler but checks the video tag first. Here the call icons are also
    ''' removed after VoiceVideoTerminate when the channel is empty.
    ''' </summary>
    Public Sub UserLeftVideochat(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs, ByVal name As String) _
        Implements IChatTabs.UserLeftVideochat
        Try
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                Dim U As LUser = UserCollection.GetUserByName(name)
                Dim vPath As String
                Dim vPath2 As String
                GetGroupUserStatusImagePath(U, vPath, vPath2)
                cForm.webChat.Document.InvokeScript("changeuserstatusingroup",
                                                    New String() {xArg.Key, name, vPath, vPath2, "D"})
                If xArg.VideoChatTag.Equals("") Then RemoveVoiceChatIcon(cForm, xArg)
                If xArg.VideoChatTag.Equals("R") OrElse xArg.VideoChatTag.Equals("G") Then
                    If Not xArg.RDV.CheckUsersInChannel(False) Then
                        cForm.VoiceVideoTerminate()
                        RemoveVoiceChatIcon(cForm, xArg)
                    End If
                ElseIf xArg.VoiceChatTag.Equals("R") OrElse xArg.VoiceChatTag.Equals("G") Then
                    If Not xArg.RDVC.CheckUsersInChannel(False) Then
                        cForm.VoiceVideoTerminate()
                        RemoveVoiceChatIcon(cForm, xArg)
                    End If
                End If

            End If
        Catch ex As Exception
            LogData("UserLeftVideochat", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refills CallRequsers from the page's member list, using each trimmed name as both key and
    ''' value, and then removes the local user's display name. If the member list is Nothing, UBound
    ''' throws and the error is logged.
    ''' </summary>
    Public Sub AddCallRequsers(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) _
        Implements IChatTabs.AddCallRequsers
        Try
            xArg.CallRequsers.Clear()
            Dim users As String() = GetGroupChatUsers(cForm, xArg)
            For i As Integer = 0 To UBound(users)
                xArg.CallRequsers.Add(users(i).ToString.Trim, users(i).ToString.Trim)
            Next
            xArg.CallRequsers.Remove(ExClient.Client().Displayname)

        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets every member row in a group chat or chat room to the user's plain status image,
    ''' passing the same path for both images with code "D".
    ''' </summary>
    Public Sub RemoveVoiceChatIcon(ByVal cForm As ChatMaster, ByVal xArg As ExtendsChatArgs) _
        Implements IChatTabs.RemoveVoiceChatIcon
        Try
            If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                Dim chatUsers As String() = GetGroupChatUsers(cForm, xArg)
                If chatUsers IsNot Nothing Then
                    For i As Integer = 0 To UBound(chatUsers)
                        Dim icon As String = cForm.GetStatusImagePath(UserCollection.GetUserByName(chatUsers(i).ToString.Trim))
                        cForm.webChat.Document.InvokeScript("changeuserstatusingroup", _
                                                            New String() {xArg.Key, chatUsers(i).ToString.Trim, icon, icon, "D"})
                    Next
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
