''' <summary>
''' The task of CRequestBuilder.CreateSavePolicyRequest, which 008 CPolicy's BeginSavePolicy queues:
''' the policy engine's CPolicy.SavePolicy saves the XSet with its header as the save flags say,
''' telling its steps as the status. Answers the recordsets of the save as it returns them (its
''' result; then, when saved, the header read back and the compare there is).
''' </summary>
Public Class CSavePolicyTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        With clsRequest.Parameters
            Dim bytaXSet() As Byte = .GetByteArray()
            Dim rsPolicyHeader As ADODB.Recordset = CType(.GetRecordSet(), ADODB.Recordset)
            Dim eSaveFlags As enumSavePolicyFlags = CType(.GetLong(), enumSavePolicyFlags)

            clsRequest.Results.AddRsCollection(New PhxPolenv.CPolicy(clsAgency, clsRequest.EmployeeId) _
                .SavePolicy(bytaXSet, rsPolicyHeader, eSaveFlags, clsNotify))
        End With
    End Sub

End Class
