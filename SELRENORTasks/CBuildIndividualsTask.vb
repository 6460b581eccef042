''' <summary>
''' The task of CRequestBuilder.CreateBuildIndividualsRequest, which 008 CPolicy's
''' StartBuildIndividuals queues (its mtStartBuildIndividuals): sPOL_PMBuildIndividuals gives the
''' clients of the company group's policies the individuals that the current version of each policy
''' names (its insured persons and drivers) and that they lack. Answers the count of individuals
''' built, as text (CPolicy's GetTaskResults).
''' </summary>
Public Class CBuildIndividualsTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        Dim iGroupProfileID As Integer = clsRequest.Parameters.GetLong()

        clsNotify.UpdateStatus("Building the individuals of company group " & iGroupProfileID)
        Dim oBuilt As Object = clsAgency.DatabaseProxy.ExecuteScalar("EXEC sPOL_PMBuildIndividuals @Group_ProfileID, @EmployeeID", _
            New String() {"@Group_ProfileID", "@EmployeeID"}, New Object() {iGroupProfileID, clsRequest.EmployeeId})
        clsRequest.Results.AddString(CStr(oBuilt))
        clsNotify.UpdateStatus(CStr(oBuilt) & " individuals of company group " & iGroupProfileID & " built")
    End Sub

End Class
