' Keeps an ordered list of recent contact keys without duplicates. Every key is normalized through
' NewRecentUsersHelper.ConvertToRecentKey before it is stored, compared or removed.
Imports OM
Imports OM.Common

Public Class RecentUsersHelper
    Private Shared _recentUsers As New List(Of String)

    Public Shared Sub InsertRecentUser(key As String)
        If key Is Nothing OrElse String.IsNullOrEmpty(key) Then Exit Sub

        key = NewRecentUsersHelper.ConvertToRecentKey(key)
        ' Removing first and then inserting at index 0 moves an existing key to the front: with
        ' [a, b], inserting b gives [b, a].
        RemoveRecentUser(key)
        _recentUsers.Insert(0, key)
    End Sub

    Public Shared Sub AddRecentUser(key As String)
        If key Is Nothing OrElse String.IsNullOrEmpty(key) Then Exit Sub

        key = NewRecentUsersHelper.ConvertToRecentKey(key)
        ' Appends at the end only when the key is absent, so existing keys keep their position.
        If CheckRecentUserExists(key) = False Then _recentUsers.Add(key)
    End Sub

    Public Shared Sub RemoveRecentUser(key As String)
        If key Is Nothing OrElse String.IsNullOrEmpty(key) Then Exit Sub

        key = NewRecentUsersHelper.ConvertToRecentKey(key)
        _recentUsers.Remove(key)
    End Sub

    Public Shared Sub RemoveAll()
        _recentUsers.Clear()
    End Sub

    Public Shared Function CheckRecentUserExists(key As String) As Boolean
        key = NewRecentUsersHelper.ConvertToRecentKey(key)
        Return _recentUsers.Contains(key)
    End Function

    Public Shared Function GetRecentUsers() As List(Of String)
        ' Returns the live list, not a copy, so changes made by the caller alter this shared list.
        Return _recentUsers
    End Function

    Public Shared Function GetRecentUsersCount() As Int16
        Return _recentUsers.Count
    End Function
End Class
