' OM.File: settings, shared collections and helper actions of the file transfers.
Imports System.Net.Sockets

Namespace Global.OM.File

    ' Same values as TortaTro.FileType, which some callers compare FType with.
    Public Enum FileType
        Send
        Receive
    End Enum

    ' Settings lives in a module so that files importing OM.File and OM.OMDB.DTO still get the DTO Settings by its simple name.
    Public Module Modfile
        ''' <summary>Values the file transfers need; each constructor stores its values for all transfers.</summary>
        Public Class Settings
            Friend Shared Client As OM.Client.XMPPClient
            Friend Shared LocalIPAddress As String = String.Empty
            Friend Shared FileServerPort As Integer
            Friend Shared FilePath As String = String.Empty
            Friend Shared OMPath As String = String.Empty
            Friend Shared OMLogPath As String = String.Empty
            Friend Shared TempPath As String = String.Empty
            Friend Shared ServerVersion As Version
            Friend Shared SaveFileOnServer As Boolean
            Friend Shared ChatLogSave As Boolean

            Public Sub New(client As OM.Client.XMPPClient, localIPAddress As String, fileServerPort As Integer, filePath As String, omPath As String, omLogPath As String, tempPath As String, serverVersion As Version)
                Settings.Client = client
                Settings.LocalIPAddress = localIPAddress
                Settings.FileServerPort = fileServerPort
                Settings.FilePath = filePath
                Settings.OMPath = omPath
                Settings.OMLogPath = omLogPath
                Settings.TempPath = tempPath
                Settings.ServerVersion = serverVersion
            End Sub

            Public Sub New(saveFileOnServer As Boolean, chatLogSave As Boolean)
                Settings.SaveFileOnServer = saveFileOnServer
                Settings.ChatLogSave = chatLogSave
            End Sub
        End Class
    End Module

    Public Module Util
        ' Running transfers by FileTransfer.Hash (a missing key gives Nothing). Keys gives a copy, so the program walks
        ' them while a transfer it tells ends and leaves the table.
        Public ReadOnly FileForms As Hashtable = Hashtable.Synchronized(New KeysCopyTable())

        Private Class KeysCopyTable
            Inherits Hashtable
            Public Overrides ReadOnly Property Keys As ICollection
                Get
                    Return New ArrayList(MyBase.Keys)
                End Get
            End Property
        End Class
        ' Files received while offline, by message hash: entries "path<D<chatKey<D<...".
        Public ReadOnly OfflineFileCollections As New Dictionary(Of String, List(Of String))
    End Module

    Public NotInheritable Class OfflineFileActions
        Public Shared Function CheckOfflineFileExists(hash As String) As Boolean
            SyncLock OfflineFileCollections
                Return hash IsNot Nothing AndAlso OfflineFileCollections.ContainsKey(hash)
            End SyncLock
        End Function

        Public Shared Function GetOfflineFirstFilePath(hash As String) As String
            SyncLock OfflineFileCollections
                Dim list As List(Of String) = Nothing
                If hash Is Nothing OrElse Not OfflineFileCollections.TryGetValue(hash, list) OrElse list.Count = 0 Then Return String.Empty
                Return Split(list(0), "<D<")(0)
            End SyncLock
        End Function

        Public Shared Sub RemoveOfflineFile(hash As String)
            SyncLock OfflineFileCollections
                If hash IsNot Nothing Then OfflineFileCollections.Remove(hash)
            End SyncLock
        End Sub

        Public Shared Sub RemoveOfflineFiles(hashes As String())
            For Each h In hashes
                RemoveOfflineFile(h)
            Next
        End Sub

        Public Shared Sub ClearAllOfflineFile()
            SyncLock OfflineFileCollections
                OfflineFileCollections.Clear()
            End SyncLock
        End Sub
    End Class

    Public NotInheritable Class FailedFileActions
        ' Transfers that ended failed in this session, by hash, with their file path.
        Friend Shared ReadOnly FailedFiles As New Dictionary(Of String, String)

        Public Shared Sub ClearAllFiledFiles()
            SyncLock FailedFiles
                FailedFiles.Clear()
            End SyncLock
        End Sub
    End Class

    ''' <summary>The local listener for direct (peer) transfers.</summary>
    Public NotInheritable Class FileServer
        Private Shared _listener As TcpListener

        ''' <summary>Resets for a new session. Nothing listens here: FileTransfer sends the bytes through the server's relay, not peer to peer.</summary>
        Public Shared Sub Init()
            StopListen()
        End Sub

        Public Shared Sub StopListen()
            If _listener IsNot Nothing Then
                _listener.Stop()
                _listener = Nothing
            End If
        End Sub
    End Class

End Namespace

Namespace Global.OM.File

    ''' <summary>Where a file received offline was saved, and under which names.</summary>
    Public Class MessageFileInfo
        Public Property FilePath As String
        Public Property OldFilename As String
        Public Property NewFilename As String
    End Class

    ''' <summary>Saved offline files by message id (a later entry for the same id replaces the earlier one).</summary>
    Public NotInheritable Class MessageFileCollection
        Private Shared ReadOnly _items As New Dictionary(Of String, MessageFileInfo)

        Public Shared Sub Add(messageId As String, info As MessageFileInfo)
            SyncLock _items
                _items(messageId) = info
            End SyncLock
        End Sub
    End Class

End Namespace
