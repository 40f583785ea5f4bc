''' <summary>
''' Pairs a chat room name with a list, initially empty, of room IDs.
''' </summary>
Public Class ChatRoomDuplicateRecord
    Public ChatRoomName As String
    Public ChatRoomDuplicateList As New List(Of ChatRoomDuplicateRecordDetails)
End Class

Public Class ChatRoomDuplicateRecordDetails
    Public ChatRoomID As Long
End Class
