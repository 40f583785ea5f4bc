Imports System.Data.SqlTypes
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip
Imports OM.Common
Imports OM.OMDB.DTO
Imports OM.Packet
Imports OM.Packet.protocol
Imports OM.Packet.protocol.iq
Imports OM.Packet.protocol.client
Imports System.Threading.Thread
Imports OM.Client
Imports System.IO
Imports OM.File
Imports OM.Packet.protocol.advanced

Partial Friend NotInheritable Class Actions


#Region "File Transfer"

    ''' <summary>
    ''' Just delegate to the module.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub RequestViewLog()
        ' The interval task is removed first so the timer does not request the log again. The chat
        ' room request is queued only after the central log request has been issued.
        Try

            'Remove task to request view log from timer.

            ToDoIntervalTask.RemoveTask("RequestViewLog")

            'Request view log.

            RequestCentralLog(ExClient.Client)

            'Request chat room after request central log.

            ToDoTask.DoTask("RequestChatRoom")

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Finds a download form whose SaveHash equals the packet's orghash attribute. The result
    ''' starts as False, so any exception during the scan is swallowed and reported as "not in
    ''' progress".
    ''' </summary>
    Private Shared Function CheckAlreadyFileInProgress(ByVal iq As iq) As Boolean


        CheckAlreadyFileInProgress = False

        Try

            Dim org_hash As String = iq.GetAttribute("orghash")
            ' A missing attribute is compared as an empty string, so it matches a download form
            ' whose SaveHash is also empty.
            If org_hash Is Nothing Then org_hash = String.Empty


            For Each key As String In FileForms.Keys

                Dim x As FileTransfer = FileForms(key)

                ' Only download transfers are compared; upload forms are never treated as a
                ' duplicate.
                If x.IsDownloadFile Then

                    If x.SaveHash = org_hash Then
                        Return True
                    End If

                End If


            Next

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Runs whatever task is currently registered under the "BYTESTREAM" key, if any.
    ''' </summary>
    Private Shared Sub DoTaskFileByteStream()


        'Check is there bytestream iq to set.
        Try

            ToDoTask.DoTask("BYTESTREAM")
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Check is the sid in the Byte stream iq.
    ''' </summary>
    ''' <param name="iq"></param>
    ''' <remarks></remarks>
    Private Shared Sub CheckFileByteStream(ByVal iq As iq)

        Try


            ' TryCast yields Nothing when the query is not a ByteStream, and reading Sid then
            ' throws; the exception is caught and logged.
            Dim sid As String = TryCast(iq.Query, ByteStream).Sid

            For Each key In FileForms.Keys

                Dim frm As FileTransfer = FileForms(key)

                ' Empty slots in FileForms are skipped rather than aborting the scan.
                If frm Is Nothing Then Continue For

                ' Every form carrying the same SID receives the packet, with Nothing passed as the
                ' sender.
                If frm.SID = sid Then
                    frm.OnIq(Nothing, iq)
                End If

            Next


        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try

    End Sub

#End Region

#Region "Photo"

    ''' <summary>
    ''' Removes both the full-size and the small cached copy, which share the same file name under
    ''' different folders.
    ''' </summary>
    Public Shared Sub DeleteUserPhoto(ByVal photoKey As String)
        Try

            Func.DeleteFile(IO.Path.Combine(PROFILE_PATH, photoKey))
            Func.DeleteFile(IO.Path.Combine(PROFILE_SMALL_PATH, photoKey))

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub DeleteRoomPhoto(ByVal photoKey As String)
        Try

            ' Exits on an empty key so that neither photo folder itself is passed to DeleteFile,
            ' since Path.Combine with an empty second part returns the folder path.
            If String.IsNullOrEmpty(photoKey) Then Exit Sub

            Func.DeleteFile(IO.Path.Combine(CHATROOM_PHOTO_PATH, photoKey))
            Func.DeleteFile(IO.Path.Combine(CHATROOM_PHOTO_SMALL_PATH, photoKey))

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub


#End Region

#Region "Helper functions"

    ''' <summary>
    ''' Adapter with the String() signature used by task callbacks; args(0) is the task name, and an
    ''' empty array throws and is logged.
    ''' </summary>
    Private Shared Sub ToDoTaskSingleArg(ByVal args As String())
        Try

            ToDoTask.DoTask(args(0))

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works out the conversation key for a message: the sender's bare JID, or the recipient's when
    ''' the sender is the current user. For example, a message from me@host to bob@host returns
    ''' "bob@host".
    ''' </summary>
    Private Shared Function GetFromKey(ByVal msg As OM.Packet.protocol.client.Message) As String

        Dim fKey As String = String.Empty

        Dim fIsDomain As Boolean
        Dim user As LUser

        Try

            If msg.From Is Nothing Then Return fKey

            fKey = msg.From.Bare

            ' An empty Bare means the JID carries only a domain part, so the full string is used
            ' and later swapped for the known user's Key.
            If String.IsNullOrEmpty(fKey) Then
                fKey = msg.From.ToString()
                fIsDomain = True 'only domain(not bare or 3rd type)
            End If

            Dim userID As Long = Modcommon.UserID(fKey)

            user = UserCollection.GetUser(userID)

            If fIsDomain AndAlso Not user Is Nothing Then
                fKey = user.Key
            End If


            If userID = ExClient.Client.UserId Then 'server always returns me not others.

                ' Without a recipient, the current user's own key is returned.
                If msg.To Is Nothing Then Return fKey

                Dim toId As Long = Modcommon.UserID(msg.To)

                fKey = msg.To.Bare.ToString()
                user = UserCollection.GetUser(toId)

                ' A recipient JID with no server part is replaced by the stored user's Key when
                ' that user is known.
                If msg.To.Server Is Nothing AndAlso Not user Is Nothing Then
                    fKey = user.Key
                End If

            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try

        ' On an exception the key built so far is returned, which may be empty or still the
        ' sender's.
        Return fKey

    End Function

