' These helpers cover several client tasks. They build and send a group chat's member list, read a
' message's ID, and decide whether a chat window counts as being read. They also check hidden
' users, update stored user photos and persist main window geometry in the "Screen" registry key.
' Each outgoing packet is a chat-type Message with attributes, sent through ExClient.Client.Send.
' Geometry lives as strings in shared fields that SetWindowSize loads and most Save methods
' compare before writing. Errors are mostly caught and logged, leaving a default result.
Imports OM
Imports OM.Common
Imports OM.Packet
Imports OM.File
Imports OM.OMDB
Imports OM.OMDB.DTO
Imports OM.Framework
Imports OM.User
Imports System.IO
Imports System.Text
Imports OM.Plugin
Imports OM.Preview
Imports System.Security

Partial Friend NotInheritable Class Actions

#Region "Group Chat"


    ''' <summary>
    ''' Builds a comma-separated "name||key" list of a group chat's members and sends it for
    ''' msg.From. Plugin group chats take members from the plugin tab's ID list, and other chats
    ''' take them from the log database matched by display name. For example, users Ann (key 5) and
    ''' Bob (key 7) give "Ann||5,Bob||7".
    ''' </summary>
    Private Shared Sub AddGroupChatUsers(msg As Packet.protocol.client.Message)
        Try

            Dim k As String = msg.From.Bare
            Dim fChat As ChatMaster
            If ICHAT_TABS.IsGroupChatFormExsits(k) Then
                fChat = ICHAT_TABS.GetGroupChatForm(k)
            End If
            ' When an open form exists for the key, the form sends the users itself through
            ' SendGroupChatUsers, so the plugin and database paths below are skipped.
            If fChat IsNot Nothing Then

                Dim xArg As ExtendsChatArgs = ICHAT_TABS.GetExtendsArg(fChat, k)
                ICHAT_TABS.SendGroupChatUsers(fChat, xArg, Nothing)
                Return
            End If

            Dim sb As New StringBuilder

            If PluginServices.IsPluginGroupChat(k) Then
                Dim pluginName As String = PluginServices.GetPluginNameFromKey(k)
                Dim info As PluginTabInfo = PluginServices.GetPluginTabInfo(pluginName, k, True)
                If info Is Nothing OrElse String.IsNullOrEmpty(info.Users) Then Return

                ' Each entry is converted with CLng, so a non-numeric or empty entry (as in
                ' "1,,2") throws; the catch below logs it and nothing is sent.
                Dim arr = Split(info.Users, ",").Select(Function(uid) CLng(uid)).ToArray()
                ' Only IDs with a user loaded in UserCollection survive; unknown IDs are dropped
                ' without notice.
                Dim users As List(Of OM.User.UserInfo) = UserCollection.GetUsers() _
                        .Where(Function(u) arr.Contains(u.Key)).ToList()
                If users IsNot Nothing AndAlso users.Count > 0 Then
                    For Each u In users
                        sb.AppendFormat("{0}||{1},", u.Name, u.Key)
                    Next
                End If

            Else
                Dim GCUsers As List(Of GroupChatUser) = OMLOGDB.GetGroupChatUsers(k)

                If GCUsers Is Nothing Then
                    Return
                End If

                Dim tempUser As LUser
                Dim displayname As String

                For i As Integer = 0 To GCUsers.Count - 1
                    displayname = GCUsers(i).DisplayName
                    ' Members are matched by display name; a name with no user in UserCollection
                    ' is skipped.
                    tempUser = UserCollection.GetUserByName(displayname)

                    If tempUser IsNot Nothing Then
                        ' This branch uses the user's bare JID as the key part, while the plugin
                        ' branch uses the numeric u.Key.
                        sb.AppendFormat("{0}||{1},", displayname, tempUser.JKey.Bare)
                    End If
                Next

            End If

            ' When no member matched, nothing is sent, rather than an empty list.
            If sb.Length = 0 Then
                Return
            End If
            ' Drops the trailing comma left by the last AppendFormat.
            sb.Remove(sb.Length - 1, 1)

            SendGroupChatUsersToServer(msg.From, sb.ToString())
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the id attribute of a child "replace" element when there is one, so a replacing
    ''' message maps to the ID it names; otherwise it returns the message's own Id. A Nothing msg or
    ''' an error gives an empty string.
    ''' </summary>
    Public Shared Function GetMessageID(msg As Packet.protocol.client.Message) As String
        Dim result As String = String.Empty
        Try

            If msg IsNot Nothing Then
                If msg.SelectSingleElement("replace") IsNot Nothing Then
                    result = msg.SelectSingleElement("replace").GetAttribute("id")
                Else
                    result = msg.Id
                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Send failures are logged, but callers get no sign that the list was not delivered.
    ''' </summary>
    Public Shared Sub SendGroupChatUsersToServer(gKey As Jid, users As String)
        Try
            Dim m As New Packet.protocol.client.Message()
            m.Type = Packet.protocol.client.MessageType.chat
            m.To = gKey

            ' The packet goes to the group's JID with mt 5 and cmd 80, and its body is the list
            ' built by AddGroupChatUsers.
            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", 80)
            m.Body = users
            ExClient.Client.Send(m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This has the same packet shape as SendGroupChatUsersToServer and differs only in cmd 113; a
    ''' send failure is only logged.
    ''' </summary>
    Public Shared Sub SendInviteGroupChatUsersToServer(gKey As Jid, users As String)
        Try
            Dim m As New Packet.protocol.client.Message()
            m.Type = Packet.protocol.client.MessageType.chat
            m.To = gKey

            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", 113)
            m.Body = users
            ExClient.Client.Send(m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' A chat counts as active only when its window is in the foreground and the user is not idle.
    ''' In default view, the main form must also not be minimized and xArg's tab must be the active
    ''' one. Finally, fChat must not report its scroll as in the middle. Any exception leaves the
    ''' result False.
    ''' </summary>
    Public Shared Function IsChatWindowActive(fChat As ChatMaster, xArg As ExtendsChatArgs) As Boolean
        Dim result As Boolean
        Try

            result = IsActiveWindow(fChat.Handle)
            If (DEFAULTVIEW AndAlso frmMain.WindowState = FormWindowState.Minimized) OrElse IsUserIdle() Then
                result = False
            End If
            If result AndAlso DEFAULTVIEW Then
                result = ICHAT_TABS.IsActiveChatKey(xArg)
            End If
            If result AndAlso fChat.IsScrollInMiddle(xArg) Then
                result = False
            End If
        Catch ex As Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Loads HIDE_USER_GROUPS from OMDB on first use and returns the cached list afterwards; if the
    ''' load yields Nothing, each later call queries the database again.
    ''' </summary>
    Public Shared Function GetHideUserGroups() As List(Of HideUserGroup)
        Dim result As List(Of HideUserGroup)
        Try

            If Modcommon.HIDE_USER_GROUPS Is Nothing Then
                Modcommon.HIDE_USER_GROUPS = OMDB.GetHideUserGroup()
            End If
            result = Modcommon.HIDE_USER_GROUPS
        Catch ex As Exception
        End Try
        Return result
    End Function

    Public Shared Function CheckHideUser(userID As Integer, gName As String)

        Try

            ' Only makes sure the shared list is loaded; the return value is ignored because
            ' HIDE_USER_GROUPS is read directly below.
            Call GetHideUserGroups()
            ' An empty or missing list hides no one.
            If HIDE_USER_GROUPS Is Nothing OrElse HIDE_USER_GROUPS.Count = 0 Then
                Return False
            End If

            ' A user is hidden if the user ID matches any entry, or the group name matches a department
            ' entry (user ID 0); a user's entry also carries the department's name, which hides no one else.
            If HIDE_USER_GROUPS.Where(Function(hug) hug.UserID = userID).FirstOrDefault IsNot Nothing Then
                Return True
            ElseIf HIDE_USER_GROUPS.Where(Function(hug) hug.UserID = 0 AndAlso hug.GroupName = gName).FirstOrDefault IsNot Nothing Then
                Return True
            End If

            Return False
        Catch ex As Exception
            Func.LogData(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves the user by server ID. A database user goes through the full comparison with a
    ''' one-second request interval. Failing that, a user known only in memory just gets a photo
    ''' request for its key, since there is no stored photo to compare.
    ''' </summary>
    Public Shared Sub UpdatePhotoToDB(userID As Long, newPhotoKey As String)

        Try

            Dim u As OMDB.DTO.User = OMDB.GetUser(userID)
            If u IsNot Nothing Then
                UpdatePhotoToDB(u, newPhotoKey, EnumToDoIntervalTaskSeconds.One)
            Else
                Dim lu As LUser = UserCollection.GetUser(userID)
                If lu IsNot Nothing Then
                    UpdatePhotoToDB(Nothing, newPhotoKey, EnumToDoIntervalTaskSeconds.One, lu.Key)
                End If
            End If

        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This overload uses a five-second vCard request interval and no user key.
    ''' </summary>
    Public Shared Function UpdatePhotoToDB(u As OMDB.DTO.User, newPhotoKey As String, Optional saveToDb As Boolean = True) As Boolean
        Return UpdatePhotoToDB(u, newPhotoKey, EnumToDoIntervalTaskSeconds.Five, , saveToDb)
    End Function

    ''' <summary>
    ''' Returns True when the stored photo key changes, even if saveToDb suppresses the write. An
    ''' empty newPhotoKey clears an existing key and returns with no vCard request. A new or first
    ''' key is saved and may then be fetched. An unchanged key only reapplies the stored photo in
    ''' frmUsers. Without a database user, both userKey and newPhotoKey must be non-empty.
    ''' </summary>
    Public Shared Function UpdatePhotoToDB(u As OMDB.DTO.User, newPhotoKey As String, interval As EnumToDoIntervalTaskSeconds, Optional ByVal userKey As String = "",
                                           Optional saveToDb As Boolean = True) As Boolean
        Dim result As Boolean = False
        Try
            Dim nextTake As Boolean
            Dim userJKeyBare As String
            If u IsNot Nothing Then

                If String.IsNullOrEmpty(newPhotoKey) Then
                    If u.UserPhoto IsNot Nothing AndAlso String.IsNullOrEmpty(u.UserPhoto.PhotoKey) = False Then
                        If saveToDb Then AddPhotoToDB(u.ServerUserID, "")
                        result = True
                    End If
                    Return result
                End If

                If u.UserPhoto IsNot Nothing AndAlso String.IsNullOrEmpty(u.UserPhoto.PhotoKey) = False Then
                    If String.IsNullOrEmpty(newPhotoKey) = False AndAlso newPhotoKey.Equals(u.UserPhoto.PhotoKey) = False Then
                        If saveToDb Then AddPhotoToDB(u.ServerUserID, newPhotoKey)
                        result = True
                        nextTake = True
                    Else
                        ' nextTake becomes True only when SetUserPhoto fails, so a photo already
                        ' applied is not requested again.
                        nextTake = Not frmUsers.SetUserPhoto(u.ServerUserID, u.UserPhoto.PhotoKey)
                    End If
                Else
                    If saveToDb Then AddPhotoToDB(u.ServerUserID, newPhotoKey)
                    result = True
                    nextTake = True
                End If

                userJKeyBare = u.UserKey
            Else
                If String.IsNullOrEmpty(userKey) OrElse String.IsNullOrEmpty(newPhotoKey) Then
                    Return False
                End If
                userJKeyBare = userKey
                nextTake = True
            End If

            ' A changed key still sends no request if CheckPhotoExists finds the photo already.
            ' For example, with stored "a" and new "b" absent locally, "b" is saved, the result is
            ' True, and RequestVCardPhotoOnly runs for UserKey.
            If nextTake Then
                nextTake = CheckPhotoExists(newPhotoKey) = False
            End If
            If nextTake Then
                RequestVCardPhotoOnly(userJKeyBare, interval)
            End If
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Through GetDTOPhoto this also sets the in-memory user's PhotoKey; it returns OMDB.AddPhoto's
    ''' result, or 0 after a logged error.
    ''' </summary>
    Public Shared Function AddPhotoToDB(serverUserId As Long, photoKey As String, Optional ByVal photoFormat As String = "") As Integer
        Dim result As Integer
        Try
            Dim p As OMDB.DTO.Photo = GetDTOPhoto(UserCollection.GetUser(serverUserId), serverUserId, photoKey, photoFormat)
            result = OMDB.AddPhoto(p)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' As a side effect, the given in-memory user gets photoKey before the DTO is built; with no
    ''' user, only the DTO carries it.
    ''' </summary>
    Public Shared Function GetDTOPhoto(u As LUser, serverUserId As Long, photoKey As String, Optional photoFormat As String = "") As OMDB.DTO.Photo
        Dim p As OMDB.DTO.Photo
        Try

            If u IsNot Nothing Then
                u.PhotoKey = photoKey
            End If

            ' A missing format falls back to the name of ImageFormat.Jpeg.
            If String.IsNullOrEmpty(photoFormat) Then
                photoFormat = System.Drawing.Imaging.ImageFormat.Jpeg.ToString()
            End If
            p = New OMDB.DTO.Photo With {
                        .ServerUserID = serverUserId,
                        .PhotoKey = photoKey,
                        .PhotoFormat = photoFormat
                    }

        Catch ex As Exception
            Func.LogData(ex)
        End Try
        Return p
    End Function

    ''' <summary>
    ''' Height is written only when it differs from the cached string, and the location is saved
    ''' either way.
    ''' </summary>
    Public Shared Sub SaveDefaultViewSize(W As Short, H As Short, L As Point)
        Try
            If DEFAULT_VIEW_WIDTH.Equals(CStr(W)) = False Then
                ' The cached and stored width is whatever CheckCenterPanel2Collapsed returns for
                ' W, which need not be W itself.
                DEFAULT_VIEW_WIDTH = frmMain.CheckCenterPanel2Collapsed(W)
                RegistryHelper.SetValue("Screen", RegistryKeyword.DefaultViewWidth, DEFAULT_VIEW_WIDTH)
            End If

            If MAIN_HEIGHT.Equals(CStr(H)) = False Then
                MAIN_HEIGHT = H
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainHeight, MAIN_HEIGHT)
            End If

            SaveMainWindowLocation(L)

        Catch ex As Exception
            Func.LogData("SaveDefaultViewSize", ex)
            '' can ignore error..
        End Try
    End Sub

    Public Shared Sub SaveWindowWidth(W As Short)
        Try

            ' An empty cached width always forces a write, even before SetWindowSize has loaded
            ' one.
            If String.IsNullOrEmpty(MAIN_WIDTH) OrElse MAIN_WIDTH.Equals(CStr(W)) = False Then
                MAIN_WIDTH = W
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainWidth, MAIN_WIDTH)
            End If

        Catch ex As Exception
            Func.LogData("SaveWindowSize", ex)
        End Try
    End Sub

    Public Shared Sub SaveCenterSplitterWidth(W As Short)
        Try

            ' Written on every call, with no comparison to a cached value.
            RegistryHelper.SetValue("Screen", RegistryKeyword.CenterSplitterWidth, W)

        Catch ex As Exception
            Func.LogData("SaveCenterSplitterWidth", ex)
        End Try
    End Sub

    Public Shared Function GetCenterSplitterWidth() As Integer
        Try

            ' Falls back to 270 when nothing is stored; after a logged error the function returns
            ' Integer's default, 0.
            Return CInt(RegistryHelper.GetValue("Screen", RegistryKeyword.CenterSplitterWidth, "270"))

        Catch ex As Exception
            Func.LogData("SaveCenterSplitterWidth", ex)
        End Try
    End Function

    Public Shared Sub SaveWindowSizewithRightPanel(W As Short, H As Short, L As Point)
        Try

            ' The width is saved when nothing is cached or it differs; only the location follows.
            If String.IsNullOrEmpty(MAIN_RIGHT_WIDTH) OrElse MAIN_RIGHT_WIDTH.Equals(CStr(W)) = False Then
                MAIN_RIGHT_WIDTH = W
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainRightWidth, MAIN_RIGHT_WIDTH)
            End If

            SaveMainWindowLocation(L)

        Catch ex As Exception
            Func.LogData("SaveWindowSize", ex)
        End Try
    End Sub

    Public Shared Sub SaveWindowSize(W As Short, H As Short, L As Point)
        Try

            ' The width goes through SaveWindowWidth, which does its own check and logging.
            SaveWindowWidth(W)

            If MAIN_HEIGHT.Equals(CStr(H)) = False Then
                MAIN_HEIGHT = H
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainHeight, MAIN_HEIGHT)
            End If

            SaveMainWindowLocation(L)

        Catch ex As Exception
            Func.LogData("SaveWindowSize", ex)
        End Try
    End Sub

    Public Shared Sub SaveMainWindowLocation(L As Point)
        Try

            ' The cached field holds a string, so L.X is converted with CStr before comparing; the
            ' registry is written only on change.
            If MAIN_LOCATIONX.Equals(CStr(L.X)) = False Then
                MAIN_LOCATIONX = L.X
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainLocationX, MAIN_LOCATIONX)
            End If

            If MAIN_LOCATIONY.Equals(CStr(L.Y)) = False Then
                MAIN_LOCATIONY = L.Y
                RegistryHelper.SetValue("Screen", RegistryKeyword.MainLocationY, MAIN_LOCATIONY)
            End If
        Catch ex As Exception
            Func.LogData("SaveMainWindowLocation", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads every cached geometry field from the registry, defaulting to 750, 350, 700, 500, 0 and
    ''' 0. It should run before the Save methods, which call Equals on these fields.
    ''' </summary>
    Public Shared Sub SetWindowSize()
        Try
            DEFAULT_VIEW_WIDTH = RegistryHelper.GetValue("Screen", RegistryKeyword.DefaultViewWidth, "750")
            MAIN_WIDTH = RegistryHelper.GetValue("Screen", RegistryKeyword.MainWidth, "350")
            MAIN_RIGHT_WIDTH = RegistryHelper.GetValue("Screen", RegistryKeyword.MainRightWidth, "700")
            MAIN_HEIGHT = RegistryHelper.GetValue("Screen", RegistryKeyword.MainHeight, "500")
            MAIN_LOCATIONX = RegistryHelper.GetValue("Screen", RegistryKeyword.MainLocationX, "0")
            MAIN_LOCATIONY = RegistryHelper.GetValue("Screen", RegistryKeyword.MainLocationY, "0")

            ' The string field is compared numerically through VB conversion; a stored "600" is
            ' raised to 750, while "900" stays.
            If DEFAULT_VIEW_WIDTH < 750 Then
                DEFAULT_VIEW_WIDTH = 750
            End If
        Catch ex As Exception
            Func.LogData("SetWindowSize", ex)
        End Try
    End Sub

#Region "File"
    ''' <summary>
    ''' Hands the incoming message to a new FileTransfer through Init; errors are only logged.
    ''' </summary>
    Private Shared Sub SendLateFileAccept(m As Packet.protocol.client.Message)
        Try
            Dim fTransfer As New FileTransfer
            fTransfer.Init(m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Sends a download request with mt 5 and cmd 66 from from to [to]. The created time is
    ''' formatted by StringHelper.UTCFormatDate. Optional values become attributes only when
    ''' non-empty, and messageID, when given, becomes the packet Id.
    ''' </summary>
    Public Shared Sub SendDownloadFileRequest(from As Jid, [to] As Jid, createdTime As DateTime, hash As String, fileName As String, Optional chatroomKey As String = "", Optional sessionID As String = "", Optional messageID As String = "", Optional fileID As String = "",
                                              Optional parentKey As String = "", Optional isRemoteServer As Boolean = False, Optional sourceFrom As String = "")
        Try

            Dim m As New Packet.protocol.client.Message()
            m.Type = Packet.protocol.client.MessageType.chat

            If String.IsNullOrEmpty(messageID) = False Then
                m.Id = messageID
            End If

            m.From = from
            m.To = [to]
            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", 66)
            If String.IsNullOrEmpty(hash) = False Then
                m.SetAttribute("hash", hash)
            End If
            m.SetAttribute("filename", fileName)
            m.SetAttribute("dt", StringHelper.UTCFormatDate(createdTime))
            If String.IsNullOrEmpty(sessionID) = False Then
                m.SetAttribute("sid", sessionID)
            End If
            If String.IsNullOrEmpty(chatroomKey) = False Then
                m.SetAttribute("chatroomkey", chatroomKey)
            End If
            If String.IsNullOrEmpty(fileID) = False Then
                ' A file ID also adds rid "1"; without one, neither attribute is sent.
                m.SetAttribute("fileid", fileID)
                m.SetAttribute("rid", "1")
            End If
            If String.IsNullOrEmpty(parentKey) = False Then
                m.SetAttribute("pkey", parentKey)
            End If
            If isRemoteServer Then
                m.SetAttribute("remoteserver", 1)
            End If
            If String.IsNullOrEmpty(sourceFrom) = False Then
                m.SetAttribute("sourcefrom", sourceFrom)
            End If
            ExClient.Client.Send(m)

        Catch ex As Exception
            Func.LogData("*** Error in SendLateFileRequest:  " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a cmd 67 response whose body is message, with no mt attribute. The Id, filename, dt
    ''' and mail attributes are added only when pluginID is set. In that case dt uses the default
    ''' createdDate when none is passed, and mail is added even if empty. sid and chatroomkey are
    ''' independent of pluginID.
    ''' </summary>
    Public Shared Sub SendDownloadFileResponse(from As Jid, [to] As Jid, hash As String, message As String, Optional pluginID As String = "", Optional messageID As String = "", Optional filename As String = "", Optional createdDate As DateTime = #1/1/1900#, Optional mailType As String = "", Optional ByVal sessionID As String = "", Optional ByVal chatroomKey As String = "")
        Try

            Dim m As New Packet.protocol.client.Message()
            m.Type = Packet.protocol.client.MessageType.chat
            m.From = from
            m.To = [to]
            m.SetAttribute("cmd", 67)
            m.SetAttribute("hash", hash)
            If String.IsNullOrEmpty(pluginID) = False Then
                m.SetAttribute("pluginid", pluginID)
                If String.IsNullOrEmpty(messageID) = False Then
                    m.Id = messageID
                End If
                If String.IsNullOrEmpty(filename) = False Then
                    m.SetAttribute("filename", filename)
                End If
                m.SetAttribute("dt", StringHelper.UTCFormatDate(createdDate))
                m.SetAttribute("mail", mailType)
            End If
            If String.IsNullOrEmpty(sessionID) = False Then
                m.SetAttribute("sid", sessionID)
            End If
            If (String.IsNullOrEmpty(chatroomKey) = False) Then
                m.SetAttribute("chatroomkey", chatroomKey)
            End If
            m.Body = message
            ExClient.Client.Send(m)

        Catch ex As Exception
            Func.LogData("*** Error in SendLateFileRequest: " & ex.Message)
        End Try
    End Sub
#End Region

End Class
