Option Strict On
Option Explicit On

Imports System.IO
Imports System.Drawing.Imaging


Imports OM
Imports OM.Extension

Imports OM.Common
Imports OM.User
Imports OM.Packet.protocol
Imports OM.Packet.protocol.advanced 
Imports OM.Plugin

Imports OM.Client
Imports OM.File
Imports OM.File.FileTransfer

Imports OM.Packet.protocol.iq
Imports System.Globalization
Imports OM.Packet.protocol.client

Partial Friend NotInheritable Class Actions

#Region "- Message grabber route or Check task plugin -"
    ''' <summary>
    ''' Returns True only when the message has "notify" but not "task", has a body, the Task plugin
    ''' is enabled with a true Information flag, and the body holds a task marker. The body is then
    ''' passed to SyncTaskPlugin so the caller can treat the message as consumed. Any exception is
    ''' logged and gives False.
    ''' </summary>
    Private Shared Function IsOutputTimeNotification(msg As Message) As Boolean
        Try
            Dim isNotify As Boolean = msg.HasAttribute("notify")
            Dim using_tasks As Boolean = msg.HasAttribute("task")
            If isNotify AndAlso Not using_tasks AndAlso msg.Body IsNot Nothing AndAlso PluginServices.IsTaskPluginEnabled() Then
                Dim plg As PluginOtherInfo = PluginServices.GetPluginOtherInfo("Task")
                If plg IsNot Nothing AndAlso CBoolean(plg.Information) Then
                    ' Lowercasing makes the marker test case-insensitive, so a body starting "TASK
                    ' : Build" matches "task :".
                    Dim bodyname = msg.Body.ToLower
                    If bodyname.Contains("task :") OrElse bodyname.Contains("new comment :") Then
                        SyncTaskPlugin(msg.Body)
                        Return True
                    End If
                End If
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
        Return False
    End Function
#End Region

