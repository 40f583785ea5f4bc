''' <summary>
''' Carries one selected message's content, sender display name, identifiers, date, and flags for
''' file, HTML, validity and forwarding.
''' </summary>
Friend Class SelectMessageArg
    Public Property Content As String
    Public Property DisplayName As String
    Public Property MessageID As String
    Public Property OrgMessageID As String
    Public Property ParentID As String
    Public Property MessageDate As String
    Public Property IsFile As Boolean
    Public Property IsHtml As Boolean
    Public Property IsValid As Boolean
    Public Property IsForward As Boolean
End Class
