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

    ''' <summary>Favourite users of this session: the members of the Favorites custom group stored locally.</summary>
    Public Shared Sub SetFavoriteUsers()
        Try
            Dim groups = Modcommon.OMDB.GetCustomGroups()
            Dim users = Modcommon.OMDB.GetCustomGroupUsers()
            If groups Is Nothing OrElse users Is Nothing Then Exit Sub
            For Each g In groups.Where(Function(x) String.Equals(x.CustomGroupName, FAVORITES_GROUP, StringComparison.OrdinalIgnoreCase))
                For Each u In users.Where(Function(x) x.CustomGroupID = g.CustomGroupID)
                    If Not String.IsNullOrEmpty(u.ckey) Then FavouriteHelper.AddFavouriteChatRooms(u.ckey) Else FavouriteHelper.AddFavouriteUsers(CStr(u.ServerUserID))
                Next
            Next
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Public Shared Sub RequestCustomGroups(taskID As String, isForce As Boolean)
        Throw New NotImplementedException("Custom groups are not exchanged with the server yet.")
    End Sub

    Public Shared Sub AddFavoriteGroup(taskID As String, Optional groupID As Long = 0)
        Throw New NotImplementedException("Custom groups are not exchanged with the server yet.")
    End Sub

    Public Shared Sub AddCustomGroupToServer(taskID As String, serverCustomGroupID As Long, groupName As String, isDelete As Boolean, userIDs As String, userNames As String, chatRoomKeys As String)
        Throw New NotImplementedException("Custom groups are not exchanged with the server yet.")
    End Sub

    Public Shared Sub AddCustomGroupUsersToServer(taskID As String, groupID As Long, userExists As Boolean, userIDs As String, userNames As String, chatRoomKeys As String)
        Throw New NotImplementedException("Custom groups are not exchanged with the server yet.")
    End Sub
End Class

''' <summary>Logs downloaded from the server (history download) and the escaping of server data fields.</summary>
Public NotInheritable Class DownloadLogsHelper
    ''' <summary>Reverses the escaping of the record (^ as &gt;K&gt;) and field (| as &gt;P&gt;) separators.</summary>
    Public Shared Function ReadReplaceData(value As String) As String
        If value Is Nothing Then Return String.Empty
        Return value.Replace(">K>", "^").Replace(">P>", "|")
    End Function

    Public Shared Sub ShowDownloadLogsForm()
        Dim f As New DownloadLogs()
        f.Show()
        f.BringToFront()
    End Sub

    Public Shared Sub ProcessDownloadLogs(filePath As String)
        Throw New NotImplementedException("Importing downloaded history is not available yet.")
    End Sub
End Class

''' <summary>Small pop-ups "X logged in/off" at the bottom right of the screen, shown for a few seconds.</summary>
Public NotInheritable Class StatusNotificationHelper
    Private Const SHOW_SECONDS As Integer = 5
    Private Shared ReadOnly _open As New List(Of Form)

    Public Shared Sub ShowStatusNotification(userID As Long, message As String)
        If Not SHOW_STATUS_POPUP OrElse String.IsNullOrEmpty(message) Then Exit Sub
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
        Throw New NotImplementedException("Loading pending acknowledgements from the log database is not available yet.")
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
        Throw New NotImplementedException("Saving offline files to the log database is not available yet.")
    End Sub

    Public Shared Sub SaveFileLog(createdTime As Date, userID As Long, msgType As String, toName As String, fromName As String, fileName As String,
                                  fullPath As String, fileLength As Long, message As String, saveHash As String, msgState As String,
                                  imageWidth As Long, imageHeight As Long, isUnread As Boolean, refID As String, fileDescription As String)
        Throw New NotImplementedException("Saving offline files to the log database is not available yet.")
    End Sub
End Class

Public NotInheritable Class ActivityLogHelper
    Public Shared Sub RequestActivityLog(activityLog As Object)
        Throw New NotImplementedException("Activity log sync is not available yet.")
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
