' Data objects of the framework: the client-update flag (a saved setting) and reply message JSON.
Namespace Global.OM.Common.DTO

    Public Class UpdateClientOptions
        ' "1" when the client is to check for a newer version at the next chance.
        Public Property UpdateClient As String = String.Empty
    End Class

End Namespace

Namespace Global.OM.Common

    ''' <summary>Body of a reply message: the new text and the quoted message.</summary>
    Public Class JsonMessage
        Public Property Message As String
        Public Property Reply As JsonMessageDetails
    End Class

    ''' <summary>The quoted message of a reply.</summary>
    Public Class JsonMessageDetails
        Public Property Displayname As String
        Public Property [Date] As String
        Public Property Message As String
        Public Property IsFile As String
        Public Property FileKey As String
        Public Property ParentHash As String
        Public Property ParentKey As String
        Public Property IsHtml As Boolean
        Public Property PrivateKey As String
    End Class

End Namespace
