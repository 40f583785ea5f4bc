' Holds a shared, key-indexed registry of BrowserChat objects in a SafeDictionary. Init must run
' before Add stores anything. After Dispose the registry is Nothing: Add then does nothing, and
' the guarded getters return Nothing or zero. Key lookups go through CheckChatExists, which
' returns False when it fails.
Imports OM.Common
Imports OM.Packet
Imports OM.Client

Public Class BrowserChatCollection

    Protected Shared _browserChats As SafeDictionary(Of String, BrowserChat)

    Public Shared Sub Init()
        If _browserChats IsNot Nothing Then
            _browserChats.Clear()
            _browserChats = Nothing
        End If
        _browserChats = New SafeDictionary(Of String, BrowserChat)
    End Sub

    Public Shared Sub Add(ByVal key As String, ByVal chat As BrowserChat)
        Try
            If _browserChats Is Nothing Then Return
            ' An entry already stored under the same key is replaced, not merged, and every stored
            ' chat gets ChatFormat set to True.
            If _browserChats.ContainsKey(key) Then _browserChats.Remove(key)
            chat.ExtendsArgs.ChatFormat = True
            _browserChats.Add(key, chat)
        Catch ex As Exception
            LogData("BrowserChatCollection-Add-" + key, ex)
        End Try
    End Sub

    Public Shared Sub Remove(ByVal key As String)
        _browserChats.Remove(key)
    End Sub

    Public Shared Function CheckChatExists(ByVal key As String) As Boolean
        Try
            Return _browserChats.ContainsKey(key)
        Catch ex As Exception

        End Try
    End Function

    Public Shared Function GetChat(ByVal key As String) As BrowserChat
        Dim chat As BrowserChat = Nothing
        Try
            If CheckChatExists(key) Then
                chat = _browserChats(key)
            End If
        Catch ex As Exception

        End Try
        Return chat
    End Function

    Public Shared Function GetExtendsChatArg(ByVal jKey As Jid) As ExtendsChatArgs
        ' Jid lookups use the bare form of the Jid as the key.
        Return GetExtendsChatArg(jKey.Bare)
    End Function

    Public Shared Function GetExtendsChatArg(ByVal key As String) As ExtendsChatArgs
        Dim xArg As ExtendsChatArgs = Nothing
        Try
            If CheckChatExists(key) Then
                xArg = _browserChats(key).ExtendsArgs
            End If
        Catch ex As Exception

        End Try
        Return xArg
    End Function

    Public Shared Function GetNextChat() As BrowserChat
        Dim chat As BrowserChat = Nothing
        Try
            ' Takes the first element of the GetChats array. If the registry is empty or Nothing,
            ' indexing throws, the exception is swallowed, and the function returns Nothing.
            chat = GetChats()(0)
        Catch ex As Exception

        End Try
        Return chat
    End Function

    Public Shared Function GetChats() As BrowserChat()
        If _browserChats Is Nothing Then Return Nothing
        ' The array is built from Copy, not from the live dictionary.
        Return _browserChats.Copy().ToArray()
    End Function

    Public Shared Function GetChatKesys() As String()
        If _browserChats Is Nothing Then Return Nothing
        Return _browserChats.Keys.ToArray()
    End Function

    Public Shared Function GetChatsCount() As Integer
        If _browserChats Is Nothing Then Return 0
        Return _browserChats.Count()
    End Function

    Public Shared Sub ClearAll()
        If _browserChats IsNot Nothing Then
            _browserChats.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Unlike ClearAll, this leaves the registry Nothing, so Init must run again before the
    ''' registry is reused.
    ''' </summary>
    Public Shared Sub Dispose()
        If _browserChats IsNot Nothing Then
            _browserChats.Clear()
        End If
        _browserChats = Nothing
    End Sub
End Class
