''' <summary>
''' The task of CRequestBuilder.CreateAccessViolationRequest (no parameters): fails as a task does
''' that reads memory it does not own, to show how the service reports a crashed worker.
''' </summary>
Public Class CAccessViolationTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        clsNotify.UpdateStatus("Reading protected memory")
        Throw New AccessViolationException()
    End Sub

End Class
