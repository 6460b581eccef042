''' <summary>
''' The task of CRequestBuilder.CreateSQLExecuteRequest: its one parameter is "activity type|module
''' type|application type|description|SQL", and the SQL (which may hold "|" itself) runs against the
''' agency's database, with the description as the status. Answers the number of rows it changed.
''' </summary>
Public Class CSQLExecuteTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        Dim saParts() As String = clsRequest.Parameters.GetString().Split(New Char() {"|"c}, 5)
        clsNotify.UpdateStatus(saParts(3))
        clsRequest.Results.AddLong(clsAgency.DatabaseProxy.ExecuteNonQuery(saParts(4)))
    End Sub

End Class
