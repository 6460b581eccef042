''' <summary>
''' The task of CRequestBuilder.CreatePrintAcordRequest, which 008 CPolicy's PrintPolicy queues (its
''' mtPrintPolicy): the policy engine's CPrintAcord.PrintPolicy prints the application forms of the
''' XSet with its header into the agency's data folder (through the print engine, each form with its
''' manifest entry) and composes them into one .xepdf file there. Answers that file's name.
''' </summary>
Public Class CPrintAcordTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        With clsRequest.Parameters
            Dim bytaXSet() As Byte = .GetByteArray()
            Dim rsPolicyHeader As ADODB.Recordset = CType(.GetRecordSet(), ADODB.Recordset)

            clsNotify.UpdateStatus("Printing the policy's forms")
            clsRequest.Results.AddString(System.Text.Encoding.ASCII.GetString(New PhxPolenv.CPrintAcord(clsAgency, clsRequest.EmployeeId) _
                .PrintPolicy(bytaXSet, rsPolicyHeader)))
        End With
    End Sub

End Class
