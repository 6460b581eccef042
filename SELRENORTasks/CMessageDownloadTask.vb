''' <summary>
''' The task of CRequestBuilder.CreateMessageDownloadRequest, which the server's task manager queues
''' for a schedule of its process (the request then carries the process's InitParameters, of no use
''' here): CMsgDownloadManager downloads the agency's message files (.msg) from the vendor's FTP
''' server into Download\Messages\Working of the agency's folder. A download that failed is an error
''' with the manager's status.
''' </summary>
Public Class CMessageDownloadTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        Dim clsManager As New CMsgDownloadManager
        clsNotify.UpdateStatus("Downloading the messages of agency " & clsAgency.AgencyName)
        If clsManager.Download(clsAgency, Nothing) <> enumDownloadResult.eDownloadSuccess Then Throw New ApplicationException(clsManager.Status)
        clsNotify.UpdateStatus(clsManager.Status)
    End Sub

End Class
