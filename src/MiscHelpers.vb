' Assorted helpers: plugin text links, custom groups, downloaded logs, status pop-ups, acknowledgements, machine info,
' file log rows, activity log, files of offline messages.
Imports System.Text.RegularExpressions
Imports OM.Common

''' <summary>Text patterns that plugins register: matches in chat messages become links that open the plugin.</summary>
Public NotInheritable Class PluginReplaceMessage
    Private Class Entry
        Public Pattern As Regex
        Public Open As OM.Plugin.OpenPluginMessage
    End Class

    Private Shared ReadOnly _entries As New Dictionary(Of String, Entry)

    Public Shared Sub AddRegex(key As String, pattern As String, open As OM.Plugin.OpenPluginMessage)
        SyncLock _entries
            _entries(key) = New Entry With {.Pattern = New Regex(pattern, RegexOptions.IgnoreCase), .Open = open}
        End SyncLock
    End Sub

    Public Shared Sub RemoveRegex(key As String)
        SyncLock _entries
            _entries.Remove(key)
        End SyncLock
    End Sub

    Public Shared Sub ClearRegex()
        SyncLock _entries
            _entries.Clear()
        End SyncLock
    End Sub

    ''' <summary>Each match of a registered pattern (outside tags) as a link calling window.external.OpenPluginMessage(key, match).</summary>
    Public Shared Function ReplaceMessage(html As String) As String
        If String.IsNullOrEmpty(html) Then Return String.Empty
        SyncLock _entries
            For Each kv In _entries
                Dim key As String = kv.Key
                Dim parts() As String = Regex.Split(html, "(<[^>]*>)")
                For i As Integer = 0 To parts.Length - 1
                    If parts(i).StartsWith("<") Then Continue For
                    parts(i) = kv.Value.Pattern.Replace(parts(i), Function(m As Match) String.Format("<a href=""#"" onclick=""window.external.OpenPluginMessage('{0}','{1}');return false;"">{2}</a>", StringHelper.EscapeSingleQuotes(key), StringHelper.EscapeSingleQuotes(m.Value), m.Value))
                Next
                html = String.Concat(parts)
            Next
        End SyncLock
        Return html
    End Function

    Public Shared Sub OpenPluginMessage(key As String, matchedMessage As String)
        Dim e As Entry = Nothing
        SyncLock _entries
            If Not _entries.TryGetValue(key, e) Then Exit Sub
        End SyncLock
        e.Open.Invoke(matchedMessage)
    End Sub
End Class

