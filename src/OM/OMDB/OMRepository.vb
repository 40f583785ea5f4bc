' The program's local database OM.db3: settings, users, photos, chat rooms, custom groups and lists.
Imports OM.OMDB.DTO

Namespace Global.OM.OMDB

    Public Class OMRepository
        Implements IDisposable

        ' Raised when the server's sync message ID must be cleared (a fresh local log database).
        Public Shared Event OnClearSyncMessageID()
        ' Raised when the database provider cannot be used because of the machine's configuration.
        Public Event OnModifyMachineConfig()

        ''' <summary>
        ''' Process-wide cache of every om_settings row, keyed by Type and shared by all instances.
        ''' It stays Nothing until MemorySettings first loads it, and goes back to Nothing after
        ''' ClearSettingsFromMemory. Every read and write of it goes through _settingsLock.
        ''' </summary>
        Private Shared _memorySettings As Dictionary(Of String, Settings)
        Private Shared ReadOnly _settingsLock As New Object
        Private ReadOnly _db As SqliteDb

        ''' <summary>
        ''' Each statement uses CREATE TABLE IF NOT EXISTS, so running the whole list against a
        ''' database that already has the tables leaves their rows as they are. Users and photos are
        ''' tied by ServerUserID, which is UNIQUE in both tables; chat-room and custom-group members
        ''' point to their parent by ChatRoomID or CustomGroupID.
        ''' </summary>
        Private Shared ReadOnly Schema() As String = {
            "CREATE TABLE IF NOT EXISTS om_settings (Type TEXT PRIMARY KEY, Value TEXT, BigValue TEXT)",
            "CREATE TABLE IF NOT EXISTS om_user (UserID INTEGER PRIMARY KEY AUTOINCREMENT, ServerUserID INTEGER UNIQUE, UserKey TEXT, DisplayName TEXT, GroupName TEXT, NewGroupName TEXT, Status TEXT, PersonalMessage TEXT, ApiPersonalMessage TEXT, Rank INTEGER, IsActive INTEGER DEFAULT 1)",
            "CREATE TABLE IF NOT EXISTS om_photo (PhotoID INTEGER PRIMARY KEY AUTOINCREMENT, ServerUserID INTEGER UNIQUE, PhotoKey TEXT, PhotoFormat TEXT)",
            "CREATE TABLE IF NOT EXISTS om_chatroom (ChatRoomID INTEGER PRIMARY KEY AUTOINCREMENT, ChatRoomKey TEXT, ChatRoomName TEXT, NewChatRoomKey TEXT, NewChatRoomName TEXT, PhotoKey TEXT, ChatRoomNotification INTEGER, LeaveRoom INTEGER, IsRemoteServer INTEGER DEFAULT 0, IsActive INTEGER DEFAULT 1, LastMessageId TEXT, LastMessageDate TEXT, UpdatedDate TEXT)",
            "CREATE TABLE IF NOT EXISTS om_chatroom_user (ChatRoomUserID INTEGER PRIMARY KEY AUTOINCREMENT, ChatRoomID INTEGER, ServerUserID INTEGER, UserDisplayName TEXT, Role TEXT)",
            "CREATE TABLE IF NOT EXISTS om_customgroup (CustomGroupID INTEGER PRIMARY KEY AUTOINCREMENT, ServerCustomGroupID INTEGER, CustomGroupName TEXT, IsDefault INTEGER DEFAULT 0)",
            "CREATE TABLE IF NOT EXISTS om_customgroup_user (CustomGroupUserID INTEGER PRIMARY KEY AUTOINCREMENT, CustomGroupID INTEGER, ServerUserID INTEGER, ckey TEXT, GroupName TEXT)",
            "CREATE TABLE IF NOT EXISTS om_customstatus (ID INTEGER PRIMARY KEY AUTOINCREMENT, Status TEXT, ReplyMessage TEXT, ChatWindow TEXT)",
            "CREATE TABLE IF NOT EXISTS om_presetmessage (ID INTEGER PRIMARY KEY AUTOINCREMENT, PresetMsg TEXT, ShortcutKey TEXT, InstantSend TEXT)",
            "CREATE TABLE IF NOT EXISTS om_escapemessage (ID INTEGER PRIMARY KEY AUTOINCREMENT, EscapeMsg TEXT)",
            "CREATE TABLE IF NOT EXISTS om_hideusergroup (ID INTEGER PRIMARY KEY AUTOINCREMENT, UserId INTEGER, GroupName TEXT)",
            "CREATE TABLE IF NOT EXISTS om_note (NoteID INTEGER PRIMARY KEY AUTOINCREMENT, MessageID TEXT, IsDeleted INTEGER DEFAULT 0)"}

        ' The database file and its tables are made at the first use.
        Public Sub New(dbPath As String)
            ' The first callback handed to SqliteDb runs every Schema statement in order and
            ' ignores its isNew flag. The second callback raises OnModifyMachineConfig for this
            ' instance's handlers.
            _db = New SqliteDb(dbPath, Sub(isNew)
                                           For Each sql As String In Schema
                                               _db.Execute(sql)
                                           Next
                                       End Sub, Sub() RaiseEvent OnModifyMachineConfig())
        End Sub

        ''' <summary>
        ''' Lets other code in the assembly raise this shared event, since Visual Basic only lets
        ''' the declaring class use RaiseEvent.
        ''' </summary>
        Friend Shared Sub RaiseClearSyncMessageID()
            RaiseEvent OnClearSyncMessageID()
        End Sub

#Region "Settings"
        ''' <summary>
        ''' Only drops the cache, not the database rows. The next GetSettingsValue without fromDb
        ''' reloads every row through MemorySettings.
        ''' </summary>
        Public Shared Sub ClearSettingsFromMemory()
            SyncLock _settingsLock
                _memorySettings = Nothing
            End SyncLock
        End Sub

        ''' <summary>
        ''' Reads one row straight from the database and bypasses the cache. Returns Nothing when no
        ''' row has this Type.
        ''' </summary>
        Private Function ReadSetting(key As String) As Settings
            Dim rows = _db.Query("SELECT Type, Value, BigValue FROM om_settings WHERE Type=@p0", key)
            If rows.Count = 0 Then Return Nothing
            Return ToSettings(rows(0))
        End Function

        Private Shared Function ToSettings(r As Dictionary(Of String, Object)) As Settings
            Return New Settings With {.Type = CStr(r("Type")), .Value = CStr(r("Value")), .BigValue = CStr(r("BigValue"))}
        End Function

        ''' <summary>
        ''' Loads the cache on first need with one query over the whole table; later calls return
        ''' the same dictionary. A Type seen twice would keep the later row, but Type is the primary
        ''' key. The loaded dictionary is returned outside the lock, so callers take _settingsLock
        ''' again to read it.
        ''' </summary>
        Private Function MemorySettings() As Dictionary(Of String, Settings)
            SyncLock _settingsLock
                If _memorySettings Is Nothing Then
                    Dim d As New Dictionary(Of String, Settings)
                    For Each r In _db.Query("SELECT Type, Value, BigValue FROM om_settings")
                        Dim s As Settings = ToSettings(r)
                        d(s.Type) = s
                    Next
                    _memorySettings = d
                End If
                Return _memorySettings
            End SyncLock
        End Function

        ' Value of a setting (its big value when the plain one is empty); fromDb skips the memory copy.
        Public Function GetSettingsValue(key As String, Optional defaultValue As String = "", Optional fromDb As Boolean = False) As String
            Dim s As Settings
            If fromDb Then
                s = ReadSetting(key)
            Else
                ' The dictionary is shared, and SaveSettings may write to it from another thread,
                ' so the lookup is done under the lock.
                Dim d = MemorySettings()
                SyncLock _settingsLock
                    d.TryGetValue(key, s)
                End SyncLock
            End If
            ' Worked cases: no row returns defaultValue. Value "" with BigValue "x" returns "x".
            ' Value Nothing with BigValue Nothing falls through to defaultValue. Value "" with
            ' BigValue Nothing returns "" rather than defaultValue, because If only falls back on
            ' Nothing.
            If s Is Nothing Then Return defaultValue
            If String.IsNullOrEmpty(s.Value) AndAlso Not String.IsNullOrEmpty(s.BigValue) Then Return s.BigValue
            Return If(s.Value, defaultValue)
        End Function

        ''' <summary>
        ''' Counts rows in the database itself, not in the memory copy.
        ''' </summary>
        Public Function GetSettingsCount() As Integer
            Return CInt(_db.Scalar("SELECT COUNT(*) FROM om_settings"))
        End Function

        Public Sub SaveSettings(setting As Settings)
            SaveSettings(New List(Of Settings) From {setting})
        End Sub

        ''' <summary>
        ''' All rows are written in one RunInTransaction call. INSERT OR REPLACE on the Type key
        ''' overwrites a stored row's Value and BigValue together. The cache is patched only
        ''' afterwards, and only if it is already loaded; an unloaded cache will pick up the new
        ''' rows from the database when it is first read.
        ''' </summary>
        Public Sub SaveSettings(list As List(Of Settings))
            _db.RunInTransaction(Sub()
                                     For Each s As Settings In list
                                         _db.Execute("INSERT OR REPLACE INTO om_settings (Type, Value, BigValue) VALUES (@p0, @p1, @p2)", s.Type, s.Value, s.BigValue)
                                     Next
                                 End Sub)
            SyncLock _settingsLock
                If _memorySettings IsNot Nothing Then
                    For Each s As Settings In list
                        ' Stores a new Settings object rather than the caller's, so later changes
                        ' the caller makes to its own object do not reach the cache.
                        _memorySettings(s.Type) = New Settings With {.Type = s.Type, .Value = s.Value, .BigValue = s.BigValue}
                    Next
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' BigValue is left Nothing, and the replace writes all three columns. Saving a key this
        ''' way therefore also clears any BigValue stored for it.
        ''' </summary>
        Public Sub SaveSettingstoDB(key As String, value As String)
            SaveSettings(New Settings With {.Type = key, .Value = value})
        End Sub

        Public Sub SetServerVersion(version As Version)
            ' A Nothing version is stored as "", and GetSettingsValue then returns "" for
            ' ServerVersion, not the caller's default.
            SaveSettingstoDB("ServerVersion", If(version Is Nothing, String.Empty, version.ToString()))
        End Sub
