' In-memory state of open chats: unread and unacknowledged messages (per chat, per log table), queued read marks,
' chats counted in the title bar, sealed (private) chats, users whose vCard was asked for.
Imports OM.Common

''' <summary>A message of an unread/unacknowledged list.</summary>
Public Class UnreadUserMessage
    Public Property MessageID As String
    Public Property IsOTR As Boolean
End Class

''' <summary>The messages of one chat in one log table.</summary>
Public Class UnreadUserTable
    Public Property TableKey As String
    Public ReadOnly Property MessageList As New List(Of UnreadUserMessage)
End Class

Public Class AckUnreadUserTable
    Inherits UnreadUserTable
End Class

''' <summary>Per chat key: its tables in the order they were first used.</summary>
Public Class UnreadUser(Of TTable As {UnreadUserTable, New})
    Private ReadOnly _tables As New List(Of TTable)
    Public Property Key As String

    Public Function GetTableCount() As Integer
        SyncLock _tables
            Return _tables.Count
        End SyncLock
    End Function

    Public Function GetTables() As TTable()
        SyncLock _tables
            Return _tables.ToArray()
        End SyncLock
    End Function

    Friend Sub AddMessage(tableKey As String, messageID As String, isOTR As Boolean)
        SyncLock _tables
            Dim t As TTable = _tables.FirstOrDefault(Function(x) x.TableKey = tableKey)
            If t Is Nothing Then
                t = New TTable With {.TableKey = tableKey}
                _tables.Add(t)
            End If
            If Not t.MessageList.Any(Function(m) m.MessageID = messageID) Then t.MessageList.Add(New UnreadUserMessage With {.MessageID = messageID, .IsOTR = isOTR})
        End SyncLock
    End Sub

    Friend Function ContainsMessage(messageID As String) As Boolean
        SyncLock _tables
            Return _tables.Any(Function(t) t.MessageList.Any(Function(m) m.MessageID = messageID))
        End SyncLock
    End Function

    ''' <summary>Removes the message (from the given table, or any table); drops tables left empty.</summary>
    Friend Sub RemoveMessage(messageID As String, Optional tableKey As String = Nothing)
        SyncLock _tables
            For Each t In _tables.Where(Function(x) tableKey Is Nothing OrElse x.TableKey = tableKey)
                t.MessageList.RemoveAll(Function(m) m.MessageID = messageID)
            Next
            _tables.RemoveAll(Function(t) t.MessageList.Count = 0)
        End SyncLock
    End Sub
End Class

Public Class UnreadUser
    Inherits UnreadUser(Of UnreadUserTable)
End Class

Public Class AckUnreadUser
    Inherits UnreadUser(Of AckUnreadUserTable)
End Class

''' <summary>Chat keys with their messages per log table; each collection below keeps its own.</summary>
Public Class UnreadCollection(Of TUser As {UnreadUser(Of TTable), New}, TTable As {UnreadUserTable, New})
    Protected Shared ReadOnly _users As New Dictionary(Of String, TUser)

    Protected Shared Sub AddMessage(key As String, tableName As String, messageID As String, isOTR As Boolean)
        SyncLock _users
            Dim u As TUser = Nothing
            If Not _users.TryGetValue(key, u) Then
                u = New TUser With {.Key = key}
                _users(key) = u
            End If
            u.AddMessage(tableName, messageID, isOTR)
        End SyncLock
    End Sub

    Public Shared Function CheckUserExists(key As String) As Boolean
        SyncLock _users
            Return key IsNot Nothing AndAlso _users.ContainsKey(key)
        End SyncLock
    End Function

    Public Shared Function GetUser(key As String) As TUser
        SyncLock _users
            Dim u As TUser = Nothing
            If key IsNot Nothing Then _users.TryGetValue(key, u)
            Return u
        End SyncLock
    End Function

    Public Shared Sub Remove(key As String)
        SyncLock _users
            If key IsNot Nothing Then _users.Remove(key)
        End SyncLock
    End Sub

    Public Shared Sub Clear()
        SyncLock _users
            _users.Clear()
        End SyncLock
    End Sub
End Class

''' <summary>Messages shown in a chat but not yet reported as displayed, per chat key.</summary>
Public NotInheritable Class UnreadMessageCollection
    Inherits UnreadCollection(Of UnreadUser, UnreadUserTable)

    Public Shared Sub Add(key As String, messageID As String, messageDate As Date, isOTR As Boolean)
        AddMessage(key, Modcommon.OMLOGDB.CTableName(messageDate), messageID, isOTR)
    End Sub

    Public Shared Function GetUserCount() As Integer
        SyncLock _users
            Return _users.Count
        End SyncLock
    End Function
End Class