#End Region

#Region "Favourite Users and chat rooms"

    ''' <summary>
    ''' Favourite users and favourite chat rooms both go through the same AddFavoriteGroup call with
    ''' the message id.
    ''' </summary>
    Public Shared Sub SaveFavouriteUsers(ByVal messageID As String)
        Try

            CustomGroupHelper.AddFavoriteGroup(messageID)


        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub
    Public Shared Sub SaveFavouriteChatRooms(ByVal messageID As String)
        Try
            CustomGroupHelper.AddFavoriteGroup(messageID)
        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "All Users & Recent Chats Tab"

    ''' <summary>
    ''' The database write runs on a thread-pool thread so the caller's thread is not held up.
    ''' </summary>
    Public Shared Sub ThreadSaveFavUsersTab()
        Try

            ThreadPool.QueueUserWorkItem(Sub() SaveFavUsersTab())

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub ThreadSaveRecentUsersTab()
        Try

            ThreadPool.QueueUserWorkItem(Sub() SaveRecentUsersTab())

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' ALL_USERS_TAB_SELECTED is read when the worker runs, not when the work item was queued.
    ''' </summary>
    Public Shared Sub SaveFavUsersTab()
        Try

            Dim list As New List(Of Settings)
            list.Add(New Settings With {.Type = "AllUsersTab", .Value = Modcommon.ALL_USERS_TAB_SELECTED})
            Modcommon.OMDB.SaveSettings(list)

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The value is saved under setting type "RecentTab" and is read at run time, as in
    ''' SaveFavUsersTab.
    ''' </summary>
    Public Shared Sub SaveRecentUsersTab()
        Try

            Dim list As New List(Of Settings)
            list.Add(New Settings With {.Type = "RecentTab", .Value = Modcommon.RECENT_TAB_SELECTED})
            Modcommon.OMDB.SaveSettings(list)

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "V-Card Requests"

    ''' <summary>
    ''' Asks only for PHOTO and PHOTOKEY. Because photo is set and nickname is not,
    ''' RequestFilterVCard applies its duplicate-user check.
    ''' </summary>
    Public Shared Sub RequestVCard(ByVal xClient As XMPPClient, ByVal key As String)
        Actions.RequestFilterVCard(key, photo:=True, photokey:=True)
    End Sub

    Public Shared Sub RequestVCardPhotoOnly(ByVal uKey As String, ByVal interval As Short)
        Try

            ' When the flag is set, the user id is handed to DownloadProfileHelper. Otherwise a
            ' delayed task keyed "PHOTO_" plus the key is scheduled, so a user "alice" gets the
            ' task "PHOTO_alice".
            If Modcommon.Is_Above_1_8_1_Server Then
                DownloadProfileHelper.AddUser(Modcommon.UserID(uKey))
            Else
                ToDoIntervalTask.Add("PHOTO_" + uKey, AddressOf Actions.RequestVCardPhotoOnly, interval, New String() {uKey})
            End If

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Callback target for the "PHOTO_" interval task; args(0) carries the user key.
    ''' </summary>
    Public Shared Sub RequestVCardPhotoOnly(ByVal args As String())
        Try
            Actions.RequestVCardPhotoOnly(args(0))

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RequestVCardPhotoOnly(ByVal key As String)
        Try

            ' Despite the name, this asks for the profile fields and PHOTOKEY but not PHOTO.
            ' Because photo is False, the VCardUsersHelper check is skipped.
            Actions.RequestFilterVCard(key, nickname:=True, gender:=True, groupname:=True, mobilephone:=True, email:=True, photokey:=True, systemUsername:=True, hostname:=True, hostip:=True)

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Request specific info from server.
    ''' </summary>
    ''' <param name="key">Jabberid or username of the user.</param>
    ''' <remarks></remarks>
    Public Shared Sub RequestFilterVCard(ByVal key As String,
                                         Optional ByVal [nickname] As Boolean = False,
                                         Optional ByVal gender As Boolean = False,
                                         Optional ByVal groupname As Boolean = False,
                                         Optional ByVal mobilephone As Boolean = False,
                                         Optional ByVal [email] As Boolean = False,
                                         Optional ByVal photo As Boolean = False,
                                         Optional ByVal photokey As Boolean = False,
                                         Optional ByVal [systemUsername] As Boolean = False,
                                         Optional ByVal [hostname] As Boolean = False,
                                         Optional ByVal [hostip] As Boolean = False,
                                         Optional ByVal vid As String = "",
                                         Optional ByVal dest As String = "",
                                         Optional ByVal needClientInfo As Boolean = False)
        Try

            ' The duplicate guard applies only to photo requests without nickname. Once the id is
            ' registered, further calls for the same user return without sending until the id is
            ' cleared elsewhere.
            If photo AndAlso Not nickname Then

                'if photo info is sent, lets check user is not already in photo que
                Dim userId As Long = Modcommon.UserID(key)
                If VCardUsersHelper.CheckUserExists(userId) Then Exit Sub

                VCardUsersHelper.AddUser(userId)
                'wait for response from vcardhandler
            End If

            Dim iq As New VcardIq()

            ' A caller-supplied id lets the reply be matched to this request; otherwise the id
            ' VcardIq assigns is kept.
            If Not String.IsNullOrEmpty(vid) Then
                iq.Id = vid
            End If

            iq.Type = IqType.get
            iq.[To] = New Jid(key)

            If Not String.IsNullOrEmpty(dest) Then
                iq.SetAttribute("dest", dest)
            End If

            ' Each requested field becomes an empty child of a "vcard-temp-filter" element.
            ' Children follow the order of the If blocks, so RequestVCard produces PHOTO then
            ' PHOTOKEY.
            Dim filter As Element = New Element()
            filter.TagName = "filter"
            filter.Namespace = "vcard-temp-filter"

            Dim el As Element

            If nickname Then
                el = New Element()
                el.TagName = "NICKNAME"
                filter.AddChild(el)
            End If

            If gender Then
                el = New Element()
                el.TagName = "GENDER"
                filter.AddChild(el)
            End If

            If groupname Then
                el = New Element()
                el.TagName = "GROUPNAME"
                filter.AddChild(el)
            End If

            If mobilephone Then
                el = New Element()
                el.TagName = "MOBILE_PHONE"
                filter.AddChild(el)
            End If

            If [email] Then
                el = New Element()
                el.TagName = "EMAIL"
                filter.AddChild(el)
            End If

            If systemUsername Then
                el = New Element()
                el.TagName = "USERNAME"
                filter.AddChild(el)
            End If

            If hostname Then
                el = New Element()
                el.TagName = "HOSTNAME"
                filter.AddChild(el)
            End If

            If hostip Then
                el = New Element()
                el.TagName = "HOSTIP"
                filter.AddChild(el)
            End If

            If photo Then
                el = New Element()
                el.TagName = "PHOTO"
                filter.AddChild(el)
            End If

            If photokey Then
                el = New Element()
                el.TagName = "PHOTOKEY"
                filter.AddChild(el)
            End If


            ' The filter is attached even when no flag is set, giving an empty filter element.
            iq.Vcard.AddChild(filter)

            ' clientinfo is always sent, as Func.CBit's conversion of needClientInfo.
            iq.SetAttribute("clientinfo", Func.CBit(needClientInfo))

            ExClient.Client.Send(iq)

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Send Profile"

    ''' <summary>
    ''' Updates only the in-memory user object for the current user; no packet is sent here, and any
    ''' exception is silently ignored.
    ''' </summary>
    Public Shared Sub SendUserProfile()

        Try

            'make user network profile go out.

            Dim user As LUser = UserCollection.GetUser(ExClient.Client.UserId)
            If user IsNot Nothing Then
                user.SystemUserName = Environment.UserName
                user.HostName = Environment.MachineName
                user.HostIP = LOCAL_IP_ADDRESS
            End If

        Catch

        End Try

    End Sub
    Public Shared Sub ThreadSendUserAndSystemInformation()
        Try

            ThreadPool.QueueUserWorkItem(Sub() SendUserAndSystemInformation())


        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a set-type vCard with no recipient, carrying the user's display name and role plus the
    ''' machine details returned by UserAndSystemInfo.Read.
    ''' </summary>
    Public Shared Sub SendUserAndSystemInformation()
        Try

            'My user info is sent as only server can handle it. The other clients cannot
            'handle myself info.


            Dim iq As New VcardIq
            Dim el As Element
            Dim ud As UserAndSystemInfoDetail

            ud = UserAndSystemInfo.Read()


            iq.Type = IqType.set

            el = New Element("NICKNAME")
            el.Value = ExClient.Client.Displayname
            iq.Vcard.AddChild(el)

            el = New Element("USERNAME")
            el.Value = ud.Username
            iq.Vcard.AddChild(el)

            el = New Element("HOSTNAME")
            ' HOSTNAME is filled from UserDomainname, not from the machine name used in
            ' SendUserProfile.
            el.Value = ud.UserDomainname
            iq.Vcard.AddChild(el)

            el = New Element("OS")
            el.Value = ud.OS
            iq.Vcard.AddChild(el)

            el = New Element("RAM")
            el.Value = ud.RAM
            iq.Vcard.AddChild(el)

            el = New Element("PROCESSOR")
            el.Value = ud.Processor
            iq.Vcard.AddChild(el)

            el = New Element("OSBIT")
            el.Value = ud.OSBit
            iq.Vcard.AddChild(el)

            el = New Element("ROLE")
            el.Value = ExClient.Client.Role
            iq.Vcard.AddChild(el)

            el = New Element("VERSION")
            el.Value = ud.Version
            iq.Vcard.AddChild(el)

            ExClient.Client.Send(iq)

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

