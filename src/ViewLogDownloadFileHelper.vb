' Keeps a shared list of file hashes with no duplicates, because AddFile checks CheckFileExists
' before adding. Every member except ClearAll logs and swallows its exceptions.
Imports OM.Common.Func
Public Class ViewLogDownloadFileHelper

    Private Shared _downloadFilesHash As New List(Of String)

    Public Shared Function CheckFileExists(ByVal hash As String) As Boolean
        Try
            ' If an exception is caught, the function ends without a Return and yields the default
            ' False.
            Return _downloadFilesHash.Contains(hash)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Function

    Public Shared Sub RemoveFile(ByVal hash As String)
        Try
            _downloadFilesHash.Remove(hash)
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub AddFile(ByVal hash As String)
        Try
            ' A hash already in the list is skipped, so adding it twice keeps only one entry.
            If (Not CheckFileExists(hash)) Then
                _downloadFilesHash.Add(hash)
            End If
        Catch ex As Exception
            LogData(ex)
        End Try
    End Sub

    Public Shared Sub ClearAll()
        _downloadFilesHash.Clear()
    End Sub
End Class
