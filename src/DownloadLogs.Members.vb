' Server side of the "Download History" window: asking the server for the history of the chosen period and
' cancelling that request. Both are part of the history download exchange, which is a later piece of work.
Partial Public Class DownloadLogs

    ''' <summary>
    ''' Asks the server for the history of the last months (0 = all) of one-to-one chats, group chats and chat rooms,
    ''' or, with a date range, of the given users or chat room. The reply arrives as a file that is then imported.
    ''' </summary>
    Private Sub RequestDownloadLogs(ByVal months As Short, ByVal includeChats As Boolean, ByVal includeGroupChats As Boolean, ByVal includeChatRooms As Boolean,
                                    ByVal isRangeRequest As Boolean, ByVal userIds As String, ByVal startDate As Date, ByVal endDate As Date, ByVal chatRoomKey As String)
        Throw New NotImplementedException("Downloading history from the server is not available yet.")
    End Sub

    ''' <summary>Tells the server to stop the running history download and drops what was received so far.</summary>
    Private Sub CancelDownloadLogs()
        Throw New NotImplementedException("Downloading history from the server is not available yet.")
    End Sub

End Class
