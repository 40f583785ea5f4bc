' Replays messages that were queued in the local log database while the client was offline, then
' sends the read and acknowledgement reports that were stored in the same way. It also splits a
' bulk presence message into single presence stanzas, copies weekly rank data into the in-memory
' users, answers and forwards device-info messages, and collects chat room keys and user photos.
' Data moves from Modcommon.OMLOGDB or Modcommon.OMDB, through UserCollection and ICHAT_TABS
' lookups, into messages or FileTransfer objects that go out through ExClient.Client. Processed
' rows are then deleted from the database. Presence handling waits until the roster has ended, and
' rank assignment runs only after the rank update has written to the database.
Imports System.Web.Script.Serialization
Imports System.Globalization.CultureInfo
Imports System.Threading
Imports NAudio.Wave
Imports TortaTro.AC
Imports OM.Common
Imports OM.Common.Modcommon
Imports OM.Packet.protocol
Imports OM.Packet.protocol.client
Imports OM.Packet.Operation
Imports OM.Packet.protocol.advanced
Imports OM.DragDrop
Imports OM.ChatCommands
Imports OM.File
Imports System.IO
Imports OM.Packet
Imports OM.RD
Imports System.Text
Imports OMDB = OM.OMDB

Partial Friend NotInheritable Class Actions

    ''' <summary>
    ''' Each stored item takes one of four paths, checked in this order: chat room, announcement or
    ''' mail, one-to-one file, unread chat. After the loop the stored messages are deleted. Unless
    ''' this is a peer client, the stored read and acknowledgement reports are then sent and
    ''' cleared.
    ''' </summary>
    Public Shared Sub SendOfflineMsgFromDB(ByVal userid As Integer)
        ' The loop walks this separate list. resultlist itself is also handed to
        ' ReUpdateEditedOfflineMessage.
        Dim omlist As New List(Of OMDB.DTO.OfflineMessage)
        Try

            Dim resultlist = Modcommon.OMLOGDB.GetOfflineMsg(userid)
            If resultlist IsNot Nothing Then
                omlist.AddRange(resultlist)
                ReUpdateEditedOfflineMessage(resultlist)
            End If
            If omlist IsNot Nothing Then
                For Each m As OMDB.DTO.OfflineMessage In omlist
                    Try
                        Dim uid As Long?

                        Dim pmsg As New Protocol.client.Message
                        uid = m.UserID

                        Dim u As LUser = UserCollection.GetUser(uid)
                        ' Every ID is added here, before any Continue For below can skip the item.
                        Modcommon.OFFLINE_FILE_LIST.Add(m.MessageID)

                        ' Set for every item, but only the branches that send pmsg carry it out.
                        pmsg.SetAttribute("dt", UTCFormatDate(m.CreatedTime))
                        Dim ffailed As Boolean
                        ' A Nothing IsRetryFile leaves ffailed False.
                        If m.IsRetryFile IsNot Nothing Then
                            ffailed = m.IsRetryFile
                        End If
                        ' Chat room is tested first, so a chat-room file is handled here and never
                        ' reaches the file branch below.
                        If m.IsChatRoom Then
                            Dim chatroomname = m.ToName
                            If ICHAT_TABS.IsGroupChatFormExsits(chatroomname) Then
                                Dim chatform As ChatMaster = ICHAT_TABS.GetGroupChatForm(chatroomname)
                                chatform.SetServerDeliveredMessage(ICHAT_TABS.GetExtendsArg(chatform, chatroomname), m.MessageID)
                            End If
                            ' The table name comes from the creation time. The same name is sent
                            ' as mtable further down.
                            Modcommon.OMLOGDB.UpdateUnreadMessage(Modcommon.OMLOGDB.CTableName(m.CreatedTime), 0, m.MessageID, False)
                            ' The local display name is the resource. Room "team" and display name
                            ' "ann" give "team/ann".
                            Dim rjid As New Jid(String.Format("{0}/{1}", m.ToName, ExClient.Client.Displayname))
                            If m.IsFile Then
                                Dim filetransfer As New FileTransfer
                                filetransfer.Init(rjid, m.FilePath, "", m.FileMode, "", True, "", "", 1, m.MessageID, True, m.SID, False, "", "", "", "", ffailed, False, False, False, False, False, False, False, #1/1/1900#, "", "", m.FileDescription, False, "", False, False)
                                ' DoEvents lets pending window messages run between the transfers
                                ' of a long replay.
                                Application.DoEvents()
                            Else
                                pmsg.Type = MessageType.groupchat
                                pmsg.To = New Jid(String.Format("{0}/{1}", m.ToName, ExClient.Client.Displayname))
                                pmsg.Body = m.Message
                                pmsg.Id = m.MessageID
                                pmsg.SetAttribute("ft", m.Format)
                                ' offline and chatroom mark this as a replayed room message.
                                pmsg.SetAttribute("offline", "1")
                                pmsg.SetAttribute("chatroom", "1")

                                If If(m.IsAcknowledgement, False) Then
                                    pmsg.SetAttribute("ack", "1")
                                End If

                                ' An edit carries the stored ID in XReplace, so the receiver
                                ' treats it as a replacement of the earlier message.
                                If m.IsEdit Then
                                    pmsg.XReplace = New MessageReplace
                                    pmsg.XReplace.Id = m.MessageID
                                Else
                                    pmsg.Id = m.MessageID
                                End If

                                If Not String.IsNullOrEmpty(m.ReplyMessageID) Then
                                    pmsg.SetAttribute("rid", m.ReplyMessageID)
                                End If

                                pmsg.SetAttribute("mtable", Modcommon.OMLOGDB.CTableName(m.CreatedTime))
                                ExClient.Client.Send(pmsg)
                            End If
                        ElseIf If(m.IsAnnouncement = True, True, If(m.IsMail, False)) Then

                            If m.IsFile Then

                                Dim filetransfer As New FileTransfer
                                ' In this branch Subject is used as the target JID.
                                filetransfer.Init(New Jid(m.Subject), m.FilePath, m.Format, True, m.MessageID, False, m.ToName, m.Message, 1, "", True, "", False, "", "", "", "", False, False, False, False, False, False, False, False, #1/1/1900#, "", "", "", False, "", False, False)
                            Else
                                pmsg.Type = MessageType.headline
                                pmsg.Body = m.Message
                                ' The headline gets a new unique ID. The stored ID travels in the
                                ' messageid attribute instead.
                                pmsg.Id = Func.GetUniqueAlphaNumericID
                                ' mt is 13 only when MType is True; False and Nothing both give 3.
                                If If(m.MType, False) = True Then
                                    pmsg.SetAttribute("mt", 13)
                                Else
                                    pmsg.SetAttribute("mt", 3)
                                End If
                                pmsg.SetAttribute("cmd", 8)
                                pmsg.SetAttribute("dest", m.ToName)
                                pmsg.SetAttribute("messageid", m.MessageID)
                                pmsg.SetAttribute("pluginid", m.Plugin)
                                ' Serverkey is both the to attribute and the actual recipient JID.
                                pmsg.SetAttribute("to", m.Serverkey)
                                pmsg.To = New Jid(m.Serverkey)
                                ' Mail carries subject, priority, cc and date. An announcement
                                ' carries mail="A" and the close value.
                                If If(m.IsMail, False) Then
                                    pmsg.SetAttribute("tou", m.Format)
                                    pmsg.SetAttribute("files", m.FilesAttached)
                                    pmsg.SetAttribute("mdate", UTCFormatDate(CToDateTime(m.CreatedTime)))
                                    pmsg.SetAttribute("mail", "")
                                    pmsg.SetAttribute("sub", m.Subject)
                                    pmsg.SetAttribute("pry", m.Priority)
                                    pmsg.SetAttribute("cc", m.CCusers)
                                Else
                                    pmsg.SetAttribute("files", m.FilesAttached)
                                    pmsg.SetAttribute("mail", "A")
                                    pmsg.SetAttribute("close", m.AutoClose)
                                End If

                                pmsg.From = ExClient.Client.MyJID

                                ExClient.Client.Send(pmsg)
                            End If

                        ElseIf If(m.IsFile, False) Then
                            ' Skipped when the file is gone or the user is unknown. Its ID was
                            ' still recorded and its row is still deleted after the loop.
                            If Not IO.File.Exists(m.FilePath) OrElse u Is Nothing Then
                                Continue For
                            End If
                            Dim chatform As ChatMaster

                            If ICHAT_TABS.IsChatFormExsits(u.Key) Then
                                chatform = ICHAT_TABS.GetChatForm(u.Key)
                            End If


                            Application.DoEvents()

                            Dim filetransfer As New FileTransfer
                            Dim toJid As Jid = u.JKey
                            Dim filestr As String = m.FilePath
                            Dim sendmsg As Boolean = True
                            Dim starttransfer As Boolean
                            Dim filemode As Boolean
                            Dim extendsargs = ICHAT_TABS.GetExtendsArg(chatform, u.Key)

                            ' A path without an extension is treated as a folder and joined with
                            ' FileName, using the stored FileMode. For example "C:\out" and
                            ' "a.txt" give "C:\out\a.txt". A path with an extension marks the
                            ' transfer to start, and sendmsg is turned off when a chat window is
                            ' open.
                            If String.IsNullOrEmpty(Path.GetExtension(filestr)) Then
                                filestr = Path.Combine(filestr, m.FileName)
                                filemode = m.FileMode
                            Else
                                starttransfer = True
                                If chatform IsNot Nothing Then
                                    sendmsg = False
                                End If
                            End If

                            filetransfer.Init(toJid, filestr, "", filemode, "", False, "", "", 1, m.MessageID, sendmsg, m.SID, False, "", "", "", "", ffailed, False, True, False, False, False, False, False, #1/1/1900#, "", "", m.FileDescription, False, "", False, False)

                            ' The FileWorker is built only for an extension-bearing path with an
                            ' open chat form. It is not kept in any variable.
                            If starttransfer = True AndAlso chatform IsNot Nothing Then
                                Dim fileworker As New FileWorker(chatform, extendsargs, filetransfer, "", False, #1/1/1900#)
                            End If

                            Application.DoEvents()

                        ElseIf If(m.IsUnread, False) Then
                            ' Unread chat needs a known user to address, so unknown senders are
                            ' skipped.
                            If u Is Nothing Then
                                Continue For
                            End If
                            ExClient.Client.IsActive = True
                            pmsg.Type = MessageType.chat
                            pmsg.To = u.JKey
                            pmsg.Body = m.Message
                            ' ft is added only when a format is stored.
                            If Not String.IsNullOrEmpty(m.Format) Then
                                pmsg.SetAttribute("ft", m.Format)
                            End If
                            If If(m.IsAcknowledgement, False) Then
                                pmsg.SetAttribute("ack", "1")
                            End If

                            If m.IsEdit Then
                                pmsg.XReplace = New MessageReplace
                                pmsg.XReplace.Id = m.MessageID
                            Else
                                pmsg.Id = m.MessageID
                            End If

                            If Not String.IsNullOrEmpty(m.ReplyMessageID) Then
                                pmsg.SetAttribute("rid", m.ReplyMessageID)
                            End If

                            pmsg.SetAttribute("mtable", Modcommon.OMLOGDB.CTableName(m.CreatedTime))
                            ExClient.Client.Send(pmsg)
                            Application.DoEvents()
                        End If
                    Catch ex As Exception
                        ' A failing item is logged and the loop moves on, so one bad row does not
                        ' stop the rest.
                        Func.LogData("SendOfflineMsgfromdb-For", ex)
                    End Try
                    ' 100 ms pause per item, so 50 items take at least five seconds.
                    Thread.Sleep(100)
                Next
                ' Called once, after the loop, whenever the list had items, including items that
                ' were skipped or failed.
                If omlist.Count > 0 Then Modcommon.OMLOGDB.DeleteOfflineMsg()
            End If

            ' A peer client stops here and sends no stored read reports.
            If ExClient.Client.IsPeerClient Then Exit Sub

            Dim offlinereadmessageids As List(Of OMDB.DTO.OfflineReadMessageIds) = Modcommon.OMLOGDB.GetOfflineReadMessageIds
            If offlinereadmessageids IsNot Nothing Then
                If offlinereadmessageids.Count > 0 Then


                    Dim uid As Long
                    Dim tojid As Jid

                    Dim stbMsgids As New StringBuilder
                    Dim tableName As String
                    ' Type "SR" deletes a starred message. IsAcknowledge sends an acknowledge
                    ' report and IsAcknowledged sends an acknowledged report. Any other row is
                    ' batched into displayed reports.
                    For Each m In offlinereadmessageids
                        Dim isChatRoom As Boolean = False
                        tojid = Nothing
                        ' Nothing flags are set to False so the Boolean tests below always see a
                        ' value.
                        If m.IsAcknowledge Is Nothing Then
                            m.IsAcknowledge = False
                        End If
                        If m.IsAcknowledged Is Nothing Then
                            m.IsAcknowledged = False
                        End If
                        If m.IsChatRoom Is Nothing Then
                            m.IsChatRoom = False
                        End If

                        If m.Type = "SR" Then
                            StarredMessagesHelper.SendDeleteStarredMessage(m.MessageID, m.UserID, m.GroupChatKey, m.MessageReadDate)
                        Else
                            If m.IsAcknowledge Then

                                ' A positive UserID addresses the user's JID. Otherwise
                                ' GroupChatKey is used as the JID. An unknown user leaves tojid
                                ' Nothing, and no report is sent.
                                If m.UserID > 0 Then
                                    Dim u As OM.User.UserInfo = UserCollection.GetUser(m.UserID)
                                    If u IsNot Nothing Then
                                        tojid = u.JKey
                                    End If
                                Else
                                    tojid = New Jid(m.GroupChatKey)
                                    isChatRoom = Not m.IsChatRoom
                                End If


                                If tojid IsNot Nothing Then
                                    MessageAcknowledgement.SendAcknowledgeReport(tojid, m.MessageID, m.TableName, False, isChatRoom, m.IsChatRoom)
                                End If

                            ElseIf m.IsAcknowledged Then

                                If m.UserID > 0 Then
                                    Dim u As OM.User.UserInfo = UserCollection.GetUser(m.UserID)
                                    If u IsNot Nothing Then
                                        tojid = u.JKey
                                    End If
                                Else
                                    tojid = New Jid(m.GroupChatKey)
                                    isChatRoom = Not m.IsChatRoom
                                End If

                                If tojid IsNot Nothing Then
                                    MessageAcknowledgement.SendAcknowledgedReport(tojid, m.MessageID, m.TableName, False, False, m.IsChatRoom)
                                End If

                            Else


                                ' Consecutive rows with the same UserID and TableName are joined
                                ' into one comma list, and a change flushes the list. For example
                                ' (5,T1,a),(5,T1,b),(7,T1,c) sends "a,b" to user 5 and then "c" to
                                ' user 7. uid starts at 0 and tableName at Nothing, so the first
                                ' row finds an empty builder and only starts a batch.
                                If uid <> m.UserID OrElse tableName <> m.TableName Then
                                    If stbMsgids.Length > 0 Then
                                        ' Drops the trailing comma before sending.
                                        stbMsgids.Remove(stbMsgids.Length - 1, 1)
                                        Dim u As OM.User.UserInfo = UserCollection.GetUser(uid)
                                        If u IsNot Nothing Then
                                            MessageAcknowledgement.SendDisplayedReport(u.JKey, stbMsgids.ToString, tableName, False)
                                        End If
                                    End If
                                    stbMsgids = New StringBuilder
                                End If
                                stbMsgids.Append(m.MessageID).Append(",")
                                uid = m.UserID
                                tableName = m.TableName

                            End If

                        End If
                    Next
                    ' Flushes the last batch, which the loop never sends itself.
                    If stbMsgids.Length > 0 Then
                        stbMsgids.Remove(stbMsgids.Length - 1, 1)
                        Dim u As OM.User.UserInfo = UserCollection.GetUser(uid)
                        If u IsNot Nothing Then
                            MessageAcknowledgement.SendDisplayedReport(u.JKey, stbMsgids.ToString, tableName, False)
                        End If
                    End If
                    ' Cleared after sending, including rows whose user could not be found.
                    Modcommon.OMLOGDB.DeleteOfflineReadMessageIds()

                End If
            End If

        Catch ex As Exception

            Func.LogData(ex)
        End Try


    End Sub

    Public Shared Sub ProcessUserPresence(ByVal m As Protocol.client.Message)
        Try
            If Not ExClient.Client.IsRosterEnd Then
                ToDoTask.Add(ExClient.Client, "UserPresence", m, False, False, 0)
                Exit Sub
            End If
            Dim rvalues() As String = m.Body.Split("|")
            Dim args() As String

            Dim Syncid As String = m.GetAttribute("sid")
            Dim minifyargs = m.HasAttribute("minify")
            Dim syncpsms = m.HasAttribute("syncpersonalmessage")
            ' Reset to True in the second Try below, even if this block throws.
            ExClient.Client.IsUsersLoaded = False '# To avoid loading usercontrol until the presence process is completed.
            For Each rvalue In rvalues
                args = rvalue.Split("^")

                Dim p As New Protocol.client.Presence

                ' For example "bob^away^Lunch>K>ok^p1" gives sender bob, show away, status
                ' "Lunch^ok" and photo p1.
                p.From = CreateJID(args(0))
                p.To = m.To
                ' "F" means offline. Any other value is parsed as a ShowType name.
                If args(1).Equals("F") Then
                    p.Type = Protocol.client.PresenceType.unavailable
                    p.Show = Protocol.client.ShowType.Offline
                Else
                    p.Type = PresenceType.nothing ' NO PRESENCE TYPE
                    p.Show = ShowType.nothing  ' NO SHOW TYPE
                    ' An unparsable show value is ignored and leaves ShowType.nothing.
                    Try
                        If Not String.IsNullOrEmpty(args(1)) Then
                            p.Show = DirectCast(System.Enum.Parse(GetType(ShowType), args(1)), ShowType)
                        End If
                    Catch ex As Exception
                    End Try

                End If
                ' bulk="1" marks the stanza as coming from this split.
                p.SetAttribute("bulk", "1")
                If syncpsms Then
                    p.SetAttribute("syncpersonalmessage", "1")
                End If

                p.Status = PresenceReverseReplaceData(args(2))
                If Not String.IsNullOrEmpty(Syncid) Then p.SetAttribute("sid", Syncid)
                ' Fields up to index 3 are read directly. An entry with fewer fields throws, and
                ' the rest of the entries are skipped by the outer Catch.
                If Not String.IsNullOrEmpty(args(3)) Then
                    Dim vcard As New Protocol.x.VcardUpdate()
                    vcard.Photo = args(3)
                    p.AddChild(vcard)
                End If
                ' The fifth field is read only when IP ranges are enabled and it is present.
                If Modcommon.IS_ENABLED_IP_RANGE AndAlso args.Length > 4 Then p.SetAttribute("nid", args(4))
                Actions.ProcessPresence(ExClient.Client, p)
            Next

            ' Runs once after all entries, not once per entry.
            If Modcommon.Is_Above_1_9_25_Server Then AddUsersToDB()
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        ' Kept in its own Try so the grid is refreshed even after a failure above.
        Try
            ExClient.Client.IsUsersLoaded = True
            frmUsers.ChangeGridRowCount()
        Catch ex As Exception
            Func.LogData(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Reverses the escaping used in bulk presence status text, where "^" and "|" are field and
    ''' entry separators. "a&gt;P&gt;b&gt;K&gt;c" becomes "a|b^c", and Nothing becomes "".
    ''' </summary>
    Private Shared Function PresenceReverseReplaceData(ByVal msg As String) As String
        If msg Is Nothing Then Return ""
        Return msg.Replace(">K>", "^").Replace(">P>", "|")
    End Function

    ''' <summary>
    ''' Copies ranks from the database to the matching in-memory users. A Nothing or zero rank
    ''' leaves the user's current rank unchanged, and users not in UserCollection are skipped.
    ''' </summary>
    Public Shared Sub AssignUsersRank()

        Try

            Dim oU() As OMDB.DTO.User = Modcommon.OMDB.GetRankUserList()
            If oU Is Nothing OrElse oU.Count = 0 Then
                Exit Sub
            End If
            Dim oU1 As LUser
            For Each objU As OMDB.DTO.User In oU
                oU1 = UserCollection.GetUser(objU.ServerUserID)
                If oU1 Is Nothing Then Continue For
                If objU.Rank IsNot Nothing AndAlso Not If(objU.Rank = 0, True, False) Then
                    oU1.Rank = objU.Rank
                End If

            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes ranks from the log database at most about weekly, or when no date was saved.
    ''' ChatRoom.UpdateChatroomMessageDate runs on every call once OMDB exists.
    ''' </summary>
    Public Shared Sub UpdateUsersRank()

        'Update Ranks in Logdb
        Try
            If Modcommon.OMDB Is Nothing Then Exit Sub
            ChatRoom.UpdateChatroomMessageDate()
            Dim lastupdatedon As String = Modcommon.OMDB.GetSettingsValue("UserRankUpdatedDate", "", False)
            Dim isUpdate As Boolean
            If Not String.IsNullOrEmpty(lastupdatedon) Then
                Dim dt As DateTime = ToDateTime(lastupdatedon)
                ' Saved on the 1st and checked on the 8th gives 7 > 6, so ranks update. Checked on
                ' the 7th gives 6, so they do not.
                If DateDiff(DateInterval.Day, dt, Now.Date) > 6 Then
                    isUpdate = True
                End If
            Else
                isUpdate = True
            End If
            If isUpdate Then
                Dim U As List(Of OMDB.DTO.UserRankLog) = Modcommon.OMLOGDB.GetUsersRank
                ' With no log data the date is not saved, so the check repeats on the next call.
                If U Is Nothing OrElse U.Count = 0 Then Exit Sub
                Modcommon.OMDB.UpdateRank(U)
                'Set user rank updated date
                Modcommon.OMDB.SaveSettingstoDB("UserRankUpdatedDate", Modcommon.OMLOGDB.ConvertDate(Now))
                ' Pushes the ranks just written to the database onto the in-memory users.
                Actions.AssignUsersRank()
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' args(0) is the message table ID and args(1) a Boolean string. A non-numeric or zero ID does
    ''' nothing.
    ''' </summary>
    Public Shared Sub UpdateUnreadMessage(ByVal args() As String)
        Try
            Dim msgtblId As Long
            Long.TryParse(args(0), msgtblId)
            If msgtblId = 0 Then Exit Sub
            Dim isend As Boolean = Func.CBoolean(args(1).ToString)
            Modcommon.OMLOGDB.UpdateUnreadMessage(msgtblId, isend)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replies by reusing the incoming message: cmd becomes 101, esid moves into sid, and the body
    ''' becomes "user||machine (Vversion)". Swap runs on that same object before it is sent.
    ''' </summary>
    Private Shared Sub RequestDeviceInfo(ByVal m As Protocol.client.Message)
        Try
            m.SetAttribute("cmd", 101)
            m.SetAttribute("sid", m.GetAttribute("esid"))
            m.RemoveAttribute("esid")
            Dim str As String = String.Format("{0}||{1}", Environment.UserName, String.Format("{0} (V{1})", Environment.MachineName, ToVersionString(My.Application.Info.Version)))
            m.Body = str
            m.Swap()
            ExClient.Client.Send(m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hands the response to the sending user's OnDeviceInfo event. Unknown senders are ignored.
    ''' </summary>
    Private Shared Sub ResponseDeviceInfo(ByVal m As Protocol.client.Message)
        Try
            Dim u As LUser = UserCollection.GetUser(m.From.User)
            If u Is Nothing Then Exit Sub
            u.RaiseEvent_OnDeviceInfo(m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the room keys joined by commas, or Nothing when there are no rooms or an error
    ''' occurs.
    ''' </summary>
    Public Shared Function GetChatRoomsKey() As String
        Try
            Dim chatrooms As List(Of OMDB.DTO.ChatRoom) = Modcommon.OMDB.GetChatRooms
            If chatrooms IsNot Nothing AndAlso chatrooms.Count > 0 Then
                Return String.Join(",", chatrooms.Select(Function(r) r.GetRoomKey).ToArray)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' For offline users other than the client's own account that have a database record and an
    ''' in-memory entry, UpdatePhotoToDB decides whether a photo row is collected. All collected
    ''' rows are saved in one AddPhotos call.
    ''' </summary>
    Public Shared Sub RequestUserPhotosAndUpdateToDB()
        Try
            Dim usersOffline As OM.User.UserInfo() = UserCollection.GetOfflineUsers
            Dim userIDs() As Long = usersOffline.Select(Function(ou) ou.UserId).ToArray
            Dim users() As OMDB.DTO.User = Modcommon.OMDB.GetUserList(userIDs)
            Dim userInfo As OMDB.DTO.User
            Dim rUser As LUser
            Dim dtophotos As New List(Of OMDB.DTO.Photo)
            If users IsNot Nothing Then
                For i As Short = 0 To users.Length - 1
                    userInfo = users(i)
                    If userInfo Is Nothing Then Continue For
                    ' The client's own account is skipped.
                    If Not userInfo.ServerUserID.Equals(ExClient.Client.UserId) Then
                        rUser = UserCollection.GetUser(userInfo.ServerUserID)
                        If rUser Is Nothing Then Continue For
                        If Actions.UpdatePhotoToDB(userInfo, rUser.PhotoKey, False) Then
                            dtophotos.Add(GetDTOPhoto(rUser, userInfo.ServerUserID, rUser.PhotoKey, ""))
                        End If
                    End If
                Next
                If dtophotos IsNot Nothing AndAlso dtophotos.Count > 0 Then
                    Modcommon.OMDB.AddPhotos(dtophotos)
                End If
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


End Class
