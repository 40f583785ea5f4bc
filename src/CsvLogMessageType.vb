''' <summary>
''' Defines the short type codes written to the CSV chat log, one per entry kind (send, receive,
''' offline, acknowledgement, star, activity, update, mail-read), each kept as a string constant.
''' </summary>
Class CsvLogMessageType
    Public Const Send As String = "S"
    Public Const Receive As String = "R"
    Public Const Offline As String = "O"
    Public Const Acknowledgement As String = "A"
    Public Const GroupChatAcknowledgement As String = "GA"
    Public Const StarredMessage As String = "StarredMessages"
    Public Const Star As String = "SR"
    Public Const ActivityLog As String = "X"
    Public Const UpdatePlugin As String = "UP"
    Public Const UpdateClient As String = "UC"
    Public Const MailRead As String = "MR" ' lưu trạng thái đã đọc Mail.
End Class
