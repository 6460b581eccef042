''' <summary>
''' The task of CRequestBuilder.CreateDesktopPMRequest, which CDeskTop's Call_ProcessManager queues
''' for a desktop query: the query text runs against the agency's database. Answers its rows (a
''' recordset).
''' </summary>
Public Class CDesktopPMTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        Dim sSqlQuery As String = clsRequest.Parameters.GetString()
        clsNotify.UpdateStatus("Running the desktop query")
        clsRequest.Results.AddRecordSet(clsAgency.DatabaseProxy.OpenADORecordset(sSqlQuery, False))
        clsNotify.UpdateStatus("Desktop query done")
    End Sub

End Class
