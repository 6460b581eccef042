''' <summary>
''' The task of CRequestBuilder.CreateProcessDownloadFilesRequest, which the download task
''' (CDownloadTask) queues at its end with its download activity: the files in the Working folder of
''' each company group of the agency's Download folder that downloads (CCompanyGroupFileInfoCollection),
''' whether downloaded or uploaded by the import wizard, are imported one after the other through the
''' policy engine's CPolicy.LaunchImportAL3PolicyFile (ImportAL3.exe, its policy activities under the
''' download activity), each archived to the group's Archive\yyyyMMdd or moved to its Error\yyyyMMdd.
''' </summary>
Public Class CProcessDownloadTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        Dim iActivityID As Integer = clsRequest.Parameters.GetLong()
        ' Nothing has been downloaded into an agency without a Download folder.
        If Not Directory.Exists(clsAgency.ResolvePath("Download")) Then Return

        Dim clsGroups As New CCompanyGroupFileInfoCollection
        clsGroups.Initialize(clsAgency)
        Dim clsPolicy As New PhxPolenv.CPolicy(clsAgency, clsRequest.EmployeeId)
        Dim iFiles As Integer = 0
        Dim iImported As Integer = 0
        For Each clsGroup As CCompanyGroupFileInfo In clsGroups.Where(Function(g) g.DownloadEnabled)
            For Each sFile As String In clsGroup.Files
                If clsNotify.AbortRequests > 0 Then Return
                clsNotify.UpdateStatus("Importing " & Path.GetFileName(sFile) & " of " & clsGroup.CompanyGroupName)
                Select Case clsPolicy.LaunchImportAL3PolicyFile(sFile, clsGroup.CompanyGroupId, clsNotify, clsRequest.ID, iActivityID, _
                        clsGroup.ArchiveFolder, clsGroup.ErrorFolder, 0, 0, PhxPolenv.enumPolActivity.paDownload, True)
                    Case PhxPolenv.enumImportAL3PolicyFileResults.ipfSuccessAllProcessed, PhxPolenv.enumImportAL3PolicyFileResults.ipfSuccessAllProcessedHasWarnings
                        iImported += 1
                End Select
                iFiles += 1
            Next
        Next
        clsNotify.UpdateStatus(iImported & " of " & iFiles & " downloaded files were imported")
    End Sub

End Class