#End Region

#Region "Users and photos"
        ''' <summary>
        ''' Maps a nullable Boolean to 1, 0 or Nothing for a parameter, so an unset flag is written
        ''' as NULL rather than false.
        ''' </summary>
        Private Shared Function B(v As Boolean?) As Object
            If v Is Nothing Then Return Nothing
            Return If(v.Value, 1, 0)
        End Function

        ''' <summary>
        ''' Reverse of B: Nothing stays Nothing, and any non-zero integer reads as True.
        ''' </summary>
        Private Shared Function NB(v As Object) As Boolean?
            If v Is Nothing Then Return Nothing
            Return CLng(v) <> 0
        End Function

        ''' <summary>
        ''' Writes dates in the invariant sortable "s" pattern (yyyy-MM-ddTHH:mm:ss), so stored text
        ''' does not depend on the machine's culture. ND reads that pattern back.
        ''' </summary>
        Private Shared Function D(v As Date?) As Object
            If v Is Nothing Then Return Nothing
            Return v.Value.ToString("s", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Text that does not parse, or a missing value, both give Nothing rather than an
        ''' exception.
        ''' </summary>
        Private Shared Function ND(v As Object) As Date?
            Dim r As Date
            If v IsNot Nothing AndAlso Date.TryParse(CStr(v), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, r) Then Return r
            Return Nothing
        End Function

        ''' <summary>
        ''' Turns IDs into a comma list for an IN clause, for example {3, 17} gives "3,17". The
        ''' invariant culture keeps group separators out of the numbers, and because the values are
        ''' Long the text can only hold digits, a sign and commas.
        ''' </summary>
        Private Shared Function IdList(ids As IEnumerable(Of Long)) As String
            Return String.Join(",", ids.Select(Function(i) i.ToString(Globalization.CultureInfo.InvariantCulture)))
        End Function

        ''' <summary>
        ''' The caller's where text is appended after the join, so it must use the u. prefix.
        ''' PhotoUserID comes from the photo side of the LEFT JOIN and is Nothing when the user has
        ''' no om_photo row; in that case UserPhoto stays Nothing. A NULL Rank likewise maps to
        ''' Nothing.
        ''' </summary>
        Private Function ReadUsers(where As String, ParamArray args() As Object) As DTO.User()
            Return _db.Query("SELECT u.*, p.ServerUserID AS PhotoUserID, p.PhotoKey, p.PhotoFormat FROM om_user u LEFT JOIN om_photo p ON p.ServerUserID=u.ServerUserID " & where, args).Select(
                Function(r) New DTO.User With {.UserID = CLng(r("UserID")), .ServerUserID = CLng(r("ServerUserID")), .UserKey = CStr(r("UserKey")),
                    .DisplayName = CStr(r("DisplayName")), .GroupName = CStr(r("GroupName")), .NewGroupName = CStr(r("NewGroupName")), .Status = CStr(r("Status")),
                    .PersonalMessage = CStr(r("PersonalMessage")), .Rank = If(r("Rank") Is Nothing, CType(Nothing, Long?), CLng(r("Rank"))),
                    .UserPhoto = If(r("PhotoUserID") Is Nothing, Nothing, New Photo With {.ServerUserID = CLng(r("ServerUserID")), .PhotoKey = CStr(r("PhotoKey")), .PhotoFormat = CStr(r("PhotoFormat"))})}).ToArray()
        End Function

        ' Writes the users (by server user ID) as active; a full refresh first marks every stored user inactive.
        Public Sub AddUser(users As List(Of DTO.User), isFullRefresh As Boolean)
            ' The refresh and all writes happen in one RunInTransaction call. After a full
            ' refresh, any stored user missing from the list keeps IsActive=0; a user that is in
            ' the list is set back to 1 by the update or the insert.
            _db.RunInTransaction(Sub()
                                     If isFullRefresh Then _db.Execute("UPDATE om_user SET IsActive=0")
                                     For Each u As DTO.User In users
                                         Dim args() As Object = {u.ServerUserID, u.UserKey, u.DisplayName, u.GroupName, u.NewGroupName, u.Status, u.PersonalMessage}
                                         ' Update first and insert only when the update reports
                                         ' zero rows, which keeps one row per ServerUserID. A
                                         ' Nothing Status or PersonalMessage keeps the stored
                                         ' value through COALESCE; the other columns are always
                                         ' overwritten, even with Nothing.
                                         If _db.Execute("UPDATE om_user SET UserKey=@p1, DisplayName=@p2, GroupName=@p3, NewGroupName=@p4, Status=COALESCE(@p5, Status), PersonalMessage=COALESCE(@p6, PersonalMessage), IsActive=1 WHERE ServerUserID=@p0", args) = 0 Then
                                             _db.Execute("INSERT INTO om_user (ServerUserID, UserKey, DisplayName, GroupName, NewGroupName, Status, PersonalMessage, IsActive) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, 1)", args)
                                         End If
                                     Next
                                 End Sub)
        End Sub

        ''' <summary>
        ''' A single user is never a full refresh, so no other user is marked inactive.
        ''' </summary>
        Public Sub AddUser(user As DTO.User)
            AddUser(New List(Of DTO.User) From {user}, False)
        End Sub

        Public Sub UpdateUserActive(serverUserID As Long, isActive As Boolean)
            _db.Execute("UPDATE om_user SET IsActive=@p1 WHERE ServerUserID=@p0", serverUserID, If(isActive, 1, 0))
        End Sub

        ' A personal message set through the API is kept apart from the one the user typed.
        Public Sub UpdatePersonalMessage(serverUserID As Long, personalMessage As String, isApiPresence As Boolean)
            ' The column name comes from one of two fixed strings chosen by the flag; only the
            ' message text is a parameter.
            _db.Execute("UPDATE om_user SET " & If(isApiPresence, "ApiPersonalMessage", "PersonalMessage") & "=@p1 WHERE ServerUserID=@p0", serverUserID, personalMessage)
        End Sub

        Public Function GetApiPersonalMessage(serverUserID As Long) As String
            ' Returns Nothing-like results both for an unknown user and for a user with no API
            ' message stored.
            Return CStr(_db.Scalar("SELECT ApiPersonalMessage FROM om_user WHERE ServerUserID=@p0", serverUserID))
        End Function

        Public Function GetUser(serverUserID As Long) As DTO.User
            Return ReadUsers("WHERE u.ServerUserID=@p0", serverUserID).FirstOrDefault()
        End Function

        Public Function GetUserList(serverUserIDs() As Long) As DTO.User()
            ' Null or empty input returns an empty array without touching the database.
            If serverUserIDs Is Nothing OrElse serverUserIDs.Length = 0 Then Return New DTO.User() {}
            Return ReadUsers("WHERE u.ServerUserID IN (" & IdList(serverUserIDs) & ")")
        End Function

        Public Function GetActiveUserList() As DTO.User()
            Return ReadUsers("WHERE u.IsActive=1")
        End Function

        Public Function GetActiveUserCount() As Integer
            Return CInt(_db.Scalar("SELECT COUNT(*) FROM om_user WHERE IsActive=1"))
        End Function

        Public Function GetRankUserList() As DTO.User()
            ' Users whose Rank is NULL are left out; the highest rank comes first.
            Return ReadUsers("WHERE u.Rank IS NOT NULL ORDER BY u.Rank DESC")
        End Function

        ''' <summary>
        ''' UserRankLog.UserID is matched against ServerUserID. A user with no om_user row is
        ''' skipped silently, since an UPDATE with no match writes nothing.
        ''' </summary>
        Public Sub UpdateRank(ranks As List(Of UserRankLog))
            _db.RunInTransaction(Sub()
                                     For Each r As UserRankLog In ranks
                                         _db.Execute("UPDATE om_user SET Rank=@p1 WHERE ServerUserID=@p0", r.UserID, r.Rank)
                                     Next
                                 End Sub)
        End Sub

        ' Keeps one photo per user; returns the number of rows written.
        Public Function AddPhoto(photo As Photo) As Integer
            ' Same update-then-insert pattern as AddUser: the ServerUserID column is UNIQUE, so a
            ' second insert for one user would fail. Trace: a new user's update returns 0, the
            ' insert returns 1, and 1 is returned.
            Dim n As Integer = _db.Execute("UPDATE om_photo SET PhotoKey=@p1, PhotoFormat=@p2 WHERE ServerUserID=@p0", photo.ServerUserID, photo.PhotoKey, photo.PhotoFormat)
            If n = 0 Then n = _db.Execute("INSERT INTO om_photo (ServerUserID, PhotoKey, PhotoFormat) VALUES (@p0, @p1, @p2)", photo.ServerUserID, photo.PhotoKey, photo.PhotoFormat)
            Return n
        End Function

        ''' <summary>
        ''' Each AddPhoto runs inside one RunInTransaction call, so a batch is written as a single
        ''' unit.
        ''' </summary>
        Public Sub AddPhotos(photos As List(Of Photo))
            _db.RunInTransaction(Sub()
                                     For Each p As Photo In photos
                                         AddPhoto(p)
                                     Next
                                 End Sub)
        End Sub

        ''' <summary>
        ''' The where text is appended after the table name without a prefix; callers pass plain
        ''' column names.
        ''' </summary>
        Private Function ReadPhotos(where As String, ParamArray args() As Object) As Photo()
            Return _db.Query("SELECT * FROM om_photo " & where, args).Select(Function(r) New Photo With {.ServerUserID = CLng(r("ServerUserID")), .PhotoKey = CStr(r("PhotoKey")), .PhotoFormat = CStr(r("PhotoFormat"))}).ToArray()
        End Function

        Public Function GetPhoto(serverUserID As Long) As Photo
            Return ReadPhotos("WHERE ServerUserID=@p0", serverUserID).FirstOrDefault()
        End Function

        Public Function GetPhotos(serverUserIDs() As Long) As Photo()
            ' Empty or Nothing input gives an empty array with no query, as in GetUserList.
            If serverUserIDs Is Nothing OrElse serverUserIDs.Length = 0 Then Return New Photo() {}
            Return ReadPhotos("WHERE ServerUserID IN (" & IdList(serverUserIDs) & ")")
        End Function

        Public Sub DeletePhoto(serverUserID As Long)
            _db.Execute("DELETE FROM om_photo WHERE ServerUserID=@p0", serverUserID)
        End Sub
#End Region

#Region "Chat rooms"
        ''' <summary>
        ''' LastMessageDate is stored but not read into the ChatRoom here. NULL flags for
        ''' IsRemoteServer and IsActive read as False, while ChatRoomNotification and LeaveRoom keep
        ''' Nothing so callers can apply their own defaults.
        ''' </summary>
        Private Function ReadRooms(where As String, ParamArray args() As Object) As List(Of ChatRoom)
            Return _db.Query("SELECT * FROM om_chatroom " & where, args).Select(
                Function(r) New ChatRoom With {.ChatRoomID = CLng(r("ChatRoomID")), .ChatRoomKey = CStr(r("ChatRoomKey")), .ChatRoomName = CStr(r("ChatRoomName")),
                    .NewChatRoomKey = CStr(r("NewChatRoomKey")), .NewChatRoomName = CStr(r("NewChatRoomName")), .PhotoKey = CStr(r("PhotoKey")),
                    .ChatRoomNotification = NB(r("ChatRoomNotification")), .LeaveRoom = NB(r("LeaveRoom")), .IsRemoteServer = NB(r("IsRemoteServer")).GetValueOrDefault(),
                    .IsActive = NB(r("IsActive")).GetValueOrDefault(), .LastMessageId = CStr(r("LastMessageId")), .UpdatedDate = ND(r("UpdatedDate"))}).ToList()
        End Function

        Private Const RoomKeyWhere As String = "WHERE ChatRoomKey=@p0 OR NewChatRoomKey=@p0"

        ' Adds the room, or updates the stored one of the same ID or key; returns its ID. The room is active again.
        Public Function AddChatRoom(room As ChatRoom) As Long
            ' Lookup order: a positive ChatRoomID that exists wins; otherwise GetRoomKey is tried
            ' against either stored key; otherwise id becomes 0 and a row is inserted. Trace: ID 0
            ' with a key already stored on room 5 updates room 5 and returns 5.
            Dim id As Long = room.ChatRoomID
            If id <= 0 OrElse GetChatRoom(id) Is Nothing Then
                Dim found As ChatRoom = If(String.IsNullOrEmpty(room.GetRoomKey), Nothing, GetChatRoom(room.GetRoomKey))
                id = If(found Is Nothing, 0, found.ChatRoomID)
            End If
            ' @p0 holds the ID and is only used by the UPDATE; the INSERT lists @p1 to @p9. A
            ' Nothing notification or LeaveRoom flag is stored as NULL through B.
            Dim args() As Object = {id, room.ChatRoomKey, room.ChatRoomName, room.NewChatRoomKey, room.NewChatRoomName, room.PhotoKey, B(room.ChatRoomNotification), B(room.LeaveRoom), If(room.IsRemoteServer, 1, 0), D(room.UpdatedDate)}
            If id > 0 Then
                _db.Execute("UPDATE om_chatroom SET ChatRoomKey=@p1, ChatRoomName=@p2, NewChatRoomKey=@p3, NewChatRoomName=@p4, PhotoKey=@p5, ChatRoomNotification=@p6, LeaveRoom=@p7, IsRemoteServer=@p8, UpdatedDate=@p9, IsActive=1 WHERE ChatRoomID=@p0", args)
                Return id
            End If
            ' The update path and the insert path both set IsActive=1, which is what
            ' ResetRemoteServerChatRooms relies on to tell confirmed rooms from stale ones.
            Return _db.Insert("INSERT INTO om_chatroom (ChatRoomKey, ChatRoomName, NewChatRoomKey, NewChatRoomName, PhotoKey, ChatRoomNotification, LeaveRoom, IsRemoteServer, UpdatedDate, IsActive) VALUES (@p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, 1)", args)
        End Function

        ' users is "id|role;" pairs and replaces the room's users; a remote-server id that is not a number is kept as the display name.
        Public Sub AddChatRoomUsers(chatRoomID As Long, users As String, isRemoteServer As Boolean)
            ' The delete and the inserts share one RunInTransaction call, so the room's member
            ' list is replaced as a whole. A Nothing string clears the members.
            _db.RunInTransaction(Sub()
                                     _db.Execute("DELETE FROM om_chatroom_user WHERE ChatRoomID=@p0", chatRoomID)
                                     For Each pair As String In If(users, String.Empty).Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                                         Dim parts() As String = pair.Split("|"c)
                                         Dim uid As Long
                                         ' Trace for "12|O;abc|M;": the first pair stores user 12
                                         ' with no display name and role "O"; the second stores
                                         ' ServerUserID 0 (TryParse leaves uid at 0) with display
                                         ' name "abc" and role "M". A pair without "|" gets an
                                         ' empty role.
                                         Dim isNumber As Boolean = Long.TryParse(parts(0), uid)
                                         _db.Execute("INSERT INTO om_chatroom_user (ChatRoomID, ServerUserID, UserDisplayName, Role) VALUES (@p0, @p1, @p2, @p3)",
                                                     chatRoomID, uid, If(isNumber, Nothing, parts(0)), If(parts.Length > 1, parts(1), String.Empty))
                                     Next
                                 End Sub)
        End Sub

        Public Function GetChatRoom(roomKey As String) As ChatRoom
            Return ReadRooms(RoomKeyWhere, roomKey).FirstOrDefault()
        End Function

        Public Function GetChatRoom(chatRoomID As Long) As ChatRoom
            Return ReadRooms("WHERE ChatRoomID=@p0", chatRoomID).FirstOrDefault()
        End Function

        Public Function GetChatRooms() As List(Of ChatRoom)
            Return ReadRooms("ORDER BY ChatRoomID")
        End Function

        ' The rooms known by one of the keys (first or new key).
        Public Function GetChatRooms(roomKeys() As String) As List(Of ChatRoom)
            ' Filtering happens in memory after loading every room. A Nothing array gives an empty
            ' set, so nothing matches.
            Dim keys As New HashSet(Of String)(If(roomKeys, New String() {}))
            Return GetChatRooms().Where(Function(r) keys.Contains(r.ChatRoomKey) OrElse keys.Contains(r.NewChatRoomKey)).ToList()
        End Function

        ' True when another room already has this name.
        Public Function CheckChatRoom(roomName As String, chatRoomID As Long) As Boolean
            ' Comparison ignores case and checks both the first and the new name, and excludes the
            ' room with the given ID. Passing 0 for a room not yet saved compares against every
            ' room, since SQLite AUTOINCREMENT IDs start at 1.
            Return CLng(_db.Scalar("SELECT COUNT(*) FROM om_chatroom WHERE (ChatRoomName=@p0 COLLATE NOCASE OR NewChatRoomName=@p0 COLLATE NOCASE) AND ChatRoomID<>@p1", roomName, chatRoomID)) > 0
        End Function

        Public Function CanLeaveChatRoom(chatRoomID As Long) As Boolean
            Dim room As ChatRoom = GetChatRoom(chatRoomID)
            ' An unknown room cannot be left. A stored room whose LeaveRoom is NULL can.
            Return room IsNot Nothing AndAlso room.LeaveRoom.GetValueOrDefault(True)
        End Function

        Public Sub DeleteChatRoom(chatRoomID As Long)
            ' Members are removed before the room, in one RunInTransaction call, so no
            ' om_chatroom_user rows are left pointing at the deleted ID.
            _db.RunInTransaction(Sub()
                                     _db.Execute("DELETE FROM om_chatroom_user WHERE ChatRoomID=@p0", chatRoomID)
                                     _db.Execute("DELETE FROM om_chatroom WHERE ChatRoomID=@p0", chatRoomID)
                                 End Sub)
        End Sub

        Public Sub DeleteChatRoomUser(chatRoomID As Long, serverUserID As Long)
            _db.Execute("DELETE FROM om_chatroom_user WHERE ChatRoomID=@p0 AND ServerUserID=@p1", chatRoomID, serverUserID)
        End Sub

        Private Function ReadRoomUsers(where As String, ParamArray args() As Object) As List(Of ChatRoomUser)
            Return _db.Query("SELECT * FROM om_chatroom_user " & where, args).Select(
                Function(r) New ChatRoomUser With {.ChatRoomID = CLng(r("ChatRoomID")), .ServerUserID = CLng(r("ServerUserID")),
                    .UserDisplayName = CStr(r("UserDisplayName")), .Role = CStr(r("Role"))}).ToList()
        End Function

        Public Function GetChatRoomUser(chatRoomID As Long, serverUserID As Long) As ChatRoomUser
            Return ReadRoomUsers("WHERE ChatRoomID=@p0 AND ServerUserID=@p1", chatRoomID, serverUserID).FirstOrDefault()
        End Function

        Public Function GetChatRoomUsers(chatRoomID As Long) As List(Of ChatRoomUser)
            Return ReadRoomUsers("WHERE ChatRoomID=@p0 ORDER BY ChatRoomUserID", chatRoomID)
        End Function

        ' Server user ID of the room's owner (role "O"), 0 when none.
        Public Function GetChatRoomOwnerUser(chatRoomID As Long) As Long
            ' No owner row gives 0. With several "O" rows, LIMIT 1 leaves the choice to SQLite.
            Return CLng(If(_db.Scalar("SELECT ServerUserID FROM om_chatroom_user WHERE ChatRoomID=@p0 AND Role='O' LIMIT 1", chatRoomID), 0L))
        End Function

        Public Function GetChatRoomPhoto(roomKey As String) As String
            Return CStr(_db.Scalar("SELECT PhotoKey FROM om_chatroom " & RoomKeyWhere & " LIMIT 1", roomKey))
        End Function

        Public Sub UpdateChatRoomPhoto(roomKey As String, photoKey As String)
            ' Argument order follows the parameters: roomKey fills @p0 used by RoomKeyWhere, and
            ' photoKey fills @p1. Every row matching either key is updated.
            _db.Execute("UPDATE om_chatroom SET PhotoKey=@p1 " & RoomKeyWhere, roomKey, photoKey)
        End Sub

        ''' <summary>
        ''' Only each room's ChatRoomKey is used for matching; RoomKeyWhere still finds a room
        ''' stored under that value as its new key.
        ''' </summary>
        Public Sub UpdateChatRoomPhotoKeys(rooms As List(Of ChatRoom))
            _db.RunInTransaction(Sub()
                                     For Each r As ChatRoom In rooms
                                         UpdateChatRoomPhoto(r.ChatRoomKey, r.PhotoKey)
                                     Next
                                 End Sub)
        End Sub

        ' Notification is on unless the room says otherwise.
        Public Function GetChatRoomNotificationByRoomKey(roomKey As String) As Boolean
            Dim v As Object = _db.Scalar("SELECT ChatRoomNotification FROM om_chatroom " & RoomKeyWhere & " LIMIT 1", roomKey)
            ' Both a missing room and a NULL column give True; only a stored 0 turns notification
            ' off.
            Return NB(v).GetValueOrDefault(True)
        End Function

        Public Sub UpdateChatRoomNotification(chatRoomID As Long, notify As Boolean)
            _db.Execute("UPDATE om_chatroom SET ChatRoomNotification=@p1 WHERE ChatRoomID=@p0", chatRoomID, If(notify, 1, 0))
        End Sub

        Public Sub UpdateChatRoomNotificationByRoomKey(roomKey As String, notify As Boolean)
            _db.Execute("UPDATE om_chatroom SET ChatRoomNotification=@p1 " & RoomKeyWhere, roomKey, If(notify, 1, 0))
        End Sub

        Public Sub UpdateChatRoomLastMessageDate(logs As List(Of LastChatRoomLog))
            _db.RunInTransaction(Sub()
                                     For Each l As LastChatRoomLog In logs
                                         ' TillDate is used when set and ReadDate otherwise; when
                                         ' both are Nothing, D writes NULL.
                                         _db.Execute("UPDATE om_chatroom SET LastMessageDate=@p1 " & RoomKeyWhere, l.GroupChatKey, D(If(l.TillDate, l.ReadDate)))
                                     Next
                                 End Sub)
        End Sub

        ' The argument is "roomKey|lastMessageID;" pairs, as the server sync sends them.
        Public Sub UpdateChatRoomLastMessageIDs(roomKeyWithLastMessageIDs As String)
            _db.RunInTransaction(Sub()
                                     ' Trace for "k1|100;k2|;k3": k1 gets "100", k2 gets "" (the
                                     ' split still yields two parts), and k3 is skipped because it
                                     ' has no "|".
                                     For Each pair As String In If(roomKeyWithLastMessageIDs, String.Empty).Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                                         Dim parts() As String = pair.Split("|"c)
                                         If parts.Length > 1 Then _db.Execute("UPDATE om_chatroom SET LastMessageId=@p1 " & RoomKeyWhere, parts(0), parts(1))
                                     Next
                                 End Sub)
        End Sub

        Public Sub ClearChatRoomLastMessageIDs()
            ' Clears the stored message ID of every room, local and remote-server alike.
            _db.Execute("UPDATE om_chatroom SET LastMessageId=NULL")
        End Sub

        ' Deletes the remote-server rooms no longer confirmed (inactive) and returns them; the rest wait inactive for their next confirmation.
        Public Function ResetRemoteServerChatRooms() As List(Of ChatRoom)
            ' The stale rooms are read before the reset below. Reversing the two steps would mark
            ' every remote-server room inactive first and then delete all of them. A room survives
            ' only if AddChatRoom set it active again between two calls.
            Dim gone As List(Of ChatRoom) = ReadRooms("WHERE IsRemoteServer=1 AND IsActive=0")
            For Each r As ChatRoom In gone
                ' Each DeleteChatRoom runs its own transaction, so the rooms are removed one at a
                ' time.
                DeleteChatRoom(r.ChatRoomID)
            Next
            _db.Execute("UPDATE om_chatroom SET IsActive=0 WHERE IsRemoteServer=1")
            Return gone
        End Function