''' <summary>Custom groups and favourites kept on the server; the server exchange is a later piece of work.</summary>
Public NotInheritable Class CustomGroupHelper
    Public Const FAVORITES_GROUP As String = "Favorites"
    ' Requests are system messages mt 5, cmd 90 with an "op": list (ver = the version held, unless forced), save (gid 0 = new, name,
    ' default, users/groups/rooms as comma lists), delete (gid), member (gid, add 1/0, users/groups/rooms). The answer has the
    ' request's id and either a body (error text) or ver and the user's whole list: <groups><group id name [default]><member
    ' user|group|room/>...; with unchanged="1" instead when a list request's version is current.
    Friend Const CMD_CUSTOM_GROUPS As Integer = 90
    Friend Const VERSION_SETTING As String = "CustomGroupVersion"

    ''' <summary>Favourite users and rooms of this session: the members of the default (Favorites) custom group stored locally.</summary>
    Public Shared Sub SetFavoriteUsers()
        Try
            Dim groups = Modcommon.OMDB.GetDefaultCustomGroup()
            Dim users = Modcommon.OMDB.GetCustomGroupUsers()
            If groups Is Nothing OrElse users Is Nothing Then Exit Sub
            SyncLock FavouriteHelper.Users
                FavouriteHelper.Users.Clear()
            End SyncLock
            SyncLock FavouriteHelper.ChatRooms
                FavouriteHelper.ChatRooms.Clear()
            End SyncLock
            For Each g In groups
                For Each u In users.Where(Function(x) x.CustomGroupID = g.CustomGroupID)
                    If Not String.IsNullOrEmpty(u.ckey) Then
                        FavouriteHelper.AddFavouriteChatRooms(u.ckey)
                    ElseIf u.ServerUserID > 0 Then
                        FavouriteHelper.AddFavouriteUsers(CStr(u.ServerUserID))
                    End If
                Next
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RequestCustomGroups(taskID As String, isForce As Boolean)
        Dim m = NewRequest("list")
        If Not isForce Then m.SetAttribute("ver", Modcommon.OMDB.GetSettingsValue(VERSION_SETTING, "", True))
        Send(m, taskID)
    End Sub

    ''' <summary>Saves this session's favourite users and rooms as the default group (groupID: its server ID; 0 = the one held, else new).</summary>
    Public Shared Sub AddFavoriteGroup(taskID As String, Optional groupID As Long = 0)
        If groupID = 0 Then groupID = Modcommon.OMDB.GetDefaultCustomGroup().Select(Function(g) g.ServerCustomGroupID).FirstOrDefault()
        Dim m = NewRequest("save")
        m.SetAttribute("gid", groupID) : m.SetAttribute("name", FAVORITES_GROUP) : m.SetAttribute("default", 1)
        SyncLock FavouriteHelper.Users
            m.SetAttribute("users", String.Join(",", FavouriteHelper.Users))
        End SyncLock
        SyncLock FavouriteHelper.ChatRooms
            m.SetAttribute("rooms", String.Join(",", FavouriteHelper.ChatRooms))
        End SyncLock
        Send(m, taskID)
    End Sub

    ''' <summary>Creates (ID 0) or renames and refills a group; an existing group with no name (or isDelete) is deleted.</summary>
    Public Shared Sub AddCustomGroupToServer(taskID As String, serverCustomGroupID As Long, groupName As String, isDelete As Boolean, userIDs As String, userNames As String, chatRoomKeys As String)
        Dim m As OM.Packet.protocol.client.Message
        If isDelete OrElse (serverCustomGroupID > 0 AndAlso String.IsNullOrEmpty(groupName)) Then
            m = NewRequest("delete")
        Else
            m = NewRequest("save")
            m.SetAttribute("name", groupName) : SetMembers(m, userIDs, userNames, chatRoomKeys)
        End If
        m.SetAttribute("gid", serverCustomGroupID)
        Send(m, taskID)
    End Sub

    ''' <summary>Adds the users, departments or rooms to the group (by server ID) when userExists is True (the caller's "not yet in it"), else removes them.</summary>
    Public Shared Sub AddCustomGroupUsersToServer(taskID As String, groupID As Long, userExists As Boolean, userIDs As String, userNames As String, chatRoomKeys As String)
        Dim m = NewRequest("member")
        m.SetAttribute("gid", groupID) : m.SetAttribute("add", If(userExists, 1, 0)) : SetMembers(m, userIDs, userNames, chatRoomKeys)
        Send(m, taskID)
    End Sub

    Private Shared Function NewRequest(op As String) As OM.Packet.protocol.client.Message
        Dim m As New OM.Packet.protocol.client.Message With {.Type = OM.Packet.protocol.client.MessageType.system, .Id = Func.GetUniqueAlphaNumericID()}
        m.SetAttribute("mt", 5) : m.SetAttribute("cmd", CMD_CUSTOM_GROUPS) : m.SetAttribute("op", op)
        Return m
    End Function

    Private Shared Sub SetMembers(m As OM.Packet.protocol.client.Message, userIDs As String, userNames As String, chatRoomKeys As String)
        m.SetAttribute("users", If(userIDs, "")) : m.SetAttribute("groups", If(userNames, "")) : m.SetAttribute("rooms", If(chatRoomKeys, ""))
    End Sub

    ' The answer is stored first, then handed to the caller's task; without a connection the caller gets an error answer at once.
    Private Shared Sub Send(m As OM.Packet.protocol.client.Message, taskID As String)
        ToDoDelegateArgTask.Add(m.Id, Sub(answer) OnAnswer(answer, taskID))
        Dim c = ExClient.Client()
        If c IsNot Nothing AndAlso c.Authenticated Then
            m.From = c.MyJid
            c.Send(m)
        Else
            ToDoDelegateArgTask.DoTask(m.Id, New OM.Packet.protocol.client.Message With {.Id = m.Id, .Body = Modcommon.ChangeLanguageForText("Not connected to the server.")})
        End If
    End Sub

    Private Shared Sub OnAnswer(m As OM.Packet.protocol.client.Message, taskID As String)
        Dim changed As Boolean
        Try
            changed = String.IsNullOrEmpty(m.Body) AndAlso SaveAnswer(m)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
        If Not String.IsNullOrEmpty(taskID) Then
            ToDoDelegateArgTask.DoTask(taskID, m)
        ElseIf changed Then
            frmUsers.ShowFavouriteUsers(m)
        End If
    End Sub

    ' Replaces the local groups with the answer's list; returns False when the answer holds none (version current).
    Private Shared Function SaveAnswer(m As OM.Packet.protocol.client.Message) As Boolean
        Dim list = m.SelectSingleElement("groups")
        If list Is Nothing Then Return False
        Dim groups As New List(Of OM.OMDB.DTO.CustomGroup), users As New List(Of OM.OMDB.DTO.CustomGroupUser)
        For Each g In list.ChildNodes.OfType(Of OM.Packet.protocol.Element)().Where(Function(x) x.TagName = "group")
            Dim id As Long = CLng(g.GetAttribute("id"))
            groups.Add(New OM.OMDB.DTO.CustomGroup With {.CustomGroupID = id, .ServerCustomGroupID = id, .CustomGroupName = g.GetAttribute("name"), .IsDefault = g.GetAttribute("default") = "1"})
            For Each u In g.ChildNodes.OfType(Of OM.Packet.protocol.Element)().Where(Function(x) x.TagName = "member")
                Dim userID As Long
                Long.TryParse(u.GetAttribute("user"), userID)
                users.Add(New OM.OMDB.DTO.CustomGroupUser With {.CustomGroupID = id, .ServerUserID = userID, .GroupName = u.GetAttribute("group"), .ckey = u.GetAttribute("room")})
            Next
        Next
        Modcommon.OMDB.SaveCustomGroups(groups, users)
        Modcommon.OMDB.SaveSettingstoDB(VERSION_SETTING, m.GetAttribute("ver"))
        SetFavoriteUsers()
        Return True
    End Function
End Class

''' <summary>
''' Logs downloaded from the server (history download, central log) and the escaping of server data fields. The server sends
''' logs as CSV (UTF-8): a header line of log field names (MessageID, CreatedTime in UTC as yyyy-MM-ddTHH:mm:ssZ, UserID, Type,
''' FromName, ToName, Message, IsFile, FileName, GroupChatKey, IsGroupChat, IsChatRoom, IsUnread, ... as in the log table; others
''' are ignored), then one row per message; a field holding a comma, quote or line break is quoted, a quote doubled; flags 1/0.
''' </summary>
Public NotInheritable Class DownloadLogsHelper
    ''' <summary>Reverses the escaping of the record (^ as &gt;K&gt;) and field (| as &gt;P&gt;) separators.</summary>
    Public Shared Function ReadReplaceData(value As String) As String
        If value Is Nothing Then Return String.Empty
        Return value.Replace(">K>", "^").Replace(">P>", "|")
    End Function

    Public Shared Sub ShowDownloadLogsForm()
        Dim f As DownloadLogs = OpenForm()
        If f Is Nothing Then f = New DownloadLogs()
        f.Show()
        f.BringToFront()
    End Sub

    Friend Shared Function OpenForm() As DownloadLogs
        Return Application.OpenForms.OfType(Of DownloadLogs)().FirstOrDefault()
    End Function

    ''' <summary>The server's answer that it holds no history for the request.</summary>
    Public Shared Sub ProcessNoLogs()
        ShowStatus(OpenForm(), DownloadLogStatusEnum.NoLogs)
    End Sub

    Private Shared Sub ShowStatus(f As DownloadLogs, status As DownloadLogStatusEnum)
        If f IsNot Nothing AndAlso Not f.IsDisposed Then f.Invoke(New MethodInvoker(Sub() f.OnChangeProgressTitle(status)))
    End Sub

    ''' <summary>Imports a downloaded history file (a zip of CSV files, or one CSV) into the log database, skipping messages already there.</summary>
    Public Shared Sub ProcessDownloadLogs(filePath As String)
        Dim f As DownloadLogs = OpenForm()
        Try
            ShowStatus(f, DownloadLogStatusEnum.StartProcessFile)
            Dim texts As New List(Of String)
            If IO.Path.GetExtension(filePath).Equals(".csv", StringComparison.OrdinalIgnoreCase) Then
                texts.Add(IO.File.ReadAllText(filePath, Text.Encoding.UTF8))
            Else
                Using zip As New ICSharpCode.SharpZipLib.Zip.ZipFile(filePath)
                    For Each entry As ICSharpCode.SharpZipLib.Zip.ZipEntry In zip
                        If Not entry.IsFile OrElse Not entry.Name.EndsWith(".csv", StringComparison.OrdinalIgnoreCase) Then Continue For
                        Using r As New IO.StreamReader(zip.GetInputStream(entry), Text.Encoding.UTF8)
                            texts.Add(r.ReadToEnd())
                        End Using
                    Next
                End Using
            End If
            Dim logs As New List(Of OM.OMDB.DTO.UserLog)
            For Each l As OM.OMDB.DTO.UserLog In texts.SelectMany(Function(t) ReadCsvLogs(Of OM.OMDB.DTO.UserLog)(t))
                Dim tbl As String = OMLOGDB.CTableName(CDate(l.CreatedTime))
                Dim exists As Boolean = If(l.IsGroupChat.GetValueOrDefault(), OMLOGDB.CheckGroupChatFileLogTable(tbl, l.GroupChatKey, l.MessageID, CDate(l.CreatedTime)),
                                           OMLOGDB.CheckLogExists(tbl, l.UserID.GetValueOrDefault(), l.MessageID, CDate(l.CreatedTime)))
                If Not exists AndAlso Not logs.Any(Function(x) x.MessageID = l.MessageID AndAlso x.UserID = l.UserID AndAlso x.GroupChatKey = l.GroupChatKey) Then logs.Add(l)
            Next
            If logs.Count > 0 Then OMLOGDB.InsertUserLogTable(logs)
            ShowStatus(f, DownloadLogStatusEnum.FinishedProcessFile)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>The rows of a history CSV (see the class summary) as logs; CreatedTime becomes local time.</summary>
    Public Shared Function ReadCsvLogs(Of T As {OM.OMDB.DTO.UserLog, New})(text As String) As List(Of T)
        Dim result As New List(Of T)
        Dim rows As List(Of List(Of String)) = ParseCsv(text)
        If rows.Count = 0 Then Return result
        Dim props As List(Of Reflection.PropertyInfo) = rows(0).Select(Function(h) GetType(T).GetProperty(h.Trim(), Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)).ToList()
        For Each row As List(Of String) In rows.Skip(1)
            If row.Count = 1 AndAlso row(0) = "" Then Continue For
            Dim log As New T
            For i As Integer = 0 To Math.Min(row.Count, props.Count) - 1
                Dim p As Reflection.PropertyInfo = props(i)
                If p Is Nothing OrElse Not p.CanWrite OrElse row(i) = "" Then Continue For
                Dim target As Type = If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)
                Dim v As String = row(i)
                If p.Name = "CreatedTime" Then
                    p.SetValue(log, StringHelper.FormatDate(StringHelper.UTCFormatDate(v).ToLocalTime()))
                ElseIf target Is GetType(Boolean) Then
                    p.SetValue(log, v = "1" OrElse v.Equals("true", StringComparison.OrdinalIgnoreCase))
                ElseIf target Is GetType(String) Then
                    p.SetValue(log, v)
                Else
                    p.SetValue(log, Convert.ChangeType(v, target, Globalization.CultureInfo.InvariantCulture))
                End If
            Next
            If log.CreatedTime IsNot Nothing Then result.Add(log)
        Next
        Return result
    End Function

    Private Shared Function ParseCsv(text As String) As List(Of List(Of String))
        Dim rows As New List(Of List(Of String))
        Dim row As New List(Of String)
        Dim field As New Text.StringBuilder
        Dim quoted As Boolean
        Dim i As Integer = 0
        While i < text.Length
            Dim c As Char = text(i)
            If quoted Then
                If c <> """"c Then
                    field.Append(c)
                ElseIf i + 1 < text.Length AndAlso text(i + 1) = """"c Then
                    field.Append(c)
                    i += 1
                Else
                    quoted = False
                End If
            ElseIf c = """"c Then
                quoted = True
            ElseIf c = ","c Then
                row.Add(field.ToString())
                field.Clear()
            ElseIf c = vbCr OrElse c = vbLf Then
                If c = vbCr AndAlso i + 1 < text.Length AndAlso text(i + 1) = vbLf Then i += 1
                row.Add(field.ToString())
                field.Clear()
                rows.Add(row)
                row = New List(Of String)
            Else
                field.Append(c)
            End If
            i += 1
        End While
        If field.Length > 0 OrElse row.Count > 0 Then
            row.Add(field.ToString())
            rows.Add(row)
        End If
        Return rows
    End Function
End Class

''' <summary>Small pop-ups "X logged in/off" at the bottom right of the screen, shown for a few seconds.</summary>
Public NotInheritable Class StatusNotificationHelper
    Private Const SHOW_SECONDS As Integer = 5
    Private Shared ReadOnly _open As New List(Of Form)

    Public Shared Sub ShowStatusNotification(userID As Long, message As String)
        If Not SHOW_POPUP_MESSAGE OrElse String.IsNullOrEmpty(message) Then Exit Sub
        Dim owner As Form = My.Forms.frmMain
        owner.BeginInvoke(New MethodInvoker(Sub() ShowPopup(message)))
    End Sub

    Private Shared Sub ShowPopup(message As String)
        Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
        Dim f As New Form With {.FormBorderStyle = FormBorderStyle.None, .ShowInTaskbar = False, .TopMost = True, .StartPosition = FormStartPosition.Manual, .Size = New Size(240, 60), .Tag = Date.Now}
        f.Controls.Add(New Label With {.Text = message, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
        f.Location = New Point(area.Right - f.Width - 8, area.Bottom - (f.Height + 4) * (_open.Count + 1))
        Dim t As New Timer With {.Interval = SHOW_SECONDS * 1000}
        AddHandler t.Tick, Sub()
                               t.Dispose()
                               _open.Remove(f)
                               f.Close()
                           End Sub
        _open.Add(f)
        f.Show()
        t.Start()
    End Sub

    ''' <summary>Closes pop-ups left open longer than their time (run periodically).</summary>
    Public Shared Sub Init()
        For Each f As Form In _open.Where(Function(x) (Date.Now - CDate(x.Tag)).TotalSeconds > SHOW_SECONDS * 2).ToList()
            _open.Remove(f)
            f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
        Next
    End Sub

    Public Shared Sub Dispose()
        For Each f As Form In _open.ToList()
            f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
        Next
        _open.Clear()
    End Sub
End Class

Public NotInheritable Class AckActions
    ''' <summary>Fills AckUnreadMessageCollection with the messages of the log database that still wait for an acknowledgement.</summary>
    Public Shared Sub LoadAcknowledgementMessages()
        Try
            AckUnreadMessageCollection.Init()
            For Each p As OM.OMDB.DTO.PendingAckLog In Modcommon.OMLOGDB.GetPendingAcknowledgements()
                Dim key As String = p.GroupChatKey
                If String.IsNullOrEmpty(key) Then
                    Dim u As LUser = UserCollection.GetUser(p.UserID)
                    If u Is Nothing Then Continue For
                    key = u.Key
                End If
                AckUnreadMessageCollection.Add(key, p.MessageID, p.TableName, False)
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class

''' <summary>The user and machine details sent with the user's profile.</summary>
Public Class UserAndSystemInfoDetail
    Public Property Username As String
    Public Property UserDomainname As String
    Public Property OS As String
    Public Property OSBit As String
    Public Property RAM As String
    Public Property Processor As String
    Public Property Version As String
End Class

Public NotInheritable Class UserAndSystemInfo
    Public Shared Function Read() As UserAndSystemInfoDetail
        Dim info As New Microsoft.VisualBasic.Devices.ComputerInfo()
        Return New UserAndSystemInfoDetail With {
            .Username = Environment.UserName,
            .UserDomainname = Environment.UserDomainName,
            .OS = info.OSFullName,
            .OSBit = If(Environment.Is64BitOperatingSystem, "64-bit", "32-bit"),
            .RAM = String.Format("{0:0.0} GB", info.TotalPhysicalMemory / 1024.0 / 1024.0 / 1024.0),
            .Processor = String.Format("{0} x {1}", Environment.ProcessorCount, Environment.GetEnvironmentVariable("PROCESSOR_IDENTIFIER")),
            .Version = Application.ProductVersion}
    End Function

    ''' <summary>True on Windows 10 or later (and on other systems, whose controls scroll under the mouse themselves).</summary>
    Public Shared Function IsLatestOS() As Boolean
        Dim os As OperatingSystem = Environment.OSVersion
        Return os.Platform <> PlatformID.Win32NT OrElse os.Version.Major >= 10
    End Function
End Class

''' <summary>Rows of the file log for downloaded offline files.</summary>
Public NotInheritable Class DBHelper
    Public Shared Sub SaveGroupFileLog(createdTime As Date, groupChatKey As String, msgType As String, groupChatName As String, fileName As String,
                                       fullPath As String, fileLength As Long, message As String, saveHash As String, isSaved As Integer,
                                       isChatRoom As Boolean, msgState As String, imageWidth As Long, imageHeight As Long, refID As String,
                                       isUnread As Boolean, fileDescription As String)
        Dim tableName As String = Modcommon.OMLOGDB.CTableName(createdTime)
        If Modcommon.OMLOGDB.CheckGroupChatFileLogTable(tableName, groupChatKey, saveHash, createdTime) Then Return
        Save(tableName, New OM.OMDB.DTO.UserLog With {.CreatedTime = ToStandardDateString(createdTime), .Type = "R", .FromName = groupChatName, .GroupChatKey = groupChatKey,
             .IsGroupChat = True, .IsChatRoom = isChatRoom}, msgType, fileName, fullPath, fileLength, message, saveHash, msgState, imageWidth, imageHeight, refID, isUnread, fileDescription)
    End Sub

    Public Shared Sub SaveFileLog(createdTime As Date, userID As Long, msgType As String, toName As String, fromName As String, fileName As String,
                                  fullPath As String, fileLength As Long, message As String, saveHash As String, msgState As String,
                                  imageWidth As Long, imageHeight As Long, isUnread As Boolean, refID As String, fileDescription As String)
        Dim tableName As String = Modcommon.OMLOGDB.CTableName(createdTime)
        If Modcommon.OMLOGDB.CheckLogExists(tableName, userID, saveHash, createdTime) Then Return
        Save(tableName, New OM.OMDB.DTO.UserLog With {.CreatedTime = ToStandardDateString(createdTime), .UserID = userID, .Type = "R", .FromName = fromName, .ToName = toName},
             msgType, fileName, fullPath, fileLength, message, saveHash, msgState, imageWidth, imageHeight, refID, isUnread, fileDescription)
    End Sub

    ' A received file row (msgType "1" is a file; the file's hash is its message id), only while the chat log is kept.
    Private Shared Sub Save(tableName As String, log As OM.OMDB.DTO.UserLog, msgType As String, fileName As String, fullPath As String, fileLength As Long, message As String,
                            saveHash As String, msgState As String, imageWidth As Long, imageHeight As Long, refID As String, isUnread As Boolean, fileDescription As String)
        If Not Modcommon.CHATLOG_SAVE Then Return
        Dim delivered As Boolean
        Boolean.TryParse(msgState, delivered)
        With log
            .IsFile = msgType = "1" : .FileName = fileName : .FilePath = fullPath : .FileSize = CStr(fileLength) : .FileMode = message : .Message = fileName
            .MessageID = saveHash : .IsDelivered = delivered : .IsServerDelivered = delivered : .ImageWidth = CInt(imageWidth) : .ImageHeight = CInt(imageHeight)
            .ReplyMessageID = refID : .IsUnread = isUnread : .FileDescription = fileDescription : .IsPeer = ExClient.Client IsNot Nothing AndAlso ExClient.Client.IsPeerClient
        End With
        Modcommon.OMLOGDB.InsertUserLogTable(tableName, log)
    End Sub
End Class

Public NotInheritable Class ActivityLogHelper
    ''' <summary>Asks the server (mt=5 cmd=74 rmtype=X) for the reads since the newest held message ("mid" = id|userid); the answer comes back by id.</summary>
    Public Shared Sub RequestActivityLog(activityLog As Object)
        Dim log = TryCast(activityLog, OM.OMDB.DTO.ActivityLog)
        Dim m As New OM.Packet.protocol.client.Message With {.Type = OM.Packet.protocol.client.MessageType.chat, .From = ExClient.Client.MyJid, .Id = Func.GetUniqueAlphaNumericID()}
        m.SetAttribute("mt", 5)
        m.SetAttribute("cmd", 74)
        m.SetAttribute("rmtype", CsvLogMessageType.ActivityLog)
        If log IsNot Nothing Then m.SetAttribute("mid", log.MessageID & If(log.UserID > 0, "|" & log.UserID, ""))
        ToDoDelegateArgTask.Add(m.Id, AddressOf ProcessActivityLog)
        ExClient.Client.Send(m)
    End Sub

    ''' <summary>The answer: rows "Type,MessageID,UserID,GroupChatKey,CreatedTime,Arg1" a line; reads of sent (S) and received (R) messages are marked, the newest row's message is where the next sync starts; then the chats of the synced messages not yet read open.</summary>
    Private Shared Sub ProcessActivityLog(m As OM.Packet.protocol.client.Message)
        Try
            Dim rows = If(m.Body, "").Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries).Select(Function(r) r.Split(","c)).Where(Function(r) r.Length > CsvActivityLogEnum.CreatedTime).ToList()
            For Each type In {CsvLogMessageType.Send, CsvLogMessageType.Receive}
                Dim t = type
                Modcommon.OMLOGDB.UpdateUnreadMessages(rows.Where(Function(r) r(CsvActivityLogEnum.Type) = t).Select(Function(r) r(CsvActivityLogEnum.MessageID)).ToArray(), t)
            Next
            If rows.Count > 0 Then Actions.SaveLastSyncActivityMessageID(rows.Last()(CsvActivityLogEnum.MessageID))
            ToDoIntervalTask.Add("RECENTTAB", AddressOf Actions.LoadRecentTab, 5)
            ' As the older path (rmtype R) does: the chats of the messages still unread open, and their senders get the receipts.
            ChatLogHelper.OpenChatWindows(rows.Where(Function(r) r(CsvActivityLogEnum.Type) = CsvLogMessageType.Receive).Select(Function(r) r(CsvActivityLogEnum.MessageID)).ToArray())
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class

''' <summary>Where the file of an offline message was saved (folder, name sent, name saved).</summary>
Public Class MessageFileInfo
    Public Property FilePath As String
    Public Property OldFilename As String
    Public Property NewFilename As String
End Class

Public NotInheritable Class MessageFileCollection
    Private Shared ReadOnly _files As New Dictionary(Of String, MessageFileInfo)

    Public Shared Sub Add(messageID As String, info As MessageFileInfo)
        SyncLock _files
            _files(messageID) = info
        End SyncLock
    End Sub
End Class
