' Follows the transfer of a history (logs) file sent by the server and shows its progress in the Download History window.
Public Class DownloadLogsFileWorker
    Private Shared _current As OM.File.FileTransfer
    Private WithEvents _transfer As OM.File.FileTransfer

    Public Sub New(transfer As OM.File.FileTransfer)
        _transfer = transfer
        _current = transfer
        DownloadLogsHelper.OpenForm()?.ChangeProgressTitle(DownloadLogStatusEnum.StartLogDownload)
    End Sub

    ''' <summary>Stops the history file being received, if any.</summary>
    Public Shared Sub Cancel()
        Dim t As OM.File.FileTransfer = _current
        _current = Nothing
        If t IsNot Nothing Then t.CancelReceivingFile()
    End Sub

    Private Sub OnFileProgress(progress As Short) Handles _transfer.FileProgress
        DownloadLogsHelper.OpenForm()?.UpdateProgressBar(progress)
    End Sub

    Private Sub OnFileCompleted() Handles _transfer.FileCompleted
        If _current Is _transfer Then _current = Nothing
        If Not _transfer.Cancelled AndAlso Not _transfer.Failed AndAlso Not _transfer.TimeOut Then DownloadLogsHelper.OpenForm()?.DownloadFileCompleted()
    End Sub
End Class
