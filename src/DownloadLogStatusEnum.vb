''' <summary>
''' Steps of a log download, from None through file processing, with NoLogs as a separate outcome.
''' </summary>
Public Enum DownloadLogStatusEnum
    None
    StartLogDownload
    FinishedLogDownload
    StartProcessFile
    FinishedProcessFile
    NoLogs
End Enum
