' Server side of the "Download History" window: asking the server for the history of the chosen period and cancelling
' that request. The server answers with a file (a zip of CSV logs, see DownloadLogsHelper), or with a message
' mt=15 dlog=1 lcnt=0 when it holds nothing.
Imports OM.Packet.protocol.client

Partial Public Class DownloadLogs

    ''' <summary>
    ''' Asks the server for the history of the last months (0 = all) of one-to-one chats, group chats and chat rooms,
    ''' or, with a date range, of the given users or chat room. The reply arrives as a file that is then imported.
    ''' </summary>
    Private Sub RequestDownloadLogs(ByVal months As Short, ByVal includeChats As Boolean, ByVal includeGroupChats As Boolean, ByVal includeChatRooms As Boolean,
                                    ByVal isRangeRequest As Boolean, ByVal userIds As String, ByVal startDate As Date, ByVal endDate As Date, ByVal chatRoomKey As String)
        Dim m As New Message With {.Type = MessageType.normal, .Id = OM.Common.Func.GetUniqueAlphaNumericID(), .From = ExClient.Client.MyJid}
        m.SetAttribute("mt", 15)
        m.SetAttribute("dlog", 1)
        m.SetAttribute("month", months)
        If includeChats Then m.SetAttribute("chat", 1)
        If includeGroupChats Then m.SetAttribute("gchat", 1)
        If includeChatRooms Then m.SetAttribute("room", 1)
        If isRangeRequest Then
            m.SetAttribute("uids", userIds)
            m.SetAttribute("sdt", StringHelper.UTCFormatDate(startDate))
            m.SetAttribute("edt", StringHelper.UTCFormatDate(endDate))
            If Not String.IsNullOrEmpty(chatRoomKey) Then m.SetAttribute("roomkey", chatRoomKey)
        End If
        OnChangeProgressTitle(DownloadLogStatusEnum.StartLogDownload)
        ExClient.Client.Send(m)
    End Sub

    ''' <summary>Tells the server to stop the running history download and drops what was received so far.</summary>
    Private Sub CancelDownloadLogs()
        Try
            DownloadLogsFileWorker.Cancel()
            Dim m As New Message With {.Type = MessageType.normal, .From = ExClient.Client.MyJid}
            m.SetAttribute("mt", 15)
            m.SetAttribute("dlog", 1)
            m.SetAttribute("cancel", 1)
            ExClient.Client.Send(m)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

End Class