''' <summary>Messages that ask for an acknowledgement not given yet, per chat key.</summary>
Public NotInheritable Class AckUnreadMessageCollection
    Inherits UnreadCollection(Of AckUnreadUser, AckUnreadUserTable)

    ''' <summary>Starts the session with no pending acknowledgements.</summary>
    Public Shared Sub Init()
        Clear()
    End Sub

    Public Shared Sub Add(key As String, messageID As String, tableName As String, isOTR As Boolean)
        AddMessage(key, tableName, messageID, isOTR)
    End Sub

    Public Shared Function CheckMessageExists(key As String, messageID As String) As Boolean
        Dim u As AckUnreadUser = GetUser(key)
        Return u IsNot Nothing AndAlso u.ContainsMessage(messageID)
    End Function

    ''' <summary>True when any chat waits for the acknowledgement of this message.</summary>
    Public Shared Function CheckMessageExists(messageID As String) As Boolean
        SyncLock _users
            Return _users.Values.Any(Function(u) u.ContainsMessage(messageID))
        End SyncLock
    End Function

    ''' <summary>Removes one message; the chat key goes when it has no message left.</summary>
    Public Shared Sub RemoveMessage(key As String, messageID As String, tableName As String)
        SyncLock _users
            Dim u As AckUnreadUser = Nothing
            If key Is Nothing OrElse Not _users.TryGetValue(key, u) Then Exit Sub
            u.RemoveMessage(messageID, tableName)
            If u.GetTableCount() = 0 Then _users.Remove(key)
        End SyncLock
    End Sub
End Class

''' <summary>Message ids per chat whose read mark still has to be shown when the chat page is ready.</summary>
Public NotInheritable Class OrangeMessageCollection
    Private Shared ReadOnly _messages As New Dictionary(Of String, List(Of String))

    Public Shared Function GetOrangeMessages(key As String) As List(Of String)
        SyncLock _messages
            Dim list As List(Of String) = Nothing
            If key IsNot Nothing AndAlso _messages.TryGetValue(key, list) Then Return New List(Of String)(list)
            Return Nothing
        End SyncLock
    End Function

    Public Shared Sub Remove(key As String, ids As IEnumerable(Of String))
        SyncLock _messages
            Dim list As List(Of String) = Nothing
            If key Is Nothing OrElse Not _messages.TryGetValue(key, list) Then Exit Sub
            list.RemoveAll(Function(id) ids.Contains(id))
            If list.Count = 0 Then _messages.Remove(key)
        End SyncLock
    End Sub

    Public Shared Sub RemoveUser(key As String)
        SyncLock _messages
            If key IsNot Nothing Then _messages.Remove(key)
        End SyncLock
    End Sub
End Class

''' <summary>Chat keys with new messages counted in the main window's title.</summary>
Public NotInheritable Class TitlebarChatCount
    Private Shared ReadOnly _keys As New NameList

    Public Shared Function CheckUserExists(key As String) As Boolean
        Return _keys.Contains(key)
    End Function

    Public Shared Sub AddUser(key As String)
        _keys.Add(key)
    End Sub

    ''' <summary>Takes the key out of the count (its messages have been seen).</summary>
    Public Shared Sub ReplaceUser(key As String)
        _keys.Remove(key)
    End Sub

    Public Shared Function GetCount() As Integer
        Return _keys.Count()
    End Function

    Public Shared Sub ClearUsers()
        _keys.Clear()
    End Sub
End Class

''' <summary>A user in a sealed (private, off-the-record) chat, and whether this side started it.</summary>
Public Class OTRUser
    Public Property UserID As Long
    Public Property IsStarter As Boolean
End Class

Public NotInheritable Class SealHelper
    Private Shared ReadOnly _users As New Dictionary(Of Long, OTRUser)

    Public Shared Sub AddUser(userID As Long, isStarter As Boolean)
        SyncLock _users
            _users(userID) = New OTRUser With {.UserID = userID, .IsStarter = isStarter}
        End SyncLock
    End Sub

    Public Shared Sub RemoveUser(userID As Long)
        SyncLock _users
            _users.Remove(userID)
        End SyncLock
    End Sub

    Public Shared Function CheckUser(userID As Long) As Boolean
        SyncLock _users
            Return _users.ContainsKey(userID)
        End SyncLock
    End Function

    ''' <summary>True when the sealed chat with the user was started by this side.</summary>
    Public Shared Function IsOTRUser(userID As Long) As Boolean
        SyncLock _users
            Dim u As OTRUser = Nothing
            Return _users.TryGetValue(userID, u) AndAlso u.IsStarter
        End SyncLock
    End Function

    Public Shared Function UsersCount() As Integer
        SyncLock _users
            Return _users.Count
        End SyncLock
    End Function

    Public Shared Function GetUsers() As OTRUser()
        SyncLock _users
            Return _users.Values.ToArray()
        End SyncLock
    End Function

    Public Shared Sub ClearUsers()
        SyncLock _users
            _users.Clear()
        End SyncLock
    End Sub
End Class

''' <summary>Users whose profile card was already requested in this session.</summary>
Public NotInheritable Class VCardUsersHelper
    Private Shared ReadOnly _users As New HashSet(Of Long)

    Public Shared Function CheckUserExists(userID As Long) As Boolean
        SyncLock _users
            Return _users.Contains(userID)
        End SyncLock
    End Function

    Public Shared Sub AddUser(userID As Long)
        SyncLock _users
            _users.Add(userID)
        End SyncLock
    End Sub

    Public Shared Sub ClearUsers()
        SyncLock _users
            _users.Clear()
        End SyncLock
    End Sub
End Class
