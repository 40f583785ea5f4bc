' Keeps a shared list of chat keys, each at most once. Adding, removing, clearing and the
' existence check log and swallow exceptions; the snapshot and the count do not.
Imports OM.Common

Public Class AutoCloseChatHelper

    Private Shared _chats As New List(Of String)

    Public Shared Function CheckChatExists(ByVal key As String) As Boolean
        Try
            ' If Contains throws, the exception is logged and the function returns False, the
            ' default for Boolean.
            Return _chats.Contains(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub RemoveChat(ByVal key As String)
        Try
            _chats.Remove(key)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddChat(ByVal key As String)
        Try
            ' Testing first keeps each key single, so one Remove call in RemoveChat takes a key
            ' out fully.
            If Not CheckChatExists(key) Then
                _chats.Add(key)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearAll()
        Try
            If _chats IsNot Nothing Then
                _chats.Clear()
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Function GetChats() As String()
        Return _chats.ToArray()
    End Function

    Public Shared Function ChatCount() As Short
        ' CShort narrows the count; above 32767 keys it throws an OverflowException, which reaches
        ' the caller.
        Return CShort(_chats.Count())
    End Function

End Class