#End Region

#Region "Last Read Messages"

    Public Shared Sub RequestReadMessages(ByVal type As String, ByVal aLastMessageID As String(), Optional ackUserID As Long = 0)
        Try

            ' For "S" and "R", ids come from the last-read log; for "A", they come from the
            ' acknowledgement log for ackUserID. Any other type keeps the array the caller passed.
            Select Case type
                Case "S", "R"

                    aLastMessageID = Modcommon.OMLOGDB.GetLastReadMessageID(type)

                Case "A"

                    aLastMessageID = Modcommon.OMLOGDB.GetAcknowledgementLastReadMessageID(ackUserID)

            End Select

            ' With no ids, only the current time is stored as the update date and nothing is sent.
            If aLastMessageID Is Nothing OrElse aLastMessageID.Count = 0 Then

                SaveMessageUpdatedDate()
                Exit Sub

            End If

            Dim updatedDate As String = Modcommon.OMDB.GetSettingsValue("ReadMessageUpdatedDate", "", False)

            Dim m As New OM.Packet.protocol.client.Message
            m.Type = MessageType.chat
            m.From = ExClient.Client.MyJid


            'use attributes to avoid the client receive messages.
            'backward compatibility. Client can disabled it by adding this attribute.

            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", 74)
            ' mid holds the first id, with "|" and the user id appended when ackUserID is
            ' positive. Ids {"m1","m2"} with ackUserID 7 give mid "m1|7" and amid "m1,m2".
            m.SetAttribute("mid", aLastMessageID(0) & IIf(ackUserID > 0, $"|{ackUserID}", ""))
            m.SetAttribute("amid", String.Join(",", aLastMessageID))
            m.SetAttribute("rmtype", type)

            If Not String.IsNullOrEmpty(updatedDate) Then
                ' The stored date is kept in UTC, so it is converted to local time before
                ' UTCFormatDate formats it for the dt attribute.
                m.SetAttribute("dt", StringHelper.UTCFormatDate(Common.Modcommon.ToDateTime(updatedDate).ToLocalTime))

            End If

            ExClient.Client.Send(m)


        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The stamp is written only when chat logs are saved; RequestReadMessages later sends it as
    ''' the dt attribute.
    ''' </summary>
    Public Shared Sub SaveMessageUpdatedDate()
        Try

            If Not Modcommon.CHATLOG_SAVE Then Exit Sub

            Modcommon.OMDB.SaveSettingstoDB("ReadMessageUpdatedDate", Common.ConvertFullDate(Now.ToUniversalTime))

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub



    ''' <summary>
    ''' Drops both shared id lists; UpdateReadMessages recreates UNREAD_MESSAGE_IDS when it next
    ''' needs it.
    ''' </summary>
    Private Shared Sub ClearUnreadMessageIDs()

        UNREAD_MESSAGE_IDS = Nothing
        ACKNOWLEDGEMENT_MESSAGE_IDS = Nothing

    End Sub

    Private Shared Sub UpdateAcknowledgementMessages(m As OM.Packet.protocol.client.Message)

        Try

            ProcessAcknowledgementMessage(m)

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The body is a comma-separated list of entries. Each entry is pipe-separated as message id,
    ''' read date, user id and, from the fifth field on, table data. "m1|d|42" yields MessageID
    ''' "m1", UserID 42, the user's name if known, and an empty TableName.
    ''' </summary>
    Public Shared Sub ProcessAcknowledgementMessage(m As OM.Packet.protocol.client.Message)


        Try

            Dim lists As List(Of LastSingleChatAckLog) = New List(Of LastSingleChatAckLog)

            For Each aData As String In m.Body.Split(",")

                If String.IsNullOrEmpty(aData) Then Continue For

                Dim ackData As String() = aData.Split("|")
                Dim displayName As String = String.Empty
                Dim userId As Long = 0
                Dim tableName As String = String.Empty

                ' An entry with fewer than three fields throws here, which abandons the whole
                ' batch before anything is stored.
                If Not String.IsNullOrEmpty(ackData(2)) Then

                    ' A non-numeric user id leaves userId at 0, and the display name stays empty.
                    Long.TryParse(ackData(2), userId)

                    Dim user = UserCollection.GetUser(userId)
                    If Not user Is Nothing Then
                        displayName = user.Name
                    End If
                End If

                If ackData.Length > 4 Then
                    tableName = DownloadLogsHelper.ReadReplaceData(ackData(4))
                End If

                lists.Add(New LastSingleChatAckLog() With {
                    .MessageID = ackData(0),
                    .ReadDate = Common.Modcommon.ToDateTime(ackData(1)),
                    .DisplayName = displayName,
                    .UserID = userId,
                    .TableName = tableName
                    })

            Next

            If lists.Count > 0 Then

                ' Rows are sorted by message id and then read date before the bulk update.
                lists = lists.OrderBy(Function(r) r.MessageID).ThenBy(Function(r) r.ReadDate).ToList()

                Modcommon.OMLOGDB.UpdateSingleChatAcknowledgedUsers(lists)

                AckActions.LoadAcknowledgementMessages()

            End If

            ' The recent-tab refresh is scheduled even when no entry was parsed; the same key is
            ' used by UpdateReadMessages.
            ToDoIntervalTask.Add("RECENTTAB", AddressOf LoadRecentTab, 5)

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Chat-room and "GA" replies go to ChatRoom handlers. Other replies update unread ids only
    ''' when marked matched="1" and carrying a body.
    ''' </summary>
    Private Shared Sub UpdateReadMessages(m As OM.Packet.protocol.client.Message)

        Try

            If m.HasAttribute("chatroom") Then
                ChatRoom.UpdateReadMessages(m)
                Exit Sub
            End If

            Dim rmType As String = m.GetAttribute("rmtype")

            'Check is it group chat message

            If rmType = "GA" Then
                ChatRoom.UpdateGroupChatReadMessages(m)
                Exit Sub
            End If


            ' Created on demand because ClearUnreadMessageIDs sets it to Nothing.
            If UNREAD_MESSAGE_IDS Is Nothing Then UNREAD_MESSAGE_IDS = New List(Of String)

            Dim fromRecentOpen As Boolean = False
            If m.HasAttribute("matched") AndAlso m.GetAttribute("matched") = "1" Then
                fromRecentOpen = True
            End If

            If fromRecentOpen AndAlso Not String.IsNullOrEmpty(m.Body) Then

                ' A missing rmtype is treated as "S", the sent-messages case.
                If String.IsNullOrEmpty(rmType) Then rmType = "S"

                Dim unreadMessageIds As String() = m.Body.Split(",")
                Dim newLst As List(Of String) = unreadMessageIds.ToList
                Dim fromToChatOpened As Boolean = (rmType = "R")

                ' Acknowledgement replies leave here, so they skip both the "R" window opening and
                ' the date stamp below.
                If rmType = "A" Then

                    UpdateAcknowledgementMessages(m)
                    Exit Sub

                End If


                ' Only the first pipe field of each entry is kept as the id. For "R", entries
                ' already in AckUnreadMessageCollection are dropped from newLst instead of being
                ' added.
                For Each unreadMessageId In unreadMessageIds

                    If String.IsNullOrEmpty(unreadMessageId.Trim) Then Continue For
                    Dim message As String() = unreadMessageId.Split("|")

                    If fromToChatOpened AndAlso AckUnreadMessageCollection.CheckMessageExists(message(0)) Then
                        newLst.Remove(unreadMessageId)
                    Else
                        UNREAD_MESSAGE_IDS.Add(message(0))
                    End If
                Next

                ' Open chat tabs are refreshed only for sent-message replies and only when at
                ' least one chat form exists.
                If rmType = "S" AndAlso Util.ChatForms.Count > 0 Then
                    ICHAT_TABS.UpdateUnreadMessageToAllChats(UNREAD_MESSAGE_IDS)
                End If

                ' The array is replaced only when entries were removed, so the database update
                ' gets the filtered list.
                If fromToChatOpened AndAlso newLst.Count <> unreadMessageIds.Count Then unreadMessageIds = newLst.ToArray()

                Modcommon.OMLOGDB.UpdateUnreadMessages(unreadMessageIds, rmType)

                'Update status to the database
                'by default update sent messages

                ToDoIntervalTask.Add("RECENTTAB", AddressOf LoadRecentTab, 5)

            End If

            ' For "R", chat windows are opened with every id collected so far, including ids from
            ' earlier replies, since the shared list is not cleared here.
            If rmType = "R" Then
                'Open chat windows forms to set readmessages to gridview.
                ChatLogHelper.OpenChatWindows(UNREAD_MESSAGE_IDS.ToArray(), Nothing)

            End If

            ' The stamp is written after processing, so the next RequestReadMessages asks only for
            ' changes since this reply.
            SaveMessageUpdatedDate()

        Catch ex As Exception
            Common.Func.LogData(ex)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Does nothing unless recent users are shown; it reloads the list when that tab is selected
    ''' and otherwise refreshes only its count, ignoring any exception.
    ''' </summary>
    Public Shared Sub LoadRecentTab()
        Try
            If Modcommon.SHOW_RECENT_USERS Then
                If Modcommon.RECENT_TAB_SELECTED Then
                    frmUsers.ShowRecentUsers("")
                Else
                    frmUsers.SetRecentTabCount()
                End If
            End If

        Catch

        End Try
    End Sub

End Class
