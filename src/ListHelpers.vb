' Small session lists of the user list: hidden groups, favourites, online check, starred messages, custom statuses
' (auto reply), networks of the IP ranges.
Imports OM.Common
Imports OM.OMDB.DTO

''' <summary>A locked list of distinct names, read and written as one text of names separated by ";".</summary>
Friend NotInheritable Class NameList
    Private ReadOnly _names As New List(Of String)

    Public Sub SetText(text As String)
        SyncLock _names
            _names.Clear()
            If Not String.IsNullOrEmpty(text) Then _names.AddRange(text.Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Distinct())
        End SyncLock
    End Sub

    Public Function GetText() As String
        SyncLock _names
            Return String.Join(";", _names)
        End SyncLock
    End Function

    Public Sub Add(name As String)
        SyncLock _names
            If Not _names.Contains(name) Then _names.Add(name)
        End SyncLock
    End Sub

    Public Sub Remove(name As String)
        SyncLock _names
            _names.Remove(name)
        End SyncLock
    End Sub

    Public Function Contains(name As String) As Boolean
        SyncLock _names
            Return _names.Contains(name)
        End SyncLock
    End Function

    Public Function Count() As Integer
        SyncLock _names
            Return _names.Count
        End SyncLock
    End Function

    Public Sub Clear()
        SyncLock _names
            _names.Clear()
        End SyncLock
    End Sub
End Class

''' <summary>Groups the user hid in the list; saved as one text (names separated by ";") in the HideGroups setting.</summary>
Public NotInheritable Class HideGroupHelper
    Private Shared ReadOnly _groups As New NameList

    Public Shared Sub SetGroups(groups As String)
        _groups.SetText(groups)
    End Sub

    Public Shared Function GetGroups() As String
        Return _groups.GetText()
    End Function

    Public Shared Sub AddGroup(group As String)
        _groups.Add(group)
    End Sub

    Public Shared Sub RemoveGroup(group As String)
        _groups.Remove(group)
    End Sub

    Public Shared Function CheckGroupExists(group As String) As Boolean
        Return _groups.Contains(group)
    End Function
End Class

