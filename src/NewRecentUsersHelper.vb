' Keeps a shared list of recent conversation entries, each with a key and OTR and group-chat
' flags, and notifies plugins when an entry is added or removed. Keys pass through
' ConvertToRecentKey before they are stored or compared. Each method catches all exceptions and
' ignores them, so functions then return False, Nothing or 0.
Imports OM
Imports OM.Common
Imports OM.Plugin
Imports OM.User

Public Class NewRecentUsersHelper
    Private Shared _recentUsers As New List(Of NewRecentUserDetail)

    Public Shared Sub AddRecentUser(key As String, Optional isOTR As Boolean = False, Optional isGroupchat As Boolean = False)
        Try
            If key Is Nothing OrElse String.IsNullOrEmpty(key) Then Exit Sub

            key = ConvertToRecentKey(key)
            ' For an existing entry only IsOTR can change, and only from True to the passed value.
            ' An entry can leave OTR mode here but never enter it. IsGroupchat is kept, and no
            ' plugin event is raised.
            If CheckRecentUserExists(key) Then
                Dim row As NewRecentUserDetail = GetRecentUser(key)
                If row IsNot Nothing AndAlso row.IsOTR Then
                    row.IsOTR = isOTR
                End If
                Exit Sub
            End If

            _recentUsers.Add(New NewRecentUserDetail With {.Key = key, .IsOTR = isOTR, .IsGroupchat = isGroupchat})
            ' Plugins are told only about new entries.
            PluginEventHandlers.RaiseAddRecentUser(key, isGroupchat)
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub RemoveRecentUser(key As String)
        Try
            If key Is Nothing OrElse String.IsNullOrEmpty(key) Then Exit Sub

            key = ConvertToRecentKey(key)
            Dim row = GetRecentUser(key)
            If row IsNot Nothing Then
                _recentUsers.Remove(row)
                ' The event carries the stored IsGroupchat flag, not a caller value.
                PluginEventHandlers.RaiseRemoveRecentUser(key, row.IsGroupchat)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub RemoveAll()
        Try
            _recentUsers.Clear()
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub RemoveOTRUsers()
        Try
            _recentUsers.RemoveAll(Function(u) u.IsOTR = True)
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Function GetRecentUsersByOTR() As List(Of NewRecentUserDetail)
        Try
            Return _recentUsers.Where(Function(u) u.IsOTR = True).ToList
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' The key is compared as given, so callers must pass a key already converted by
    ''' ConvertToRecentKey.
    ''' </summary>
    Private Shared Function GetRecentUser(key As String) As NewRecentUserDetail
        Try
            Return _recentUsers.Where(Function(u) u.Key = key).FirstOrDefault
        Catch ex As Exception

        End Try
    End Function

    Public Shared Function CheckRecentUserExists(key As String) As Boolean
        Try
            key = ConvertToRecentKey(key)
            Return _recentUsers.Where(Function(u) u.Key = key).Count > 0
        Catch ex As Exception

        End Try
    End Function

    Public Shared Function CheckRecentUserExistsByOTR() As Boolean
        Try
            Return _recentUsers.Where(Function(u) u.IsOTR = True).Count > 0
        Catch ex As Exception

        End Try
    End Function

    Public Shared Function GetRecentUsersCount() As Int16
        Try
            Return _recentUsers.Count
        Catch ex As Exception

        End Try
    End Function

    Public Shared Function GetRecentUserKeys() As String()
        Try
            Return _recentUsers.Select(Function(u) u.Key).ToArray
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Keys containing "conference" or "/Announce" are kept unchanged, and all others are replaced
    ''' by the result of UserID. If key is Nothing, Contains throws and Nothing is returned.
    ''' </summary>
    Public Shared Function ConvertToRecentKey(key As String) As String
        Try
            If key.Contains("conference") = False AndAlso key.Contains("/Announce") = False Then
                key = UserID(key)
            End If
        Catch ex As Exception

        End Try

        Return key
    End Function
End Class
