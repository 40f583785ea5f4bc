' Registers the chat slash commands with CommandFactory and holds the handler for each one. Every
' handler receives the chat key, the command split into tokens and the raw typed text. Token 0 is
' the command and later tokens are arguments with double quotes stripped. Handlers find the target
' window through ICHAT_TABS, using GetChatForm for one-to-one chats and GetGroupChatForm for group
' chats, and log exceptions through LogData. Init must run before any command can be dispatched,
' and AddTaskCmd can run again later to add or drop the task commands.
Imports OM.ChatCommands
Imports System.Text.RegularExpressions
NotInheritable Class SystemCommands
    ''' <summary>
    ''' The literal command prefixes, used as CommandFactory keys. AddTaskCmd also uses them to
    ''' remove entries, and SealChat uses them to cut the prefix out of the raw text.
    ''' </summary>
    Class CommandType
        Public Const AlertOnStatus As String = "/a"
        Public Const Chat As String = "/c"
        ''' <summary>
        ''' The only key without a slash. Like /stask, it is registered with the flag False, while
        ''' the other commands pass True.
        ''' </summary>
        Public Const AtChat As String = "@"
        Public Const Help As String = "/h"
        Public Const InviteUser As String = "/i"
        Public Const Log As String = "/l"
        Public Const Notification As String = "/n"
        Public Const PersonalStatus As String = "/p"
        Public Const ConfidencialChat As String = "/s"
        Public Const QuitChat As String = "/q"
        Public Const SealChat As String = "/x"
        Public Const BuzzChat As String = "/b"
        Public Const RemindChat As String = "/remind"
        Public Const Acknowledgement As String = "/ack"
        Public Const Task As String = "/task"
        Public Const SingleChatTask As String = "/stask"
    End Class

    ''' <summary>
    ''' Fills CommandFactory once. The Count guard means a second call adds nothing, so commands
    ''' that depend on a flag are only evaluated on the first successful pass.
    ''' </summary>
    Public Shared Sub Init()
        Try
            'if commands already exists then return
            If CommandFactory.Count > 0 Then Return
            ' Add takes the key, the help HTML, a flag, the handler delegate and then the argument
            ' descriptors in token order. Commands with no arguments pass no descriptors.
            CommandFactory.Add(CommandType.AlertOnStatus, "<b>/a</b> :: alert on status change of the user", True, New CommandFactory.ProcessChatCommandDeligate(AddressOf AlertOnStatusChange))
            CommandFactory.Add(CommandType.Chat, "<b>/c {user name} [{message}]</b> :: open chat with the specified user", True, New CommandFactory.ProcessChatCommandDeligate(AddressOf ChatUser), _
                               New ChatCommandArgs With {.Name = "Username", .Type = ChatCommandArgsType.Text}, New ChatCommandArgs With {.Name = "Message", .Type = ChatCommandArgsType.String})

            ' Reuses the /c help text but declares only the Username argument, and it dispatches
            ' to AtChatUser rather than ChatUser.
            CommandFactory.Add(CommandType.AtChat, "<b>/c {user name} [{message}]</b> :: open chat with the specified user", False, New CommandFactory.ProcessChatCommandDeligate(AddressOf AtChatUser), _
                               New ChatCommandArgs With {.Name = "Username", .Type = ChatCommandArgsType.Text})

            CommandFactory.Add(CommandType.Help, "<b>/h</b> :: this help message", True, New CommandFactory.ProcessChatCommandDeligate(AddressOf HelpMessage))
            CommandFactory.Add(CommandType.InviteUser, "<b>/i {username}</b> :: invite user for group chat", True, New CommandFactory.ProcessChatCommandDeligate(AddressOf InviteUserGroupchat), _
                               New ChatCommandArgs With {.Name = "Username", .Type = ChatCommandArgsType.Text})


            CommandFactory.Add(CommandType.Log, "<b>/l [{search text}]</b> :: open log window", True, New CommandFactory.ProcessChatCommandDeligate(AddressOf OpenLogWindow), _
                               New ChatCommandArgs With {.Name = "Message", .Type = ChatCommandArgsType.String})

            CommandFactory.Add(CommandType.Notification, "<b>/n</b> :: toggle notification ON/OFF for this chat. Will be notified if message contains your name", True, New CommandFactory.ProcessChatCommandDeligate(AddressOf ToggleNotificationChat))

            CommandFactory.Add(CommandType.PersonalStatus, "<b>/p {message}</b> :: set the personal status message", True, New CommandFactory.ProcessChatCommandDeligate(AddressOf SetPersonalStatusMessage), _
                               New ChatCommandArgs With {.Name = "Message", .Type = ChatCommandArgsType.String})
            ' The confidential command is registered only while the flag is on. OTRChatWindow
            ' checks the same flag again, so a direct call still returns False when the feature is
            ' off.
            If ENABLE_CONFIDENTICAL_MESSAGE = True Then
                CommandFactory.Add(CommandType.ConfidencialChat, "<b>/s</b> :: Off-the-Record message ON/OFF", True, New CommandFactory.ProcessChatCommandDeligate(AddressOf OTRChatWindow))
            End If

            CommandFactory.Add(CommandType.QuitChat, "<b>/q</b> :: quit & close the chat", True, New CommandFactory.ProcessChatCommandDeligate(AddressOf QuitChatWindow))

            CommandFactory.Add(CommandType.SealChat, "<b>/x {message}</b> :: send sealed message", True, New CommandFactory.ProcessChatCommandDeligate(AddressOf SealChat), _
                               New ChatCommandArgs With {.Name = "Message", .Type = ChatCommandArgsType.String})

            CommandFactory.Add(CommandType.BuzzChat, "<b>/b</b> :: send buzz", True, New CommandFactory.ProcessChatCommandDeligate(AddressOf BuzzChat))

            CommandFactory.Add(CommandType.RemindChat, "<b>/remind {user name} [{message}]</b> :: remind [me|all|@user] [message] [at|on|in] [time]", True, New CommandFactory.ProcessChatCommandDeligate(AddressOf RemindChat), _
                               New ChatCommandArgs With {.Name = "Username", .Type = ChatCommandArgsType.Text}, New ChatCommandArgs With {.Name = "Message", .Type = ChatCommandArgsType.String})
            ' This is the same pattern as the confidential command: AcknowledgementMessage checks
            ' ENABLED_ACKNOWLEDGEMENT_MESSAGE again before it acts.
            If ENABLED_ACKNOWLEDGEMENT_MESSAGE = True Then
                CommandFactory.Add(CommandType.Acknowledgement, "<b>/ack {message}</b> :: send acknowledgement message", True, New CommandFactory.ProcessChatCommandDeligate(AddressOf AcknowledgementMessage), _
                                  New ChatCommandArgs With {.Name = "Message", .Type = ChatCommandArgsType.String})
            End If

            ' Runs last inside the same Try. An exception from any earlier Add skips the rest of
            ' the registrations, yet leaves Count above zero.
            AddTaskCmd()
        Catch ex As Exception
            ' This call passes a tag so the log shows where Init failed. The handlers below use
            ' the overload without a tag.
            OM.Common.Func.LogData("SystemCommands-Init", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Public so the task commands can be brought in line with the plugin state after Init. When
    ''' the plugin is off, the /task and /stask entries are removed.
    ''' </summary>
    Public Shared Sub AddTaskCmd()
        Try
            ' When the plugin is enabled, both task commands are added. /stask takes only a task
            ' name and uses the flag False, while /task takes a Username and then a Task Name.
            If PluginServices.IsTaskPluginEnabled = True Then
                CommandFactory.Add(CommandType.SingleChatTask, "<b>/stask {task name} [{assignee}]</b> :: Create new task to user", False, New CommandFactory.ProcessChatCommandDeligate(AddressOf CreateTaskInSingleChat), _
                              New ChatCommandArgs With {.Name = "Task Name", .Type = ChatCommandArgsType.String})

                CommandFactory.Add(CommandType.Task, "<b>/task [{assignee}] {task name}</b> :: Create new task to user", True, New CommandFactory.ProcessChatCommandDeligate(AddressOf CreateTask), New ChatCommandArgs With {.Name = "Username", .Type = ChatCommandArgsType.Text}, _
                                   New ChatCommandArgs With {.Name = "Task Name", .Type = ChatCommandArgsType.String})
            Else
                ' Both keys are removed whenever the plugin is disabled, whether or not they were
                ' added before.
                CommandFactory.Remove(CommandType.Task)
                CommandFactory.Remove(CommandType.SingleChatTask)

            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the peer of a one-to-one chat in the AlertUserStatusChange list: it removes the user
    ''' if listed and adds them if not.
    ''' </summary>
    Public Shared Function AlertOnStatusChange(ByVal chatKey As String, ByVal message As String(), ByVal orgMessage As String) As Boolean
        Try
            ' GetChatForm returns Nothing for a group chat key. Calling GetType on Nothing throws,
            ' the Catch logs it, and the function returns its default False.
            If GetChatForm(chatKey).GetType().Equals(GetType(frmChat)) Then
                If AlertUserStatusChange.CheckUserExists(UserID(chatKey)) = True Then
                    'User in alert status list. Then remove
                    AlertUserStatusChange.RemoveUser(UserID(chatKey))
                Else
                    'User not existing in status list. Then add him to alert list
                    AlertUserStatusChange.AddUser(UserID(chatKey))
                End If
            End If
            ' Returns True even when the window is not a frmChat and nothing was toggled.
            Return True
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Handles "/c user [message]". Token 1 names the user, and any later tokens form a message to
    ''' send. The handler opens or reuses that user's window, sends the message and makes the window
    ''' active. It returns False only for an unknown name or an exception. It returns True when no
    ''' name was given or when the name equals your own lowercased display name.
    ''' </summary>
    Public Shared Function ChatUser(ByVal chatKey As String, ByVal message As String(), ByVal orgMessage As String) As Boolean
        Dim chatMsg As String = String.Empty
        Dim chatForm As ChatMaster = GetChatForm(chatKey)
        ' xArg comes from the window where the command was typed, not from the target window. It
        ' is later passed to ScrollToBottom on the target window.
        Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
        Try
            Dim username As String = String.Empty

            ' With only "/c" no branch runs, and the function returns True without doing anything.
            If Enumerable.Count(Of String)(message) >= 2 Then
                'process command
                username = Convert.ToString(message(1)).Replace("""", "")

                'check if it has a default message
                If Enumerable.Count(Of String)(message) >= 3 Then
                    Dim index As Integer = 0
                    For index = 2 To Enumerable.Count(Of String)(message) - 1
                        ' Every token gets a trailing space. {"/c","bob","hi","there"} gives
                        ' chatMsg "hi there " with one space left at the end.
                        chatMsg += Convert.ToString(message(index)).Replace("""", "") & " "
                    Next

                End If

                'check of the given username is valid
                If ExClient.Client().Displayname.ToLower <> username Then
                    'lookup the userJID by username
                    Dim user As LUser = UserCollection.GetUserByName(username)
                    ' Reached only when the name differs from your display name in lower case.
                    ' Only the display name is lowercased, so a typed name with capitals is never
                    ' treated as yourself.
                    If Not user Is Nothing Then
                        'check if chat window exists
                        Dim broadcastMsg As OM.Packet.protocol.client.Message = Nothing

                        ' A packet is built only when message text was given. Otherwise the window
                        ' is just opened or focused.
                        If String.IsNullOrEmpty(chatMsg) = False Then
                            'do intialise broadcast message
                            broadcastMsg = New OM.Packet.protocol.client.Message()
                            ' Each broadcast gets a fresh id, sent from your own JID to the
                            ' looked-up user's JKey.
                            broadcastMsg.Id = OM.Common.Func.GetUniqueAlphaNumericID()
                            broadcastMsg.Type = OM.Packet.protocol.client.MessageType.chat
                            broadcastMsg.From = ExClient.Client().MyJid
                            broadcastMsg.To = user.JKey
                            broadcastMsg.Body = chatMsg
                        End If

                        'check if the chat form is already exist for the user
                        Dim broadcastWin As ChatMaster = Nothing
                        If ICHAT_TABS.IsChatFormExsits(user.Key) = False Then
                            ' A missing window is opened with no initial message and the flag
                            ' True. An existing window keyed by user.Key is reused.
                            broadcastWin = ICHAT_TABS.OpenChatWindow(user, CType(Nothing, OM.Packet.protocol.client.Message), True)
                        Else
                            broadcastWin = ICHAT_TABS.GetChatForm(user.Key)
                        End If

                        ' Sends only when both a message and a window exist, then scrolls the
                        ' target window.
                        If Not broadcastMsg Is Nothing AndAlso Not broadcastWin Is Nothing Then
                            broadcastWin.Send(broadcastMsg)
                            broadcastWin.ScrollToBottom(xArg)
                        End If

                        ' Focuses the target window whether or not a message was sent.
                        Modcommon.SetActiveChatWindow(user.Key)
                    Else
                        ' An unknown user name gives False so the caller can tell the lookup
                        ' failed.
                        Return False
                    End If
                End If
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
            Return False
        End Try
        Return True
    End Function

    Public Shared Function AtChatUser(ByVal chatKey As String, ByVal message As String(), ByVal orgMessage As String) As Boolean
    End Function

    ''' <summary>
    ''' Scans message divs from newest to oldest and stops at the first one that is your own and is
    ''' not a file transfer, so only your latest message is ever a candidate. The message opens for
    ''' editing unless its status image says "read". A read message is editable only for two
    ''' minutes. Returns True even when nothing was edited.
    ''' </summary>
    Public Shared Function EditLastMessage(ByVal xArg As ExtendsChatArgs, Optional ByVal message As String() = Nothing) As Boolean
        Try

            Dim chatForm As ChatMaster = GetChatForm(xArg.Key)

            ' Falls back to the group window when no one-to-one window exists for the key.
            If chatForm Is Nothing Then chatForm = GetGroupChatForm(xArg.Key)

            Dim len As Int16 = ICHAT_TABS.GetDivCount(chatForm, xArg)

            Dim div As HtmlElement = Nothing
            Dim dataTime As String
            Dim editTmDiff As TimeSpan
            Dim msgStatus As String = String.Empty

            ' Walks the indices backwards from len - 1, so the latest message is tried first. A
            ' len of zero skips the loop entirely.
            For index As Integer = len - 1 To 0 Step -1
                div = ICHAT_TABS.GetDivElementByIndex(chatForm, xArg, index)
                If Not div Is Nothing Then
                    dataTime = div.GetAttribute("tm")
                    ' Status lines are skipped, and the scan keeps looking further back.
                    If Not div.GetAttribute("classname").ToLower.Equals("status") Then
                        ' The un attribute is decoded before it is compared with your display
                        ' name. Divs holding file links are excluded, so file messages are never
                        ' edited.
                        If StringHelper.DecodeEscapeSingleQuotes(div.GetAttribute("un")).Equals(ExClient.Client.Displayname) AndAlso Not div.InnerHtml.Contains("window.external.OpenReceivedFile") AndAlso Not div.InnerHtml.Contains("window.external.OpenOrDownloadFile") Then

                            ' The status div id comes from the text after the first underscore of
                            ' the message div id. An id of "m_42" looks up "b_42".
                            Dim msgStatusDiv As HtmlElement = chatForm.webChat.Document.GetElementById(String.Format("b_{0}", div.GetAttribute("id").Split("_"c)(1)))
                            ' Both sides are parsed as times of day on today's date. With the
                            ' clock at 10:05 AM and tm "10:02 AM", the difference is 3 minutes.
                            editTmDiff = DateTime.Parse(Now.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture)) - DateTime.Parse(dataTime)
                            If Not msgStatusDiv Is Nothing Then
                                ' The read state is the className of the first img in the status
                                ' div. Without a status div, msgStatus stays empty and the message
                                ' counts as unread.
                                msgStatus = msgStatusDiv.GetElementsByTagName("img")(0).GetAttribute("className")
                            End If

                            ' An unread message is editable with no time limit.
                            If msgStatus.Equals("read") = False Then
                                'show message editing form
                                xArg.IsEdit = True
                                chatForm.EditLastMessage(div)
                                Exit For
                            Else
                                ' A read message older than two minutes ends the scan with nothing
                                ' edited. In the 3-minute example above, no edit happens.
                                If editTmDiff.TotalMinutes > 2 Then Exit For
                                'show message editing form
                                xArg.IsEdit = True
                                chatForm.EditLastMessage(div)
                                Exit For
                            End If

                        End If
                    End If
                End If

            Next
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sets token 1 as the search text on the one-to-one window, or an empty string when no token
    ''' was given. Init does not register this function. An exception returns False.
    ''' </summary>
    Public Shared Function FindTextChat(ByVal chatKey As String, ByVal message As String()) As Boolean
        Try
            Dim chatForm As ChatMaster = GetChatForm(chatKey)

            Dim searchText As String = String.Empty

            If Enumerable.Count(Of String)(message) >= 2 Then
                searchText = Convert.ToString(message(1)).Replace("""", "")
            End If

            chatForm.SearchText(searchText)
            Return True
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Appends the command help as an HTML block, with a close button, to the current window and
    ''' then scrolls down.
    ''' </summary>
    Public Shared Function HelpMessage(ByVal chatKey As String, ByVal message As String(), ByVal orgMessage As String) As Boolean
        Dim chatForm As ChatMaster
        Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)

        Try
            ' Keys containing "conference." are treated as group chats and resolved through
            ' GetGroupChatForm.
            If chatKey.Contains("conference.") Then
                chatForm = GetGroupChatForm(chatKey) 'get form for Group chat
            Else
                chatForm = GetChatForm(chatKey)
            End If
            
            Dim html As String = String.Empty
            Dim fontStyleElement As String = String.Format("style='height:{0}pt'", 12)
            Dim bulletImage As String = HtmlHelper.GetBulletImage("", "read")

            Dim closeCmd As String = "<div class='close_cmd' onclick='javascript:closechatcommand(this);'>" & HtmlHelper.EmbedImageToHtmlImage(My.Resources.closegc, "closegc.png", "Close", "middle") & "</div>"

            ' Each "</div><br />" in the help text becomes "</div>", which removes the line break
            ' after each entry.
            html = "<div id=""c_help""class=""msg_body chat_cmd"">" & closeCmd & CommandService.GetCommandsHelp().ToString().Replace("</div><br />", "</div>") & "</div><div class='sep'></div>"

            chatForm.AppendHtml(chatKey, html)

            ' Passes False as the second argument to ScrollToBottom, unlike the one-argument call
            ' in ChatUser.
            chatForm.ScrollToBottom(xArg, False)
            Return True
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns False when the feature is off. Non-managers get True with no action. Otherwise, if
    ''' the peer behind the window's _sendKey is not offline, the handler switches the seal on and
    ''' sends the sealed-chat notification.
    ''' </summary>
    Public Shared Function OTRChatWindow(ByVal chatKey As String, ByVal message As String(), ByVal orgMessage As String) As Boolean
        Try
            If ENABLE_CONFIDENTICAL_MESSAGE = False Then Return False
            If ExClient.Client.IsManager = False Then Return True
            Dim oBaseForm As ChatMaster = GetChatForm(chatKey)
            If UserCollection.GetUser(UserID(oBaseForm._sendKey)).UserStatus <> OM.User.UserStatus.Offline Then
                Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
                oBaseForm.ToggleSeal(xArg, True)
                oBaseForm.SendSealedChatNotification(xArg)
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' In a group chat, invites the named user to that chat. In a chat room, returns False. From a
    ''' one-to-one chat, creates a new room with the current peer and invites the named user if one
    ''' was found.
    ''' </summary>
    Public Shared Function InviteUserGroupchat(ByVal chatKey As String, ByVal message As String(), ByVal orgMessage As String) As Boolean
        Try
            Dim broadcast As BrowserChat = BrowserChatCollection.GetChat(chatKey)
            Dim chatForm As ChatMaster
            Dim user As LUser
            If Not broadcast Is Nothing Then
                If broadcast.ExtendsArgs.IsGroupChat = True Then
                    chatForm = GetGroupChatForm(chatKey)
                ElseIf broadcast.ExtendsArgs.IsChatRoom Then
                    Return False
                End If
            End If
            
            Dim username As String = String.Empty

            If Enumerable.Count(Of String)(message) >= 2 Then
                user = UserCollection.GetUserByName(Convert.ToString(message(1)).Replace("""", ""))
            End If

            If Not chatForm Is Nothing Then
                ' In a group chat an unknown or missing name leaves the Try, and the function
                ' reaches the final Return False.
                If user Is Nothing Then Exit Try
                Call OM.ChatCommands.ExtendsGroupChat.InviteUser(chatForm, ICHAT_TABS.GetExtendsArg(chatKey), user.JKey)
                Return True
            Else
                'open a group chat
                Dim roomKey = CreateRoomKey()
                ' The new room is opened with the current one-to-one peer's JKey. Its extended
                ' args are then fetched by the room's bare key.
                chatForm = ICHAT_TABS.OpenGroupChat(roomKey, UserCollection.GetUser(UserID(chatKey)).JKey, True)
                If Not user Is Nothing Then
                    Call OM.ChatCommands.ExtendsGroupChat.InviteUser(chatForm, ICHAT_TABS.GetExtendsArg(roomKey.Bare), user.JKey)
                End If

                Return True
            End If
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Opens the log viewer for the chat peer, filtered by token 1 when given. The form is restored
    ''' if minimized and brought to front before ShowLog runs.
    ''' </summary>
    Public Shared Function OpenLogWindow(ByVal chatKey As String, ByVal message As String(), ByVal orgMessage As String) As Boolean
        Try
            Dim username As String = String.Empty
            Dim searchText As String = String.Empty

            If Enumerable.Count(Of String)(message) >= 2 Then
                searchText = Convert.ToString(message(1)).Replace("""", "")
            End If

            ' The peer's display name, looked up from the chat key, selects whose log is shown.
            username = UserCollection.GetUser(UserID(chatKey)).Name
            frmViewLog.StartPosition = FormStartPosition.CenterScreen
            frmViewLog.Show()
            If (frmViewLog.WindowState = FormWindowState.Minimized) Then

                frmViewLog.WindowState = FormWindowState.Normal
            End If
            frmViewLog.BringToFront()
            frmViewLog.ShowLog(username, searchText)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Works only for one-to-one windows. When there is no window, Exit Function returns the
    ''' default False; otherwise it returns True.
    ''' </summary>
    Public Shared Function BuzzChat(ByVal chatKey As String, ByVal message As String(), ByVal orgMessage As String) As Boolean
        Try
            Dim chatForm As ChatMaster
            Dim buzzRequest As String = String.Empty
            chatForm = GetChatForm(chatKey)
            If chatForm Is Nothing Then Exit Function
            chatForm.SendBuzzMessage()
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Token 1 is the target and token 2 the reminder text. One to four more tokens are appended
    ''' with single spaces; any other count appends nothing. {"/remind","me","call","in","5","mins"}
    ''' gives "call in 5 mins", with "call" kept apart as the buzz text. Always returns True.
    ''' </summary>
    Public Shared Function RemindChat(ByVal chatKey As String, ByVal message As String(), ByVal orgMessage As String) As Boolean
        Try
            Dim username As String = String.Empty
            Dim message1 As String = String.Empty
            Dim buzzRequest As String = String.Empty
            If Enumerable.Count(Of String)(message) >= 2 Then
                username = Convert.ToString(message(1)).Replace("""", "")
                If Enumerable.Count(Of String)(message) >= 3 Then message1 = Convert.ToString(message(2)).Replace("""", "")
                ' The buzz text is taken before the extra tokens are appended, so it holds token 2
                ' alone.
                buzzRequest = message1
                If Enumerable.Count(Of String)(message) = 4 Then
                    message1 += " " & message(3).Trim
                ElseIf Enumerable.Count(Of String)(message) = 5 Then
                    message1 += " " & message(3).Trim & " " & message(4).Trim
                ElseIf Enumerable.Count(Of String)(message) = 6 Then
                    message1 += " " & message(3).Trim & " " & message(4).Trim & " " & message(5).Trim
                ElseIf Enumerable.Count(Of String)(message) = 7 Then
                    message1 += " " & message(3).Trim & " " & message(4).Trim & " " & message(5).Trim & " " & message(6).Trim
                End If
                ' These are plain substring checks on the whole lowercased text, so "in" also
                ' matches inside words such as "print". "call at noon" passes this test but fails
                ' the next one, and is reported as invalid.
                If message1.ToLower.Contains("in") Or message1.ToLower.Contains("at") Or message1.ToLower.Contains("on") Then
                    ' The "mins" check is case-sensitive, while "pm" and "am" are checked in lower
                    ' case. "call in 5 mins" passes both checks and schedules the reminder.
                    If message1.Contains("mins") Or message1.ToLower.Contains("pm") Or message1.ToLower.Contains("am") Then
                        frmMain.AddReminderinchat(username, message1, buzzRequest, chatKey)
                    Else
                        ' The invalid notice goes to the one-to-one window, or to the group window
                        ' if there is none. It is silently dropped when neither exists.
                        Dim chatForm As ChatMaster = GetChatForm(chatKey)
                        If chatForm Is Nothing Then
                            chatForm = GetGroupChatForm(chatKey)
                        End If
                        If Not chatForm Is Nothing Then
                            chatForm.DisplayReminderNotification("Invalid Reminder")
                        End If
                    End If

                Else
                    Dim chatForm As ChatMaster = GetChatForm(chatKey)
                    If chatForm Is Nothing Then
                        chatForm = GetGroupChatForm(chatKey)
                    End If

                    If Not chatForm Is Nothing Then
                        chatForm.DisplayReminderNotification("Invalid Reminder")
                    End If
                End If
            End If

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' With one token it is the task name; with more, token 1 is the assignee and token 2 the task
    ''' name. A given assignee replaces chatKey with
    ''' that user's key, or with an empty string when no user has that name. Always returns True, so
    ''' failures show only in the log.
    ''' </summary>
    Public Shared Function CreateTask(ByVal chatKey As String, ByVal message As String(), ByVal orgMessage As String) As Boolean
        Try
            Dim taskName As String = String.Empty
            Dim assignee As String = String.Empty

            Dim count As Int16 = Enumerable.Count(Of String)(message)

            ' Keeps the original chat key as the recipient even if chatKey is replaced by the
            ' assignee's key below.
            Dim RecipientSingelJid As String = chatKey
            Dim sJid As String = String.Empty

            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)

            ' In a chat room, the room key is passed as sJid. Elsewhere sJid stays empty.
            If xArg.IsChatRoom = True Then
                sJid = chatKey
            End If

            ' Tokens after index 2 are ignored. {"/task","bob","Report"} gives assignee "bob" and
            ' task name "Report".
            If count > 2 Then
                assignee = Convert.ToString(message(1)).Replace("""", "")
                taskName = Convert.ToString(message(2)).Replace("""", "")
            ElseIf count > 1 Then
                taskName = Convert.ToString(message(1)).Replace("""", "")
            End If

            If String.IsNullOrEmpty(assignee) = False Then
                chatKey = String.Empty
                Dim user As LUser = UserCollection.GetUserByName(assignee)
                If user IsNot Nothing Then
                    chatKey = user.Key
                End If
            End If


            ' The assignee JID is built from chatKey, which may now be the assignee's key or an
            ' empty string. xArg still comes from the original chat.
            Actions.AutoCreateTask(ExClient.Client.MyJid, CreateJID(chatKey), taskName, sJid, RecipientSingelJid, xArg.IsChatRoom)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Works like CreateTask without an assignee token: token 1 is the task name, and the assignee
    ''' JID is always built from the current chat key.
    ''' </summary>
    Public Shared Function CreateTaskInSingleChat(ByVal chatKey As String, ByVal message As String(), ByVal orgMessage As String) As Boolean
        Try
            Dim taskName As String = String.Empty
            Dim assignee As String = String.Empty

            Dim count As Int16 = Enumerable.Count(Of String)(message)

            Dim RecipientSingelJid As String = chatKey
            Dim sJid As String = String.Empty

            Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)

            If xArg.IsChatRoom = True Then
                sJid = chatKey
            End If

            If count > 1 Then
                taskName = Convert.ToString(message(1)).Replace("""", "")

            End If

            Actions.AutoCreateTask(ExClient.Client.MyJid, CreateJID(chatKey), taskName, sJid, RecipientSingelJid, xArg.IsChatRoom)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Flips IsNotification on group chats and chat rooms. It returns True without action when no
    ''' group window exists, and False when the window exists but is neither a group chat nor a
    ''' room.
    ''' </summary>
    Public Shared Function ToggleNotificationChat(ByVal chatKey As String, ByVal message As String(), ByVal orgMessage As String) As Boolean
        Dim chatForm As ChatMaster
        Try
            'get form for Group chat
            If ICHAT_TABS.IsGroupChatFormExsits(chatKey) = True Then
                chatForm = ICHAT_TABS.GetGroupChatForm(chatKey)
            End If
            If Not chatForm Is Nothing Then
                Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatForm, chatKey)
                If xArg.IsGroupChat OrElse xArg.IsChatRoom Then
                    'change group chat notification status
                    ICHAT_TABS.ChangeGroupChatNotification(chatForm, xArg, Not xArg.IsNotification)
                Else
                    Return False
                End If
            Else
                Return True
            End If
           
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sends token 1 as the personal status message. When no token was given, it passes an empty
    ''' string.
    ''' </summary>
    Public Shared Function SetPersonalStatusMessage(ByVal chatKey As String, ByVal message As String(), ByVal orgMessage As String) As Boolean
        Try
            Dim personalMessage As String = String.Empty

            If Enumerable.Count(Of String)(message) >= 2 Then
                personalMessage = Convert.ToString(message(1)).Replace("""", "")
            End If

            Actions.SetAndSendPersonalMessage(personalMessage)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return True
    End Function

    Public Shared Function QuitChatWindow(ByVal chatKey As String, ByVal message As String(), ByVal orgMessage As String) As Boolean
        ' ICHAT_TABS.QuitChatWindow's result is returned unchanged as the command result.
        Return ICHAT_TABS.QuitChatWindow(chatKey)
    End Function

    ''' <summary>
    ''' Takes the sealed text from the raw typed message rather than from the tokens, so inner
    ''' spacing and quotes survive. No one-to-one window returns False, and otherwise the result is
    ''' True.
    ''' </summary>
    Public Shared Function SealChat(ByVal chatKey As String, ByVal message As String(), ByVal orgMessage As String) As Boolean
        Try
            Dim sealedMessage As String = String.Empty

            If Enumerable.Count(Of String)(message) >= 2 Then
                ' Removes the first "/x", trims, then strips one leading and one trailing quote.
                ' `/x "a  b"` becomes `a  b`.
                sealedMessage = ReplaceFirst(orgMessage, CommandType.SealChat, "").Trim
                ' Substring(1, Length - 1) drops only the first character.
                If sealedMessage.StartsWith("""") Then sealedMessage = sealedMessage.Substring(1, sealedMessage.Length - 1)
                If sealedMessage.EndsWith("""") Then sealedMessage = sealedMessage.Substring(0, sealedMessage.Length - 1)
            End If

            'Do the chat send
            Dim chatForm As ChatMaster = GetChatForm(chatKey)
            If chatForm Is Nothing Then Exit Function

            chatForm.SendSealMessage(sealedMessage)
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Returns the one-to-one window for the key, or Nothing when none exists. An exception is
    ''' logged and also returns Nothing.
    ''' </summary>
    Private Shared Function GetChatForm(ByVal chatKey As String) As ChatMaster
        Dim chatForm As ChatMaster = Nothing
        Try
            If ICHAT_TABS.IsChatFormExsits(chatKey) = True Then
                chatForm = ICHAT_TABS.GetChatForm(chatKey)
            End If
            Return chatForm
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' The group-chat counterpart of GetChatForm, with the same Nothing results when no window
    ''' exists or an exception occurs.
    ''' </summary>
    Private Shared Function GetGroupChatForm(ByVal chatKey As String) As ChatMaster
        Dim chatForm As ChatMaster = Nothing
        Try
            If ICHAT_TABS.IsGroupChatFormExsits(chatKey) = True Then
                chatForm = ICHAT_TABS.GetGroupChatForm(chatKey)
            End If
            Return chatForm
        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns False when the feature is off. Otherwise it sends token 1 as an acknowledgement to
    ''' the one-to-one or group window. With no window, Exit Function returns False.
    ''' </summary>
    Public Shared Function AcknowledgementMessage(ByVal chatKey As String, ByVal message As String(), ByVal orgMessage As String) As Boolean
        Try
            If ENABLED_ACKNOWLEDGEMENT_MESSAGE = False Then Return False
            Dim acknowledgement As String = String.Empty

            If Enumerable.Count(Of String)(message) >= 2 Then

                acknowledgement = Convert.ToString(message(1)).Replace("""", "")
            End If

            'Do the chat send
            Dim chatForm As ChatMaster = GetChatForm(chatKey)
            If chatForm Is Nothing Then
                chatForm = GetGroupChatForm(chatKey)
            End If
            If chatForm Is Nothing Then Exit Function
            ' The extended args are looked up by chat key, not from the chosen form.
            Dim xARgs As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(chatKey)
            chatForm.SendAcknowledgementMessage(xARgs, acknowledgement)

        Catch ex As Exception
            OM.Common.Func.LogData(ex)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Replaces only the first occurrence of search. IndexOf(String) compares using the current
    ''' culture. ReplaceFirst("/x hi /x", "/x", "") gives " hi /x", and text without a match comes
    ''' back unchanged.
    ''' </summary>
    Private Shared Function ReplaceFirst(ByVal text As String, ByVal search As String, ByVal replace As String) As String
        Dim pos As Integer = text.IndexOf(search)
        If pos < 0 Then
            Return text
        End If
        Return text.Substring(0, pos) & replace & text.Substring(pos + search.Length)
    End Function

End Class