#End Region

#Region "Custom groups"
        ''' <summary>
        ''' ORDER BY is appended after the caller's where text, so that text must not hold its own
        ''' ORDER BY; an empty string selects all groups. A NULL server ID reads as 0 and a NULL
        ''' IsDefault as False.
        ''' </summary>
        Private Function ReadGroups(where As String, ParamArray args() As Object) As List(Of CustomGroup)
            Return _db.Query("SELECT * FROM om_customgroup " & where & " ORDER BY CustomGroupName", args).Select(
                Function(r) New CustomGroup With {.CustomGroupID = CLng(r("CustomGroupID")), .ServerCustomGroupID = CLng(If(r("ServerCustomGroupID"), 0L)),
                    .CustomGroupName = CStr(r("CustomGroupName")), .IsDefault = NB(r("IsDefault")).GetValueOrDefault()}).ToList()
        End Function

        ' The user's own groups, without the default (favourites) group.
        Public Function GetCustomGroups() As List(Of CustomGroup)
            Return ReadGroups("WHERE IsDefault=0")
        End Function

        Public Function GetAllCustomGroups() As List(Of CustomGroup)
            Return ReadGroups("")
        End Function

        ''' <summary>
        ''' Returns every group flagged default as a list, which is empty when none is stored.
        ''' </summary>
        Public Function GetDefaultCustomGroup() As List(Of CustomGroup)
            Return ReadGroups("WHERE IsDefault=1")
        End Function

        Public Function GetCustomGroup(customGroupID As Long) As CustomGroup
            Return ReadGroups("WHERE CustomGroupID=@p0", customGroupID).FirstOrDefault()
        End Function

        Public Function GetCustomGroupIDByName(groupName As String) As Long
            ' Name match is case-sensitive here, unlike CheckChatRoom. An unknown name gives 0.
            Return CLng(If(_db.Scalar("SELECT CustomGroupID FROM om_customgroup WHERE CustomGroupName=@p0 LIMIT 1", groupName), 0L))
        End Function

        Public Function GetServerCustomGroupID(customGroupID As Long) As Long
            Return CLng(If(_db.Scalar("SELECT ServerCustomGroupID FROM om_customgroup WHERE CustomGroupID=@p0", customGroupID), 0L))
        End Function

        ' Members of one group, or of every group when the ID is 0; a member with a GroupName (and ServerUserID 0) stands for that whole department.
        Public Function GetCustomGroupUsers(Optional customGroupID As Long = 0) As List(Of CustomGroupUser)
            ' "@p0=0 OR" lets one statement serve both cases: 0 returns every member, any other ID
            ' only that group's. Because of the LEFT JOIN, a member whose group row is missing
            ' still appears, with an empty group name.
            Return _db.Query("SELECT cu.CustomGroupID, g.CustomGroupName, cu.ServerUserID, cu.ckey, cu.GroupName FROM om_customgroup_user cu LEFT JOIN om_customgroup g ON g.CustomGroupID=cu.CustomGroupID WHERE @p0=0 OR cu.CustomGroupID=@p0 ORDER BY cu.CustomGroupUserID", customGroupID).Select(
                Function(r) New CustomGroupUser With {.CustomGroupID = CLng(r("CustomGroupID")), .CustomGroupName = CStr(r("CustomGroupName")),
                    .ServerUserID = CLng(If(r("ServerUserID"), 0L)), .ckey = CStr(r("ckey")), .GroupName = CStr(r("GroupName"))}).ToList()
        End Function

        ' Replaces all custom groups and members with the server's list; a group's local ID is its server ID, so both IDs find it.
        Public Sub SaveCustomGroups(groups As List(Of CustomGroup), users As List(Of CustomGroupUser))
            ' Members are deleted before groups, and all of it runs in one RunInTransaction call.
            ' Each group's server ID is written as both CustomGroupID and ServerCustomGroupID, so
            ' member rows must carry server group IDs to line up. Two groups with the same server
            ' ID would clash on the primary key.
            _db.RunInTransaction(Sub()
                                     _db.Execute("DELETE FROM om_customgroup_user")
                                     _db.Execute("DELETE FROM om_customgroup")
                                     For Each g As CustomGroup In groups
                                         _db.Execute("INSERT INTO om_customgroup (CustomGroupID, ServerCustomGroupID, CustomGroupName, IsDefault) VALUES (@p0, @p0, @p1, @p2)", g.ServerCustomGroupID, g.CustomGroupName, If(g.IsDefault, 1, 0))
                                     Next
                                     For Each u As CustomGroupUser In users
                                         _db.Execute("INSERT INTO om_customgroup_user (CustomGroupID, ServerUserID, ckey, GroupName) VALUES (@p0, @p1, @p2, @p3)", u.CustomGroupID, u.ServerUserID, u.ckey, u.GroupName)
                                     Next
                                 End Sub)
        End Sub

        Public Function CheckUserExistsInCustomGroup(customGroupID As Long, serverUserID As Long, roomKey As String) As Boolean
            ' A positive user ID is looked up by ServerUserID. Otherwise the entry is found by its
            ' ckey, compared with roomKey.
            If serverUserID > 0 Then Return CLng(_db.Scalar("SELECT COUNT(*) FROM om_customgroup_user WHERE CustomGroupID=@p0 AND ServerUserID=@p1", customGroupID, serverUserID)) > 0
            Return CLng(_db.Scalar("SELECT COUNT(*) FROM om_customgroup_user WHERE CustomGroupID=@p0 AND ckey=@p1", customGroupID, roomKey)) > 0
        End Function
