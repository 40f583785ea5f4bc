' Receives a history (logs) file sent by the server and imports it; the import is a later piece of work.
Public Class DownloadLogsFileWorker
    Public Sub New(transfer As OM.File.FileTransfer)
        Throw New NotImplementedException("Downloading history from the server is not available yet.")
    End Sub
End Class
