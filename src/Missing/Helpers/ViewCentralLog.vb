' The central log (history kept on the server) shown in the log viewer; fetching and reading it is a later piece of work.
Public Class ViewCentralLog
    ''' <summary>Folder of the central log files (one folder per user, one CSV per month); removed at sign-out.</summary>
    Public Shared ReadOnly Property CentralRootPath As String
        Get
            Return IO.Path.Combine(TEMP_PATH, "CentralLog")
        End Get
    End Property

    Public Sub New(viewLog As frmViewLog, startDate As Date, endDate As Date, userID As Integer, isInsertMessage As Boolean, chatRoomKey As String,
                   isAppendMessage As Boolean, isUnlimitSearch As Boolean, monthCount As Short, firstMessageID As String, isAllLog As Boolean)
        Throw New NotImplementedException("The central log is not available yet.")
    End Sub

    Public Shared Function ConvertFileToList(filePath As String, currentUserName As String, isSearch As Boolean, startDate As Date, endDate As Date) As List(Of OM.OMDB.DTO.UserViewLog)
        Throw New NotImplementedException("The central log is not available yet.")
    End Function
End Class
