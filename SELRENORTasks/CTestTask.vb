''' <summary>
''' The task of CRequestBuilder.CreateTestRequest (no parameters): answers the request's ID and its
''' agency's name, so that a client sees a request go through the service.
''' </summary>
Public Class CTestTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        clsRequest.Results.AddLong(clsRequest.ID)
        clsRequest.Results.AddString(clsAgency.AgencyName)
        clsNotify.UpdateStatus("Test request " & clsRequest.ID & " of agency " & clsAgency.AgencyName & " done")
    End Sub

End Class

''' <summary>
''' The task of CRequestBuilder.CreateTestPriorityHighRequest: the test task, queued to try the order
''' of priorities.
''' </summary>
Public Class CTestPriorityHighTask
    Inherits CTestTask
End Class

''' <summary>
''' The task of CRequestBuilder.CreateTestPriorityLowRequest: the test task, queued to try the order
''' of priorities.
''' </summary>
Public Class CTestPriorityLowTask
    Inherits CTestTask
End Class