#Region "- Process IQ -"
    Public Shared Sub ProcessEndLogSearch(args() As Object)
        Try
            Dim key As String = CStr(args(0))
            Dim searchTask As TaskInfo = ToDoTask.GetTask(key)
            If searchTask IsNot Nothing Then
                searchTask.Arg1 = CStr(args(1))
                ToDoTask.DoTask(CStr(args(0)))
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Handles one IQ, and only once the client is authenticated. The branches are tried in order:
    ''' SI file offers, pubsub (dropped), vCard, error type, MUC owner query, version query,
    ''' bytestream. Only the first match runs.
    ''' </summary>
    Public Shared Sub ProcessIQ(ByVal xClient As XMPPClient, ByVal iq As IQ)
        Try
            If Not xClient.Authenticated Then Exit Sub
            If iq Is Nothing Then Exit Sub

            If iq.HasTag(GetType(SI)) Then
                If xClient.ReceivedPresense = False Then
                    ToDoTask.Add(xClient, "IQSI", iq, False, False, 0S)
                    Exit Sub
                End If
                If iq.Type = IqType.set Then
                    ' Only a SI element that carries a File description goes on; any other SI set
                    ' IQ is ignored and falls to the final Exit Sub.
                    Dim fi As OM.Packet.protocol.advanced.File = TryCast((TryCast(iq.SelectSingleElement(GetType(SI)), SI)).File, OM.Packet.protocol.advanced.File)
                    If fi IsNot Nothing Then
                        Dim groupId As String, groupName As String
                        Dim isGroupChat As Boolean = iq.HasAttribute("chatroom")
                        Dim isDownloadFile As Boolean = iq.HasAttribute("downloadfile")
                        Dim isretryFile As Boolean = iq.HasAttribute("retryfile")
                        Dim isOffline As Boolean = iq.HasAttribute("offline")
                        Dim isUserOfflineFile As Boolean = iq.HasAttribute("userofflinefile")
                        Dim isServerFirst As Boolean = iq.HasAttribute("serverfirst")
                        Dim silentMode As Boolean = iq.HasAttribute("silent")
                        ' "remoteserver", "serverfirst", "downloadfile" and "retryfile" each clear
                        ' the offline flag. For example, an IQ with both "offline" and "retryfile"
                        ' is handled as a live transfer.
                        If iq.HasAttribute("remoteserver") Then isOffline = False
                        If isServerFirst OrElse isDownloadFile OrElse isretryFile Then
                            If isOffline Then isOffline = False
                        End If
                        ' For requested downloads, group status comes from "chatroomkey" rather
                        ' than "chatroom".
                        If isDownloadFile Then isGroupChat = iq.HasAttribute("chatroomkey")
                        ' Anything not flagged as a chatroom is then checked for a conference JID,
                        ' which catches room files sent without the chatroom attribute.
                        Dim isCheck As Boolean = isGroupChat = False
                        Dim fullUpdateChat As Boolean = False
                        Dim _xtab As ChatMaster = Nothing
                        If isCheck Then
                            ' The side whose JID contains "conference." names the room: its bare
                            ' JID becomes groupId and its resource (or "" if it has none) becomes
                            ' groupName. From wins when both sides match.
                            If iq.From.ToString.Contains("conference.") OrElse iq.To.ToString.Contains("conference.") Then
                                fullUpdateChat = True
                                If iq.From.ToString.Contains("conference.") Then
                                    groupId = iq.From.Bare : groupName = CStr(IIf(iq.From.HasResource, iq.From.Resource, ""))
                                Else
                                    groupId = iq.To.Bare : groupName = CStr(IIf(iq.To.HasResource, iq.To.Resource, ""))
                                End If
                                ' A file this user posted to the room comes back under this user's
                                ' own display name, so it is rendered as outgoing HTML and not
                                ' transferred.
                                If groupName = ExClient.Client.Displayname Then
                                    AppendFileHtml(iq, groupId, groupName, True, isGroupChat)
                                    Exit Sub
                                End If
                                ' With no room tab open, an offline IQ only marks the room as
                                ' having new content. isGroupChat is always False on this path, so
                                ' only CHATLOG_SAVE decides whether a user log is written.
                                If ICHAT_TABS.IsGroupChatFormExsits(groupId) Then _xtab = ICHAT_TABS.GetGroupChatForm(groupId)
                                If _xtab Is Nothing Then
                                    If isOffline Then
                                        NewGroupChatHelper.AddGroup(groupId)
                                        If CHATLOG_SAVE = False AndAlso isGroupChat = False Then ChatLogHelper.AddUserLog(ParseFileMessageIQ(iq))
                                    Else
                                        ' A live offer opens the room unless a task already exists
                                        ' for it. In that case the IQ is added under the room id
                                        ' and that task is run at once.
                                        If ToDoTask.CheckTaskExists(groupId) = False Then
                                            frmMain.CreatGroupChat(New OM.Packet.Jid(groupId), True, False, "")
                                        Else
                                            ToDoTask.Add(xClient, groupId, iq, False, False, 0S)
                                            ToDoTask.DoTask(groupId)
                                            Exit Sub
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        Dim fsarg As ExtendsChatArgs
                        Dim fromBare As String
                        ' Below, the chatroom and one-to-one cases set groupId and groupName;
                        ' offers already resolved as conference files keep the values set above.
                        If fullUpdateChat = False Then
                            If isGroupChat Then
                                ' The sender's display name comes from the user whose id is in the
                                ' JID resource, then from the "fdname" attribute, then from the
                                ' raw resource.
                                Dim senderUser As OM.User.User = UserCollection.GetUser(CInt(UserID(iq.From.Resource)))
                                If senderUser IsNot Nothing Then
                                    groupName = senderUser.Name
                                Else
                                    If iq.HasAttribute("fdname") Then
                                        groupName = iq.GetAttribute("fdname")
                                    Else
                                        groupName = iq.From.Resource
                                    End If
                                End If

                                groupId = iq.From.Bare
                                ' The room echoing this user's own file back is shown as outgoing,
                                ' unless the IQ is an explicit download request.
                                If UserID(iq.From.Resource).Equals(ExClient.Client.UserId) AndAlso Not iq.HasAttribute("downloadfile") Then
                                    AppendFileHtml(iq, iq.From.Bare, ExClient.Client.Displayname, True, True)
                                    Exit Sub
                                End If
                                If isOffline Then NewMessageChatroomHelper.AddChatroom(iq.From.Bare)
                            Else
                                groupId = iq.From.Bare
                                ' If the contact is unknown, groupName stays unassigned here and
                                ' is only filled in later by the branches that need it.
                                Dim chatUser As OM.User.User = UserCollection.GetUser(CInt(UserID(groupId)))
                                If chatUser IsNot Nothing Then
                                    groupName = chatUser.Name
                                End If
                                ' An offer from this user to someone else is a copy of an outgoing
                                ' send. When not silent it is rendered in the recipient's tab, and
                                ' handling stops.
                                If UserID(iq.From).Equals(ExClient.Client.UserId) Then
                                    If Not UserID(iq.To).Equals(ExClient.Client.UserId) AndAlso silentMode = False Then
                                        AppendFileHtml(iq, iq.To.Bare, UserCollection.GetUser(CInt(UserID(iq.To))).Name, False, False)
                                        Exit Sub
                                    End If
                                End If
                            End If
                        End If

                        If silentMode = False AndAlso isOffline = False Then
                            If isGroupChat OrElse fullUpdateChat Then
                                If ICHAT_TABS.IsGroupChatFormExsits(iq.From.Bare) Then _xtab = ICHAT_TABS.GetGroupChatForm(iq.From.Bare)
                            Else
                                If ICHAT_TABS.IsChatFormExsits(iq.From.Bare) Then _xtab = ICHAT_TABS.GetChatForm(iq.From.Bare)
                            End If
                            If _xtab IsNot Nothing Then
                                If _xtab.IsLoaded = False AndAlso iq.HasAttribute("todotask") = False Then
                                    ToDoTask.Add(xClient, String.Format("FILE_{0}", iq.From.Bare), iq, False, False, 0S)
                                    Exit Sub
                                End If
                            End If
                        End If

                        ' "orghash" overrides "hash" as the key for the offline file list and the
                        ' log-view lookup.
                        Dim orgHash As String = iq.GetAttribute("hash")
                        If iq.HasAttribute("orghash") Then orgHash = iq.GetAttribute("orghash")

                        If isOffline Then OFFLINE_FILE_LIST.Add(orgHash)
                        Dim sv As New FileTransfer
                        ' The FileTransfer is built from the IQ plus callbacks for the special
                        ' download kinds. Its flags (IsDownloadLogs, SilentMode, SaveHash, _from)
                        ' steer the rest of this branch.
                        sv.Init(iq, AddressOf AutoUpdateClient.Update, AddressOf MessageGrabber.OnElement, AddressOf DownloadLogsHelper.ProcessDownloadLogs, AddressOf DownloadOfflineFileHelper.ProcessDownloadOfflineFile, AddressOf DownloadProfileHelper.ProcessDownloadProfile, AddressOf RoomProfileHelper.ProcessDownloadProfile)

                        If sv.IsDownloadLogs Then
                            Dim FSWroker As New DownloadLogsFileWorker(sv)
                        End If
                        Dim mdt As Date = Now
                        ' "dt" is parsed as UTC and shown in local time; without it, the current
                        ' local time is used.
                        If iq.HasAttribute("dt") Then mdt = StringHelper.UTCFormatDate(iq.GetAttribute("dt")).ToLocalTime()
                        ' If the log viewer already lists this hash, the transfer goes to the
                        ' log-view window instead of a chat tab. When both "rid" and "messageid"
                        ' are present, the message id is the key for the sender name in the log
                        ' database; otherwise the user found by the sender's id supplies it.
                        If ViewLogDownloadFileHelper.CheckFileExists(orgHash) Then
                            Dim realHash = sv.SaveHash
                            If iq.HasAttribute("rid") AndAlso iq.HasAttribute("messageid") Then
                                realHash = iq.GetAttribute("messageid")
                            End If
                            groupName = OMLOGDB.GetFromName(realHash, mdt)
                            If String.IsNullOrEmpty(groupName) Then groupName = UserCollection.GetUser(CInt(UserID(sv._from))).Name
                            Dim viewFileWorker As ViewLogFileWorker = New ViewLogFileWorker(frmViewLog, sv, groupId, groupName, False, mdt)
                            Exit Sub
                        End If

                        ' Silent transfers stop here. Offline transfers stop unless a chat form is
                        ' already open for groupId.
                        If sv.SilentMode OrElse (isOffline AndAlso ICHAT_TABS.IsChatFormExsits(groupId) = False) Then Exit Sub
                        fromBare = sv._from.Bare

                        ' In a chatroom, "chatroomkey" replaces the sender's bare JID as the room
                        ' id.
                        If isGroupChat Then
                            groupId = iq.From.Bare
                            If iq.HasAttribute("chatroomkey") Then groupId = iq.GetAttribute("chatroomkey")
                            If ICHAT_TABS.IsGroupChatFormExsits(groupId) Then _xtab = ICHAT_TABS.GetGroupChatForm(groupId)
                            If _xtab Is Nothing Then
                                ' With no room tab, the file is accepted without one (and the room
                                ' is marked when offline) if the room's notification setting is
                                ' false or the log search has not finished. Only otherwise is a
                                ' tab created for it.
                                If OMDB.GetChatRoomNotificationByRoomKey(groupId) = False OrElse END_SEARCH_LOG = False Then
                                    If sv.SilentMode = False Then sv.Acceptfile()
                                    If isOffline Then NewMessageChatroomHelper.AddChatroom(groupId)
                                    Exit Sub
                                End If
                            End If
                            If isDownloadFile Then groupId = iq.GetAttribute("chatroomkey")
                            ' A blank chat message addressed to the sender's resource lets
                            ' CreateChatRoomForm build the room tab. The tab is then fetched, so
                            ' the FileWorker always gets a form.
                            If _xtab Is Nothing Then
                                Dim blankChatMsg As New Message
                                blankChatMsg.Type = MessageType.chat
                                blankChatMsg.To = New OM.Packet.Jid(sv._from.Resource)
                                blankChatMsg.Body = String.Empty
                                ChatRoom.CreateChatRoomForm(groupId, blankChatMsg, False)
                                _xtab = ICHAT_TABS.GetGroupChatForm(groupId)
                                fsarg = ICHAT_TABS.GetExtendsArg(_xtab, groupId)
                            Else
                                fsarg = ICHAT_TABS.GetExtendsArg(_xtab, groupId)
                                If DEFAULTVIEW Then frmMain.ExpandChatPanel()
                                ' The window flashes only when the client is active and the tab's
                                ' arguments ask for notification.
                                If xClient.IsActive Then
                                    If fsarg.IsNotification Then
                                        FlashWin.Flash(_xtab.Handle, CUInt(FlashWin.FLASH_COUNT))
                                    End If
                                End If
                            End If
                            Dim fw As New FileWorker(_xtab, fsarg, sv, groupName, False, mdt)
                        ElseIf fullUpdateChat Then
                            _xtab = ICHAT_TABS.GetGroupChatForm(groupId)
                            If _xtab IsNot Nothing Then
                                fsarg = ICHAT_TABS.GetExtendsArg(_xtab, groupId)
                                If DEFAULTVIEW Then frmMain.ExpandChatPanel()
                                Dim fw As New FileWorker(_xtab, fsarg, sv, groupName, False, mdt)
                            End If
                        Else
                            ' If the sender is not a known user, the transfer is closed and the IQ
                            ' is queued under the sender's JID before returning. A known sender
                            ' gets a chat window opened with an empty message, and the worker
                            ' attaches to it.
                            If ICHAT_TABS.IsChatFormExsits(fromBare) = False Then
                                Dim u As LUser = UserCollection.GetUser(CInt(UserID(sv._from)))
                                If u Is Nothing Then
                                    sv.CloseFile(True)
                                    sv = Nothing
                                    ToDoTask.Add(xClient, iq.From, iq, True)
                                    Exit Sub
                                Else
                                    Dim _fakeMsg As New Message
                                    _fakeMsg.Type = MessageType.chat
                                    _fakeMsg.To = u.JKey
                                    _fakeMsg.Body = String.Empty
                                    _xtab = ICHAT_TABS.OpenChatWindow(u, _fakeMsg, False, False, False, False, False, False, False)
                                    fsarg = ICHAT_TABS.GetExtendsArg(_xtab, fromBare)
                                    groupName = u.Name
                                    Dim fw As New FileWorker(_xtab, fsarg, sv, u.Name, False, mdt)
                                End If
                            Else
                                _xtab = ICHAT_TABS.GetChatForm(fromBare)
                                If DEFAULTVIEW Then frmMain.ExpandChatPanel()
                                fsarg = ICHAT_TABS.GetExtendsArg(_xtab, fromBare)
                                ' The sender name for an existing tab is resolved in the same way
                                ' as on the log-view route, with the message id replacing the save
                                ' hash when both "rid" and "messageid" are present.
                                Dim realHash = sv.SaveHash
                                If iq.HasAttribute("rid") = True AndAlso iq.HasAttribute("messageid") Then
                                    realHash = iq.GetAttribute("messageid")
                                End If
                                groupName = OMLOGDB.GetFromName(realHash, mdt)
                                If String.IsNullOrEmpty(groupName) Then groupName = UserCollection.GetUser(CInt(UserID(sv._from))).Name
                                Dim fw As New FileWorker(_xtab, fsarg, sv, groupName, False, mdt)
                            End If
                        End If

                        ' Requested downloads and retries update no recent-tab entry and raise no
                        ' notification.
                        If isDownloadFile OrElse isretryFile Then Exit Sub

                        If _xtab IsNot Nothing Then
                            ' The recent-tab preview and the popup both read "name:  file", with
                            ' two spaces after the colon.
                            If ICHAT_TABS.IsTabExists() Then UpdateFileInRecentTab(fsarg, sv._from.BareJid, fi.Name.ToString, groupName, fullUpdateChat)
                            If xClient.IsActive Then
                                ShowMessageNotification(String.Format("{0}:  {1}", groupName, fi.Name.ToString), fromBare, _xtab, Nothing, False, "", "", False, "")
                                _xtab.ChangeChatWindowState(fsarg, Nothing)
                            End If
                        End If
                    End If
                End If
                Exit Sub
            End If

            ' Pubsub IQs are ignored.
            If iq.SelectSingleElement(Of Pubsub)() IsNot Nothing Then
                Exit Sub
            End If

            If iq.SelectSingleElement(Of Vcard)() IsNot Nothing Then
                If iq.Type = IqType.get Then
                    ' A vCard get is a request for this client's details, answered by
                    ' ThreadSendUserAndSystemInformation.
                    Call ThreadSendUserAndSystemInformation()
                    Exit Sub
                ElseIf iq.Type = IqType.result Then
                    ' The contact id is taken from the sender's JID. Contacts that are unknown or
                    ' have no name go through roster creation; known contacts only have their
                    ' detail fields updated.
                    Dim vIq As New VcardIq(iq)
                    Dim contactId As Integer = CInt(UserID(iq.From.ToString))
                    Dim u As OM.User.User = UserCollection.GetUser(contactId)
                    If u Is Nothing OrElse String.IsNullOrEmpty(u.Name) Then
                        ' An "err" result for an unknown contact drops the tasks waiting on its
                        ' JID and its IQ id. It returns early, so no photo is stored.
                        If iq.HasAttribute("err") Then
                            ToDoTask.Remove(iq.From.ToString)
                            ToDoDelegateArgTask.Remove(iq.Id)
                            Exit Sub
                        Else
                            Dim ri As New RosterItem
                            ri.Name = vIq.Vcard.Nickname
                            ri.Jid = iq.From

                            Dim _groupname As String = Nothing, _photokey As String = Nothing
                            Dim _userStatus As Boolean = False
                            ' Only GROUPNAME, PHOTOKEY and USERSTATUS are read here. USERSTATUS
                            ' counts by its presence alone, and a repeated tag overwrites the
                            ' earlier value.
                            For Each childNode As Node In vIq.Vcard.ChildNodes
                                Dim ele = TryCast(childNode, Element)
                                If ele Is Nothing Then Continue For
                                Select Case ele.TagName
                                    Case "GROUPNAME"
                                        _groupname = ele.Value
                                    Case "PHOTOKEY"
                                        _photokey = ele.Value
                                    Case "USERSTATUS"
                                        _userStatus = True
                                End Select
                            Next
                            If Not String.IsNullOrEmpty(_groupname) Then ri.AddGroup(_groupname)
                            ' The flag tells ProcessRoster whether the user already existed. u is
                            ' read again afterwards so a user created by that step is picked up.
                            ProcessRoster(xClient, ri, CBool(IIf(u Is Nothing, False, True)), True, True)
                            u = UserCollection.GetUser(contactId)
                            If u IsNot Nothing Then
                                If _userStatus Then u.UserStatus = OM.User.UserStatus.OnlyMobile
                            End If
                            UpdatePhotoToDB(contactId, _photokey)

                            ' Tasks waiting on this JID run first. Then the delegate task keyed by
                            ' the IQ id gets a Message with that id and the user's JID as From.
                            ToDoTask.DoTask(iq.From.ToString)
                            If Not String.IsNullOrEmpty(iq.Id) AndAlso u IsNot Nothing Then
                                Dim __id As String = iq.Id
                                Dim rosteritemSend As New Message
                                rosteritemSend.Id = iq.Id
                                rosteritemSend.From = u.JKey
                                ToDoDelegateArgTask.DoTask(__id, rosteritemSend)
                            End If
                        End If
                    Else
                        If u IsNot Nothing Then
                            ' IsReadInfo is set and OnReadInfo raised once, and only if at least
                            ' one recognised tag was found.
                            Dim hasInfo As Boolean = False
                            For Each childNode As Node In vIq.Vcard.ChildNodes
                                Dim ele = TryCast(childNode, Element)
                                If ele Is Nothing Then Continue For
                                Select Case ele.TagName
                                    Case "GENDER"
                                        u.Gender = ele.Value : hasInfo = True
                                    Case "EMAIL"
                                        u.Email = ele.Value : hasInfo = True
                                    Case "MOBILE_PHONE"
                                        u.Phone = ele.Value : hasInfo = True
                                    Case "USERNAME"
                                        u.SystemUserName = ele.Value : hasInfo = True
                                    Case "HOSTNAME"
                                        u.HostName = ele.Value : hasInfo = True
                                    Case "HOSTIP"
                                        u.HostIP = ele.Value : hasInfo = True
                                    Case "HOSTIP4"
                                        u.HostIP4 = ele.Value : hasInfo = True
                                    Case "PHOTOKEY"
                                        u.PhotoKey = ele.Value : hasInfo = True
                                End Select
                            Next
                            If hasInfo Then
                                u.IsReadInfo = True
                                u.RaiseEvent_OnReadInfo()
                            End If
                        End If
                    End If

                    ' Photo handling runs for both the new-contact and known-contact paths. Images
                    ' with no format are stored as BMP.
                    If vIq.Vcard.Photo IsNot Nothing Then
                        Dim fm As ImageFormat = vIq.Vcard.Photo.ImageFormat
                        If fm Is Nothing Then fm = ImageFormat.Bmp
                        Dim ph_dto As OM.OMDB.DTO.Photo = OMDB.GetPhoto(CLng(contactId))
                        Dim photoFileKey As String
                        ' Without a stored photo, the key is "U", the contact id and a ten-digit
                        ' timestamp. If the stored key differs from the user's current key, the
                        ' old file is deleted (when the key is a valid name) and the user's key is
                        ' used instead.
                        If ph_dto Is Nothing Then
                            photoFileKey = String.Format("U{0}{1}", contactId, Now.ToString("MMddhhmmss", CultureInfo.InvariantCulture))
                        Else
                            photoFileKey = ph_dto.PhotoKey
                            If u IsNot Nothing Then
                                If Not photoFileKey.Equals(u.PhotoKey) Then
                                    If IsPhotoFileName(photoFileKey) Then DeleteUserPhoto(photoFileKey)
                                    photoFileKey = u.PhotoKey
                                End If
                            End If
                        End If
                        ' A key that is not a valid single file name is replaced with a freshly
                        ' built one.
                        If Not IsPhotoFileName(photoFileKey) Then
                            photoFileKey = String.Format("U{0}{1}", contactId, Now.ToString("MMddhhmmss", CultureInfo.InvariantCulture))
                        End If
                        ' Any file already under the chosen key is deleted first, so the saved
                        ' image replaces it inside PROFILE_PATH.
                        DeleteUserPhoto(photoFileKey)
                        Dim photoClient As String = Path.Combine(PROFILE_PATH, photoFileKey)
                        ' A missing image, or a failure while saving or resizing, clears the key,
                        ' so the database records an empty photo key for the contact.
                        Try
                            If vIq.Vcard.Photo.Image IsNot Nothing Then
                                vIq.Vcard.Photo.Image.Save(photoClient, fm)
                            Else
                                photoFileKey = String.Empty
                            End If
                            CheckProfileImageAndResize(photoClient)
                        Catch exs As Exception
                            LogData(exs)
                            photoFileKey = String.Empty
                        End Try
                        AddPhotoToDB(contactId, photoFileKey, fm.ToString)
                        Dim PhotoUser As Image = GetUserPhotofromkey(photoFileKey, contactId)
                        frmUsers.SetUserPhoto(contactId, PhotoUser)
                        frmUsers.ChangePhotoInRecentGrid(u)
                    End If
                End If
            ElseIf iq.Type = IqType.error Then
                ' The transfer is looked up in FileForms by the "filekey" attribute or, failing
                ' that, by BuildHash of the IQ's id, from and to. Code 404 marks no devices found,
                ' any other code marks it cancelled, and the transfer is closed in both cases.
                Dim vFileKey As String = iq.GetAttribute("filekey")
                If String.IsNullOrEmpty(vFileKey) Then
                    vFileKey = BuildHash(iq.Id, iq.From, iq.To)
                End If

                Dim tfServer As FileTransfer = DirectCast(FileForms(vFileKey), FileTransfer)
                If tfServer IsNot Nothing Then
                    If CInt(iq.Error.Code) = 404 Then
                        tfServer.NoDevicesFound = True
                    Else
                        tfServer.Cancelled = True
                    End If
                    tfServer.CloseFile(True)
                    Exit Sub
                End If
            ElseIf iq.Query IsNot Nothing AndAlso iq.Query.Namespace = "http://jabber.org/protocol/muc#owner" Then
                ChatRoom.CreateChatRoom(iq)
                Exit Sub
            ElseIf iq.Query IsNot Nothing Then
                If iq.Query.GetType().Equals(GetType(OM.Packet.protocol.iq.Version)) Then
                    ' A version request is answered in place: the IQ is swapped and turned into a
                    ' result, and filled with the client name, version and OS string before being
                    ' sent back.
                    If iq.Type = IqType.get Then
                        iq.Swap()
                        iq.Type = IqType.result
                        Dim v As OM.Packet.protocol.iq.Version = TryCast(iq.Query, OM.Packet.protocol.iq.Version)
                        v.Name = "OMClient"
                        v.Ver = "0.5"
                        v.Os = System.Environment.OSVersion.ToString
                        xClient.Send(iq)
                        Exit Sub
                    End If

                Else
                    ' A bytestream with a session id is only parked the first time: it is stamped
                    ' received="0", queued under "BYTESTREAM", and DoTaskFileByteStream is
                    ' registered with an interval of 3. When the IQ arrives again stamped "0" it
                    ' is checked at once; other values are ignored.
                    If iq.Query.GetType().Equals(GetType(ByteStream)) Then
                        Dim msi As ByteStream = TryCast(iq.Query, ByteStream)
                        If msi IsNot Nothing Then
                            If msi.Sid IsNot Nothing Then
                                If iq.HasAttribute("received") Then
                                    If iq.GetAttribute("received") = "0" Then CheckFileByteStream(iq)
                                Else
                                    iq.RemoveAttribute("received")
                                    iq.SetAttribute("received", "0")
                                    ToDoTask.Add(ExClient.Client, "BYTESTREAM", iq, False, False, 0S)
                                    ToDoIntervalTask.Add("BYTESTREAM", AddressOf DoTaskFileByteStream, 3)
                                End If
                                Exit Sub
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Failures are logged with the IQ's XML. If the log search has not ended,
            ' RequestViewLog is called again.
            If iq IsNot Nothing Then
                LogData("ProcessIQ-" & iq.ToString, ex)
                If END_SEARCH_LOG = False Then RequestViewLog()
            Else
                LogData("ProcessIQ", ex)
            End If
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Accepts only a non-empty name with no invalid file-name characters that is not "." or "..".
    ''' Combining it with PROFILE_PATH therefore points directly inside that folder.
    ''' </summary>
    Private Shared Function IsPhotoFileName(key As String) As Boolean
        If String.IsNullOrEmpty(key) Then Return False
        If key.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return False
        Return key <> "." AndAlso key <> ".."
    End Function

    ''' <summary>
    ''' Puts a "New File Transfer : name" line, with a translated prefix, into the chat's recent-tab
    ''' entry.
    ''' </summary>
    Public Shared Sub UpdateFileInRecentTab(xArg As ExtendsChatArgs, toJid As OM.Packet.Jid, fileName As String, fromDisplayName As String, isGroupFile As Boolean)
        Try
            If ICHAT_TABS.IsTabExists = False Then Exit Sub
            Dim _xtab As ChatMaster = ICHAT_TABS.GetChatForm(xArg.Key)
            Dim MSG As New Message
            MSG.Type = MessageType.chat
            MSG.To = toJid
            MSG.Body = ChangeLanguageForText("New File Transfer") & " : " & fileName

            Dim windowActive As Boolean = False
            ' When no chat form is found under xArg.Key, the window counts as inactive, so
            ' NewMessageExists becomes True and the grid shows the entry as new.
            If _xtab IsNot Nothing Then
                _xtab.ChangeEmojiMsgToCodeIntab(xArg, MSG, True)
                windowActive = IsChatWindowActive(_xtab, xArg)
            End If
            xArg.NewMessageExists = Not windowActive

            frmUsers.ChangeRecentTabUserGrid(xArg.Key, windowActive, String.Format("{0}:  {1}", fromDisplayName, fileName), isGroupFile, xArg.IsChatRoom, False, False, fromDisplayName, False, String.Empty, False, "", False, False, Nothing)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
