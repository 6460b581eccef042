''' <summary>
''' The task of CRequestBuilder.CreateCreateDSPRequest, which 008 CPolicy's StartCreateDSP queues
''' (its mtStartCreateDSP): the AL3 of each policy of the company group that is not deleted, as the
''' policy engine's CAL3.GetAL3 writes it for the DSP transaction (one message a policy, its groups
''' one a line), one after the other; without CRLFs the groups run on without line ends. Answers the
''' AL3 text (CPolicy's GetTaskResults).
''' </summary>
Public Class CCreateDSPTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        With clsRequest.Parameters
            Dim iGroupProfileID As Integer = .GetLong()
            Dim bInsertCRLFs As Boolean = .GetBoolean()

            Dim clsPolicyIDs As New List(Of Integer)
            Using clsReader As IDataReader = clsAgency.DatabaseProxy.ExecuteReader("SELECT PO.PolicyID FROM Policy PO " & _
                    "JOIN CompanyNAIC C ON C.CompanyNAICID = PO.CompanyNAICID JOIN CompanyGroup G ON G.CompanyGroupID = C.CompanyGroupID " & _
                    "WHERE G.ProfileID = @Group_ProfileID AND PO.DeletedInd = 0 ORDER BY PO.PolicyNo, PO.PolicyID", _
                    New String() {"@Group_ProfileID"}, New Object() {iGroupProfileID})
                While clsReader.Read()
                    clsPolicyIDs.Add(clsReader.GetInt32(0))
                End While
            End Using

            Dim clsAL3 As New PhxPolenv.CAL3(clsAgency, clsRequest.EmployeeId)
            Dim sbDSP As New System.Text.StringBuilder
            For Each iPolicyID As Integer In clsPolicyIDs
                If clsNotify.AbortRequests > 0 Then Return
                clsNotify.UpdateStatus("Writing the AL3 of policy " & iPolicyID)
                sbDSP.Append(clsAL3.GetAL3(iPolicyID, "DSP"))
            Next
            If Not bInsertCRLFs Then sbDSP.Replace(vbCrLf, "")

            clsRequest.Results.AddString(sbDSP.ToString())
            clsNotify.UpdateStatus("The DSP of company group " & iGroupProfileID & " holds " & clsPolicyIDs.Count & " policies")
        End With
    End Sub

End Class
