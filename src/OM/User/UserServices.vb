' OM.User: access to the users and groups of the list, and the user events (status, sign-in/off).
Namespace Global.OM.User
    ''' <summary>
    ''' Shared events: any handler added here hears them for every user, and handlers run on the
    ''' thread that calls the RaiseEvent_ method.
    ''' </summary>
    Public NotInheritable Class UserServices
        Public Shared Event OnSignIn()
        Public Shared Event OnSignOff(ByVal u As UserInfo)
        Public Shared Event OnStatusChange(ByVal u As UserInfo)
        Public Shared Event OnNetworkIDChange(ByVal u As UserInfo)

        ''' <summary>The signed-in user, or Nothing before the client has signed in.</summary>
        Public Shared Function GetCurrentUser() As UserInfo
            ' Gives Nothing before sign-in, and also when the signed-in user's id is not in
            ' UserCollection.
            Dim xClient = Global.TortaTro.ExClient.Client()
            If xClient Is Nothing Then Return Nothing
            Return UserCollection.GetUser(xClient.UserId)
        End Function

        Public Shared Function GetUser(ByVal userId As Long) As UserInfo
            Return UserCollection.GetUser(userId)
        End Function

        Public Shared Function GetUserList() As List(Of UserInfo)
            ' Each call builds a new list from a snapshot, so changing it does not change the
            ' collection.
            Return UserCollection.GetUsers().ToList()
        End Function

        Public Shared Function GetGroupList() As List(Of GroupInfo)
            Return GroupCollection.GetGroups().ToList()
        End Function

        Public Shared Sub RaiseEvent_OnSignIn()
            RaiseEvent OnSignIn()
        End Sub

        Public Shared Sub RaiseEvent_OnSignOff(ByVal u As UserInfo)
            RaiseEvent OnSignOff(u)
        End Sub

        Public Shared Sub RaiseEvent_OnStatusChange(ByVal u As UserInfo)
            RaiseEvent OnStatusChange(u)
        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly raises it, for example the UserInfo.NetworkID
        ''' setter.
        ''' </summary>
        Friend Shared Sub RaiseEvent_OnNetworkIDChange(ByVal u As UserInfo)
            RaiseEvent OnNetworkIDChange(u)
        End Sub
    End Class
End Namespace
