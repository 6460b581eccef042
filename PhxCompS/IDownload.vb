''' <summary>
''' Contract for fetching a set of files, returning an overall result plus a status string.
''' </summary>
Public Interface IDownload
    Function GetFiles() As enumDownloadResult
    ReadOnly Property Status As String
End Interface

Public Enum enumDownloadResult
    eDownloadSuccess = 0
    eDownloadErrorSomeFilesFailed = 1
    eDownloadErrorDownloadFailure = 2
End Enum
