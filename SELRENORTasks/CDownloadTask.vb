''' <summary>
''' The task of CRequestBuilder.CreateDownloadRequest, which CAutomaticImporter's StartProcess
''' queues: CDownloadManager downloads the agency's files, from the FTP server of each company that
''' has one and from IVANS, into the Working folder of each company's folder under the agency's
''' Download folder, under a download activity of the communication history (where it records the
''' failures; the activity ends as the download did). Answers the names of the files that came into
''' the Working folders, separated by ";", which CAutomaticImporter's GetDownloadList hands on; a
''' download that failed whole is an error. The files in the Working folders are then imported by the
''' task of CreateProcessDownloadFilesRequest, queued here with the download activity.
''' </summary>
Public Class CDownloadTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        Dim sDownload As String = clsAgency.ResolvePath("Download")
        Dim clsBefore As New HashSet(Of String)(WorkingFiles(sDownload), StringComparer.OrdinalIgnoreCase)
        Dim iActivityID As Integer = clsAgency.Activities.InsertActivity(0, CActivities.enumActivityTypes.eActivityDownload, Date.Now, Date.Now, _
            clsRequest.EmployeeId, CActivities.enumActivityStatus.eActivityStatusStarted, "Download", _
            CActivities.enumModuleTypes.eModuleTypeDownloadCommunication, CActivities.enumApplicationTypes.eApplicationPartnerServer, 0, 0)

        Dim clsManager As New CDownloadManager
        Dim eResult As enumDownloadResult = clsManager.Download(clsAgency, Nothing, iActivityID, clsNotify)
        Dim eStatus As CActivities.enumActivityStatus = CActivities.enumActivityStatus.eActivityStatusSuccess
        If eResult = enumDownloadResult.eDownloadErrorSomeFilesFailed Then eStatus = CActivities.enumActivityStatus.eActivityStatusWarning
        If eResult = enumDownloadResult.eDownloadErrorDownloadFailure Then eStatus = CActivities.enumActivityStatus.eActivityStatusFail
        clsAgency.Activities.UpdateActivity(iActivityID, Date.Now, eStatus, clsManager.Status)
        clsAgency.ProcessManager.AddRequest(CRequestBuilder.CreateProcessDownloadFilesRequest(clsAgency.ID, clsRequest.BranchId, clsRequest.EmployeeId, iActivityID))
        If eResult = enumDownloadResult.eDownloadErrorDownloadFailure Then Throw New ApplicationException(clsManager.Status)

        clsRequest.Results.AddString(String.Join(";", WorkingFiles(sDownload).Where(Function(s) Not clsBefore.Contains(s)) _
            .Select(Function(s) Path.GetFileName(s)).ToArray()))
    End Sub

    ''' <summary>The files in the Working folder of each folder of the download folder.</summary>
    Private Shared Function WorkingFiles(ByVal sDownload As String) As List(Of String)
        Dim clsFiles As New List(Of String)
        If Directory.Exists(sDownload) Then
            For Each sFolder As String In Directory.GetDirectories(sDownload)
                If Directory.Exists(Path.Combine(sFolder, "Working")) Then clsFiles.AddRange(Directory.GetFiles(Path.Combine(sFolder, "Working")))
            Next
        End If
        Return clsFiles
    End Function

End Class
