Class UserStatusHistoryMaster
    Public NetworkID As Int16
    ''' <summary>
    ''' Created per instance, so the list starts empty, never Nothing.
    ''' </summary>
    Public StatusHistoryDetails As New List(Of UserStatusHitoryDetails)
End Class
Class UserStatusHitoryDetails
    Public SDate As String
    Public STime As String
    Public Status As String
End Class
