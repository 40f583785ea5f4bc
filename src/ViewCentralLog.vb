' The central log (history kept on the server) shown in the log viewer of role A/M users: one request per month of the
' period (mt=15 clog=1 uid month=yyyyMM); the server answers each with mt=15 clog=1 uid month and the month's CSV logs of
' that user as body (see DownloadLogsHelper), which is kept as CentralRootPath\uid\yyyyMM.csv and shown.
Imports OM.Packet.protocol.client
Imports OM.OMDB.DTO

Public Class ViewCentralLog
    Private Shared ReadOnly _pending As New Dictionary(Of String, ViewCentralLog)
    Private ReadOnly _viewLog As frmViewLog
    Private ReadOnly _startDate, _endDate As Date
    Private ReadOnly _userID As Integer
    Private ReadOnly _isInsertMessage, _isAppendMessage, _isUnlimitSearch, _isAllLog As Boolean
    Private ReadOnly _chatRoomKey, _firstMessageID As String
    Private ReadOnly _monthCount As Short
    Private ReadOnly _months As New List(Of String)
    Private ReadOnly _waiting As New HashSet(Of String)

    ''' <summary>Folder of the central log files (one folder per user, one CSV per month); removed at sign-out.</summary>
    Public Shared ReadOnly Property CentralRootPath As String
        Get
            Return IO.Path.Combine(TEMP_PATH, "CentralLog")
        End Get
    End Property

    Public Sub New(viewLog As frmViewLog, startDate As Date, endDate As Date, userID As Integer, isInsertMessage As Boolean, chatRoomKey As String,
                   isAppendMessage As Boolean, isUnlimitSearch As Boolean, monthCount As Short, firstMessageID As String, isAllLog As Boolean)
        _viewLog = viewLog : _startDate = startDate : _endDate = endDate : _isInsertMessage = isInsertMessage : _chatRoomKey = chatRoomKey
        _isAppendMessage = isAppendMessage : _isUnlimitSearch = isUnlimitSearch : _monthCount = monthCount : _firstMessageID = firstMessageID : _isAllLog = isAllLog
        _userID = If(userID > 0, userID, If(Modcommon.UserID(viewLog.UserKey) > 0, CInt(Modcommon.UserID(viewLog.UserKey)), CInt(ExClient.Client.UserId)))
        Dim m As New Date(startDate.Year, startDate.Month, 1)
        While m <= endDate
            _months.Add(m.ToString("yyyyMM", Globalization.CultureInfo.InvariantCulture))
            m = m.AddMonths(1)
        End While
        SyncLock _pending
            For Each month As String In _months
                _waiting.Add(month)
                _pending(_userID & "|" & month) = Me
            Next
        End SyncLock
        For Each month As String In _months
            Dim r As New Message With {.Type = MessageType.normal, .Id = OM.Common.Func.GetUniqueAlphaNumericID(), .From = ExClient.Client.MyJid}
            r.SetAttribute("mt", 15)
            r.SetAttribute("clog", 1)
            r.SetAttribute("uid", _userID)
            r.SetAttribute("month", month)
            ExClient.Client.Send(r)
        Next
    End Sub

    ''' <summary>A month of central log from the server: kept as its file; once every month asked for is there, the log is shown.</summary>
    Public Shared Sub ProcessCentralLog(msg As Message)
        Dim key As String = msg.GetAttribute("uid") & "|" & msg.GetAttribute("month")
        Dim req As ViewCentralLog = Nothing
        Dim done As Boolean
        SyncLock _pending
            If Not _pending.TryGetValue(key, req) Then Exit Sub
            _pending.Remove(key)
            req._waiting.Remove(msg.GetAttribute("month"))
            done = req._waiting.Count = 0
        End SyncLock
        Dim path As String = FilePath(req._userID, msg.GetAttribute("month"))
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        IO.File.WriteAllText(path, If(msg.Body, ""), Text.Encoding.UTF8)
        If done Then req.Show()
    End Sub

    Private Shared Function FilePath(userID As Integer, month As String) As String
        Return IO.Path.Combine(IO.Path.Combine(CentralRootPath, CStr(userID)), month & ".csv")
    End Function

    Private Sub Show()
        Dim u As OM.User.LUser = OM.User.UserCollection.GetUser(_userID)
        Dim logs As List(Of UserViewLog) = _months.SelectMany(Function(m) ConvertFileToList(FilePath(_userID, m), If(u Is Nothing, "", u.Name), False, _startDate, _endDate)).ToList()
        If _isAllLog Then
            _viewLog.ThreadShowCentralLogforAllDaysWithoutSearchValue(logs, _userID, _monthCount, _firstMessageID, _chatRoomKey)
        ElseIf logs.Count = 0 AndAlso Not _isAppendMessage AndAlso Not _isInsertMessage Then
            _viewLog.BeginInvoke(New MethodInvoker(AddressOf _viewLog.ServerNoLogResponse))
        Else
            _viewLog.ThreadShowCentralLogforDays(logs, _startDate, _endDate, _userID, _isInsertMessage, _chatRoomKey, _isAppendMessage, _isUnlimitSearch)
        End If
    End Sub

    ''' <summary>The logs of a central log file between two dates (whole days), blank columns filled as the local log's are; the user's own side of each row is currentUserName.</summary>
    Public Shared Function ConvertFileToList(filePath As String, currentUserName As String, isSearch As Boolean, startDate As Date, endDate As Date) As List(Of UserViewLog)
        If Not IO.File.Exists(filePath) Then Return New List(Of UserViewLog)
        Dim logs As List(Of UserViewLog) = DownloadLogsHelper.ReadCsvLogs(Of UserViewLog)(IO.File.ReadAllText(filePath, Text.Encoding.UTF8))
        For Each l As UserViewLog In logs
            Modcommon.OMLOGDB.ReplaceUserLogNullValues(l)
            l.CreatedDate = CDate(l.CreatedTime)
            l.CreatedDateOnly = l.CreatedDate.Date
            If l.Type = "S" AndAlso String.IsNullOrEmpty(l.FromName) Then l.FromName = currentUserName
            If l.Type = "R" AndAlso String.IsNullOrEmpty(l.ToName) Then l.ToName = currentUserName
        Next
        Return logs.Where(Function(l) l.CreatedDate >= startDate.Date AndAlso l.CreatedDate < endDate.Date.AddDays(1)).OrderBy(Function(l) l.CreatedDate).ToList()
    End Function
End Class