#End Region

#Region "Statuses, preset and escape messages, hidden users, notes"
        Public Function GetCustomStatus() As List(Of CustomStatus)
            ' Ordering by the AUTOINCREMENT ID returns statuses in the order they were added. Like
            ' preset and escape messages, the list is replaced by a delete-all followed by one add
            ' per entry.
            Return _db.Query("SELECT * FROM om_customstatus ORDER BY ID").Select(Function(r) New CustomStatus With {.Status = CStr(r("Status")), .ReplyMessage = CStr(r("ReplyMessage")), .ChatWindow = CStr(r("ChatWindow"))}).ToList()
        End Function

        Public Sub AddCustomStatus(status As CustomStatus)
            _db.Execute("INSERT INTO om_customstatus (Status, ReplyMessage, ChatWindow) VALUES (@p0, @p1, @p2)", status.Status, status.ReplyMessage, status.ChatWindow)
        End Sub

        Public Sub DeleteCustomStatus()
            _db.Execute("DELETE FROM om_customstatus")
        End Sub

        Public Function GetPresetMessages() As List(Of PresetMessage)
            ' Rows come back in the order they were added, through the ID order.
            Return _db.Query("SELECT * FROM om_presetmessage ORDER BY ID").Select(Function(r) New PresetMessage With {.PresetMsg = CStr(r("PresetMsg")), .ShortcutKey = CStr(r("ShortcutKey")), .InstantSend = CStr(r("InstantSend"))}).ToList()
        End Function

        Public Sub AddPresetMsg(message As PresetMessage)
            _db.Execute("INSERT INTO om_presetmessage (PresetMsg, ShortcutKey, InstantSend) VALUES (@p0, @p1, @p2)", message.PresetMsg, message.ShortcutKey, message.InstantSend)
        End Sub

        Public Sub DeletePresetMessages()
            _db.Execute("DELETE FROM om_presetmessage")
        End Sub

        Public Function GetEscapeMessages() As List(Of EscapeMessage)
            ' Rows come back in the order they were added, through the ID order.
            Return _db.Query("SELECT * FROM om_escapemessage ORDER BY ID").Select(Function(r) New EscapeMessage With {.EscapeMsg = CStr(r("EscapeMsg"))}).ToList()
        End Function

        Public Sub AddEscapeMsg(message As EscapeMessage)
            _db.Execute("INSERT INTO om_escapemessage (EscapeMsg) VALUES (@p0)", message.EscapeMsg)
        End Sub

        Public Sub DeleteEscapeMessages()
            _db.Execute("DELETE FROM om_escapemessage")
        End Sub

        Public Function GetHideUserGroup() As List(Of HideUserGroup)
            ' A NULL UserId reads as 0, which leaves only GroupName to identify a hidden group
            ' entry.
            Return _db.Query("SELECT * FROM om_hideusergroup ORDER BY ID").Select(Function(r) New HideUserGroup With {.UserId = CLng(If(r("UserId"), 0L)), .GroupName = CStr(r("GroupName"))}).ToList()
        End Function

        Public Sub AddHideUserGroup(hideUser As HideUserGroup)
            _db.Execute("INSERT INTO om_hideusergroup (UserId, GroupName) VALUES (@p0, @p1)", hideUser.UserId, hideUser.GroupName)
        End Sub

        Public Sub DeleteHideUserGroup()
            _db.Execute("DELETE FROM om_hideusergroup")
        End Sub

        ' Notes are written by the notes plugin into this database; a note that is not there counts as deleted.
        Public Function GetNoteByMessageID(messageID As String) As Note
            Dim r = _db.Query("SELECT * FROM om_note WHERE MessageID=@p0 LIMIT 1", messageID).FirstOrDefault()
            If r Is Nothing Then Return New Note With {.MessageID = messageID, .IsDeleted = True}
            ' A stored note whose IsDeleted is NULL reads as not deleted.
            Return New Note With {.MessageID = CStr(r("MessageID")), .IsDeleted = NB(r("IsDeleted")).GetValueOrDefault()}
        End Function

        ' Notes marked deleted are removed for good.
        Public Sub DeleteUnwantedNotes()
            ' Rows whose IsDeleted is 0 or NULL are kept.
            _db.Execute("DELETE FROM om_note WHERE IsDeleted=1")
        End Sub
#End Region

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Releases only this instance's SqliteDb. The shared settings cache stays loaded for
            ' other instances until ClearSettingsFromMemory.
            _db.Dispose()
        End Sub

    End Class

End Namespace
