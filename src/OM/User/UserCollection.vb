' OM.User: the users of the signed-in client's list, keyed by user id.
Namespace Global.OM.User
    ''' <summary>
    ''' Shared map from numeric user id to list user; every access takes _lock.
    ''' </summary>
    Public NotInheritable Class UserCollection
        Private Shared ReadOnly _users As New Dictionary(Of Long, LUser)
        Private Shared ReadOnly _lock As New Object

        Public Shared Sub Init()
            SyncLock _lock
                _users.Clear()
            End SyncLock
        End Sub

        Public Shared Sub Dispose()
            Init()
        End Sub

        ''' <summary>Adds the user, or replaces the one stored under the same id.</summary>
        Public Shared Sub Add(ByVal userId As Long, ByVal user As LUser)
            SyncLock _lock
                ' Any id, including 0, is accepted, and a later Add with the same id replaces the
                ' earlier user.
                _users(userId) = user
            End SyncLock
        End Sub

        Public Shared Function GetUser(ByVal userId As Long) As LUser
            SyncLock _lock
                Dim u As LUser = Nothing
                ' An unknown id gives Nothing.
                _users.TryGetValue(userId, u)
                Return u
            End SyncLock
        End Function

        ''' <summary>First user whose display name is the given name, or Nothing.</summary>
        Public Shared Function GetUserByName(ByVal name As String) As LUser
            If name Is Nothing Then Return Nothing
            SyncLock _lock
                ' The comparison is exact and case-sensitive; a user whose Name is Nothing simply
                ' does not match. When several users share a name, which one is returned depends
                ' on the dictionary's enumeration order.
                Return _users.Values.FirstOrDefault(Function(u) name.Equals(u.Name))
            End SyncLock
        End Function

        Public Shared Function GetUsers() As UserInfo()
            SyncLock _lock
                ' Returns a new array copied under the lock, so callers can enumerate it while the
                ' collection changes; each LUser element is typed as UserInfo.
                Return _users.Values.ToArray()
            End SyncLock
        End Function

        Public Shared Function GetOfflineUsers() As UserInfo()
            SyncLock _lock
                ' Only Offline and OfflineMobile count here; Disabled, Unknown and GoingOffline
                ' are not included.
                Return _users.Values.Where(Function(u) u.UserStatus = UserStatus.Offline OrElse u.UserStatus = UserStatus.OfflineMobile).ToArray()
            End SyncLock
        End Function

        Public Shared Function GetUsersCount() As Integer
            SyncLock _lock
                Return _users.Count
            End SyncLock
        End Function
    End Class
End Namespace
