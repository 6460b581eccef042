''' <summary>
''' The task of CRequestBuilder.CreateCopyPolicyRequest, which 008 CPolicy's BeginCopyPolicy queues:
''' the policy engine's CPolicy.CopyPolicy copies the policy of the parameter row into a new policy
''' (a renewal when the flag says so) with its notes and documents, telling its steps as the
''' status. Answers the new policy's header (or the save's result when it was not saved).
''' </summary>
Public Class CCopyPolicyTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        With clsRequest.Parameters
            Dim rsCopyPolicyParams As ADODB.Recordset = CType(.GetRecordSet(), ADODB.Recordset)
            Dim bPolicyRenewalFlag As Boolean = .GetBoolean()

            clsRequest.Results.AddRecordSet(New PhxPolenv.CPolicy(clsAgency, clsRequest.EmployeeId) _
                .CopyPolicy(rsCopyPolicyParams, bPolicyRenewalFlag, clsNotify))
        End With
    End Sub

End Class
