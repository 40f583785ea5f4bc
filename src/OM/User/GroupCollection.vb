' OM.User: the groups (departments and list sections) of the user list with their row counts.
Namespace Global.OM.User
    Public Class GroupInfo
        Public Property Groupname As String
        Public Property UsersListCount As Integer
        Public Property OfflineUsersListCount As Integer
    End Class

    ''' <summary>Group with the number of users that belong to it.</summary>
    Public Class UserGroup
        Inherits GroupInfo

        Public Property UsersCount As Integer
    End Class

    Public NotInheritable Class GroupCollection
        Private Shared ReadOnly _groups As New Dictionary(Of String, UserGroup)
        Private Shared ReadOnly _lock As New Object

        Public Shared Sub Init()
            SyncLock _lock
                _groups.Clear()
                ' The "Chat Rooms" group is always there: with a count of 0 until the list draws a room.
                _groups(ConstGroupChatRooms) = New UserGroup With {.Groupname = ConstGroupChatRooms}
            End SyncLock
        End Sub

        Public Shared Sub Dispose()
            Init()
        End Sub

        ''' <summary>Adds the group, or replaces the one stored under the same name.</summary>
        Public Shared Sub Add(ByVal groupName As String, ByVal group As UserGroup)
            If groupName Is Nothing Then Return
            SyncLock _lock
                _groups(groupName) = group
            End SyncLock
        End Sub

        Public Shared Function GetGroup(ByVal groupName As String) As UserGroup
            If groupName Is Nothing Then Return Nothing
            SyncLock _lock
                Dim g As UserGroup = Nothing
                _groups.TryGetValue(groupName, g)
                Return g
            End SyncLock
        End Function

        Public Shared Function CheckGroupExists(ByVal groupName As String) As Boolean
            If groupName Is Nothing Then Return False
            SyncLock _lock
                Return _groups.ContainsKey(groupName)
            End SyncLock
        End Function

        Public Shared Function GetGroups() As GroupInfo()
            SyncLock _lock
                Return _groups.Values.ToArray()
            End SyncLock
        End Function

        ''' <summary>The departments: groups that users of the list belong to, without the list sections.</summary>
        Public Shared Function GetUserGroupsOnly() As UserGroup()
            Dim names As New HashSet(Of String)(From u In UserCollection.GetUsers() Where u.Groupname IsNot Nothing Select u.Groupname)
            SyncLock _lock
                Return _groups.Values.Where(Function(g) names.Contains(g.Groupname)).ToArray()
            End SyncLock
        End Function
    End Class
End Namespace
