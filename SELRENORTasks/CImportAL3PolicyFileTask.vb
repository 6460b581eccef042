''' <summary>
''' The task of CRequestBuilder.CreateImportAL3PolicyFileRequest, which 008 CPolicy's
''' ImportAL3PolicyFile queues (its mtImportAl3PolicyFile): the policy engine's
''' CPolicy.LaunchImportAL3PolicyFile runs ImportAL3.exe on the file for this request, which writes
''' its progress and outcome as the request's status text (read by CPolicy's GetImportStatus). The
''' file goes to Archive\yyyyMMdd beside its folder when all was imported, else to Error\yyyyMMdd
''' there, the folders of a download's Working folder (CCompanyGroupFileInfo) and of the import's own
''' error files (CPolicyImportLogic). Answers the enumImportAL3PolicyFileResults value.
''' </summary>
Public Class CImportAL3PolicyFileTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        With clsRequest.Parameters
            Dim sFileName As String = .GetString()
            Dim iCompanyGroupProfileID As Integer = .GetLong()
            Dim iImportEmployeeID As Integer = .GetLong()
            Dim iEntityID As Integer = .GetLong()
            Dim iImportBranchID As Integer = .GetLong()
            Dim bIsDownload As Boolean = .GetBoolean()

            Dim sFolder As String = Path.GetDirectoryName(sFileName)
            Dim sDay As String = Date.Today.ToString("yyyyMMdd")
            Dim eResult As PhxPolenv.enumImportAL3PolicyFileResults = New PhxPolenv.CPolicy(clsAgency, iImportEmployeeID).LaunchImportAL3PolicyFile( _
                sFileName, iCompanyGroupProfileID, clsNotify, clsRequest.ID, 0, Path.GetFullPath(Path.Combine(sFolder, "..", "Archive", sDay)), _
                Path.GetFullPath(Path.Combine(sFolder, "..", "Error", sDay)), iEntityID, iImportBranchID, PhxPolenv.enumPolActivity.paImport, bIsDownload)

            ' The program's last status stays the request's (the worker stores this request's own at the end).
            clsNotify.UpdateStatus(clsAgency.ProcessManager.GetRequestInfoById(clsRequest.ID).StatusText)
            clsRequest.Results.AddLong(eResult)
        End With
    End Sub

End Class
