' OM.User: the entries of the Recent list (users and chat rooms) with their last-message state.
Namespace Global.OM.User
    ''' <summary>
    ''' A property bag for one row of the Recent list; all logic around it lives in RecentCollection
    ''' and its callers.
    ''' </summary>
    Public Class RecentInfo
        Public Property ChatRoomID As Long
        Public Property ChatRoomName As String
        Public Property chatroomUserscount As String
        Public Property LeaveChatroom As Boolean
        Public Property notification As Boolean
        Public Property role As String
        Public Property cellImg As Image
        Public Property FromName As String
        Public Property lastmsg As String
        Public Property incoming As Boolean
        Public Property NewMessage As Boolean
        Public Property Recentcount As Boolean
        Public Property MessageUpdatedDate As DateTime
        Public Property IsUnread As Boolean
        Public Property IsDelivered As Boolean
        Public Property IsServerDelivered As Boolean
        Public Property IsEdit As Boolean
        Public Property IsAcknowledgement As Boolean
        Public Property istop As Boolean
    End Class

    ''' <summary>
    ''' Shared store of Recent entries keyed by string; every read and write takes _lock, so it can
    ''' be used from several threads.
    ''' </summary>
    Public NotInheritable Class RecentCollection
        Private Shared ReadOnly _recents As New Dictionary(Of String, RecentInfo)
        Private Shared ReadOnly _lock As New Object

        Public Shared Sub Init()
            SyncLock _lock
                _recents.Clear()
            End SyncLock
        End Sub

        ''' <summary>Adds the entry, or replaces the one stored under the same key.</summary>
        Public Shared Sub Add(ByVal key As String, ByVal info As RecentInfo)
            ' A Nothing key is ignored, because a Dictionary throws on a null key.
            If key Is Nothing Then Return
            SyncLock _lock
                _recents(key) = info
            End SyncLock
        End Sub

        Public Shared Sub Remove(ByVal key As String)
            If key Is Nothing Then Return
            SyncLock _lock
                ' Removing a key that is not stored does nothing.
                _recents.Remove(key)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns Nothing for a Nothing or unknown key; otherwise it returns the stored object
        ''' itself, so changes to it are seen by every caller.
        ''' </summary>
        Public Shared Function GetRecent(ByVal key As String) As RecentInfo
            If key Is Nothing Then Return Nothing
            SyncLock _lock
                Dim r As RecentInfo = Nothing
                _recents.TryGetValue(key, r)
                Return r
            End SyncLock
        End Function

        Public Shared Function GetRecentCount() As Integer
            SyncLock _lock
                Return _recents.Count
            End SyncLock
        End Function

        ''' <summary>Moves the entry of oldKey to newKey (a user whose JID changed server).</summary>
        Public Shared Sub ChangeKey(ByVal oldKey As String, ByVal newKey As String)
            ' Keys that are the same, or either one Nothing, leave the store unchanged.
            If oldKey Is Nothing OrElse newKey Is Nothing OrElse oldKey = newKey Then Return
            SyncLock _lock
                Dim r As RecentInfo = Nothing
                ' An absent oldKey also makes this a no-op; the Return inside SyncLock still
                ' releases the lock.
                If Not _recents.TryGetValue(oldKey, r) Then Return
                _recents.Remove(oldKey)
                ' Any entry already under newKey is overwritten; for example, moving "a" onto an
                ' existing "b" leaves one entry under "b", holding a's data.
                _recents(newKey) = r
            End SyncLock
        End Sub
    End Class
End Namespace