''' <summary>Favourite groups (saved as one ";"-separated text), users and chat rooms of this session.</summary>
Public NotInheritable Class FavouriteHelper
    Friend Shared ReadOnly Groups As New NameList
    Friend Shared ReadOnly Users As New HashSet(Of String)
    Friend Shared ReadOnly ChatRooms As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Shared Function GetFavouriteGroups() As String
        Return Groups.GetText()
    End Function

    Public Shared Sub SetFavouriteGroups(groupNames As String)
        Groups.SetText(groupNames)
    End Sub

    Public Shared Sub AddFavouriteGroups(group As String)
        Groups.Add(group)
    End Sub

    Public Shared Sub RemoveFavouriteGroups(group As String)
        Groups.Remove(group)
    End Sub

    Public Shared Function CheckFavouriteGroupsExists(group As String) As Boolean
        Return IsFavouriteGroup(group)
    End Function

    Public Shared Sub AddFavouriteUsers(userID As String)
        SyncLock Users
            Users.Add(userID)
        End SyncLock
    End Sub

    Public Shared Sub AddFavouriteChatRooms(chatRoomKey As String)
        SyncLock ChatRooms
            ChatRooms.Add(chatRoomKey)
        End SyncLock
    End Sub

    Public Shared Sub ClearAll()
        Groups.Clear()
        SyncLock Users
            Users.Clear()
        End SyncLock
        SyncLock ChatRooms
            ChatRooms.Clear()
        End SyncLock
    End Sub
End Class

''' <summary>Favourite checks used unqualified by the user list (over FavouriteHelper's lists).</summary>
Public Module Favourites
    Public Function IsFavouriteGroup(group As String) As Boolean
        Return group IsNot Nothing AndAlso FavouriteHelper.Groups.Contains(group)
    End Function

    Public Function IsFavouriteUser(userID As String) As Boolean
        SyncLock FavouriteHelper.Users
            Return userID IsNot Nothing AndAlso FavouriteHelper.Users.Contains(userID)
        End SyncLock
    End Function

    Public Function IsFavouriteChatRoom(chatRoomKey As String) As Boolean
        SyncLock FavouriteHelper.ChatRooms
            Return chatRoomKey IsNot Nothing AndAlso FavouriteHelper.ChatRooms.Contains(chatRoomKey)
        End SyncLock
    End Function
End Module

Public NotInheritable Class UserHelper
    Public Shared Function IsOnlineUser(status As OM.User.UserStatus) As Boolean
        Return status <> OM.User.UserStatus.Offline AndAlso status <> OM.User.UserStatus.None
    End Function
End Class

''' <summary>Ids of the messages the user starred. Storing and syncing stars (log database, server) is a later piece of work.</summary>
Public NotInheritable Class StarredMessagesHelper
    Private Shared ReadOnly _messages As New HashSet(Of String)

    ''' <summary>Starts the session's list with the stars kept in the log database.</summary>
    Public Shared Sub Init()
        SyncLock _messages
            _messages.Clear()
            Try
                _messages.UnionWith(Modcommon.OMLOGDB.GetStarredMessageIDs())
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        End SyncLock
    End Sub

    Public Shared Function CheckMessageExists(messageID As String) As Boolean
        SyncLock _messages
            Return messageID IsNot Nothing AndAlso _messages.Contains(messageID)
        End SyncLock
    End Function

    Public Shared Function GetStarredMessage(messageID As String) As LimitedStarredMessages
        Return Modcommon.OMLOGDB.GetStarredMessage(messageID)
    End Function

    ''' <summary>Keeps the star in the log database and the session's list (the page and the server are not told here).</summary>
    Public Shared Sub AddMessage(tableName As String, userID As Long, groupChatKey As String, messageID As String, displayName As String, isViewLog As Boolean, browser As WebBrowser)
        Modcommon.OMLOGDB.AddStarredMessage(tableName, userID, groupChatKey, messageID, displayName)
        SyncLock _messages
            _messages.Add(messageID)
        End SyncLock
    End Sub

    ''' <summary>Drops the star from the log database and the session's list (the page and the server are not told here).</summary>
    Public Shared Sub DeleteMessage(userID As Long, groupChatKey As String, messageID As String, isViewLog As Boolean, browser As WebBrowser)
        Modcommon.OMLOGDB.DeleteStarredMessage(messageID)
        SyncLock _messages
            _messages.Remove(messageID)
        End SyncLock
    End Sub

    ''' <summary>Tells the server that the star of the message is gone (mt=5 cmd=74 rmtype=SR); while not signed in it is kept as an "SR" row for the next sign-in.</summary>
    Public Shared Sub SendDeleteStarredMessage(messageID As String, userID As Long, groupChatKey As String, readDate As Object)
        Try
            Dim dt As Date? = If(readDate Is Nothing, Now, CType(readDate, Date?))
            If Not ExClient.Client.Authenticated Then
                Modcommon.OMLOGDB.AddOfflineReadMessageIds(New OfflineReadMessageIds With {.Type = CsvLogMessageType.Star, .MessageID = messageID, .UserID = userID, .GroupChatKey = groupChatKey, .MessageReadDate = dt})
                Return
            End If
            Dim m As New OM.Packet.protocol.client.Message With {.Type = OM.Packet.protocol.client.MessageType.chat, .From = ExClient.Client.MyJid}
            m.SetAttribute("mt", 5)
            m.SetAttribute("cmd", 74)
            m.SetAttribute("rmtype", CsvLogMessageType.Star)
            m.SetAttribute("mid", messageID)
            If userID > 0 Then m.SetAttribute("uid", userID) Else m.SetAttribute("gkey", groupChatKey)
            m.SetAttribute("dt", StringHelper.UTCFormatDate(dt))
            ExClient.Client.Send(m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class

''' <summary>The user's custom statuses with their auto reply, and the users already answered while a status is on.</summary>
Public NotInheritable Class CustomStatusHelper
    Private Shared _statuses As New List(Of CustomStatus)
    Private Shared ReadOnly _repliedUsers As New HashSet(Of Long)

    ''' <summary>Reads the custom statuses from the database; clears the answered users.</summary>
    Public Shared Sub Init()
        Try
            Dim list As List(Of CustomStatus) = Modcommon.OMDB.GetCustomStatus()
            SyncLock _repliedUsers
                _statuses = If(list, New List(Of CustomStatus))
                _repliedUsers.Clear()
            End SyncLock
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>The custom status whose text is the given personal message; Nothing when none.</summary>
    Public Shared Function GetCustomStatus(personalMessage As String) As CustomStatus
        SyncLock _repliedUsers
            Return _statuses.FirstOrDefault(Function(s) String.Equals(s.Status, personalMessage, StringComparison.OrdinalIgnoreCase))
        End SyncLock
    End Function

    Public Shared Function CanAutoReplyUser(userID As Long) As Boolean
        SyncLock _repliedUsers
            Return Not _repliedUsers.Contains(userID)
        End SyncLock
    End Function

    Public Shared Sub AddAutoReplyUser(userID As Long)
        SyncLock _repliedUsers
            _repliedUsers.Add(userID)
        End SyncLock
    End Sub
End Class

''' <summary>Networks (IP ranges) of users' devices: names and icons by network id, and the server address of an entry.</summary>
Public NotInheritable Class IPRangeHelper
    Private Shared ReadOnly _names As New Dictionary(Of Short, String)

    ''' <summary>Starts the session's table of network names (names come with the IP ranges of the server).</summary>
    Public Shared Sub Init()
        SyncLock _names
            _names.Clear()
        End SyncLock
    End Sub

    Public Shared Function GetNerworkName(networkID As Short) As String
        SyncLock _names
            Dim name As String = Nothing
            Return If(_names.TryGetValue(networkID, name), name, String.Empty)
        End SyncLock
    End Function

    ''' <summary>Icon of the network (networkN_16, N = 1..17); Nothing for no network.</summary>
    Public Shared Function GetDeviceImage(networkID As Short) As Image
        If networkID < 1 OrElse networkID > 17 Then Return Nothing
        Return TryCast(My.Resources.ResourceManager.GetObject(String.Format("network{0}_16", networkID)), Image)
    End Function

    ''' <summary>The host of a server entry ("host:port;host2..." gives host).</summary>
    Public Shared Function GetValidIP(serverEntry As String) As String
        If String.IsNullOrEmpty(serverEntry) Then Return String.Empty
        Dim first As String = serverEntry.Split(";"c)(0).Trim()
        If first.StartsWith("[") AndAlso first.Contains("]") Then Return first.Substring(0, first.IndexOf("]"c) + 1)
        Dim parts() As String = first.Split(":"c)
        Return If(parts.Length = 2, parts(0), first)
    End Function
End Class
