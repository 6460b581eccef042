''' <summary>
''' GARRATIXPolicySummary.exe, which 009 CPolicy.SavePolicy starts from the server's folder after a save
''' with the summary cache asked for: builds the summary of the policy's current version with the
''' policy engine's CPolicySummarizer (through the policy handler's GetPolicySummary, which keeps it
''' in the policy's summary rows, sPOL_SetPolicySummary) so that the next summary asked for is read
''' from there. The save does not wait for it.
'''   usage: GARRATIXPolicySummary.exe POLICYID AGENCYID BRANCHID EMPLOYEEID
''' </summary>
Module Program

    Function Main(ByVal saArgs() As String) As Integer
        Try
            Dim iPolicyID As Integer = CInt(saArgs(0))
            Dim iEmployeeID As Integer = CInt(saArgs(3))
            Dim clsAgency As CAgency = MProgram.OpenAgency(CInt(saArgs(1)))
            Dim clsPolicy As New PhxCompS.CPolicy
            clsPolicy.Initialize(clsAgency, iEmployeeID)
            clsPolicy.GetPolicySummary(iPolicyID, clsAgency, iEmployeeID, 0, CInt(saArgs(2)))
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
            Call New CLog(GetType(Program)).LogError("The summary of policy " & String.Join(" ", saArgs) & " failed.", ex)
            Return 1
        End Try
    End Function

End Module
