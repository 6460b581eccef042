''' <summary>
''' The task of CRequestBuilder.CreateClientAssignmentRequest, which 008 CPolicy's
''' StartClientAssignment queues (its mtStartClientAssignment): sPOL_PMAssignClients gives each
''' policy of the company group whose client came in since the time stamp (a download's new client)
''' to the entity's earlier client whose sort name, name and first address line agree with that
''' client's in as many leading characters as the three counts say (0: not compared); CPolicy's
''' PurgeEmptyClients later removes the new clients left without a policy. With capitalization the
''' names and addresses of the group's new clients that stay are put in proper case. Answers the
''' count of policies assigned, as text (CPolicy's GetTaskResults).
''' </summary>
Public Class CClientAssignmentTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        With clsRequest.Parameters
            Dim iGroupProfileID As Integer = .GetLong()
            Dim iSortNameMatches As Integer = .GetLong()
            Dim iInsuredNameMatches As Integer = .GetLong()
            Dim iAddressLineMatches As Integer = .GetLong()
            Dim bUpdateCapitalization As Boolean = .GetBoolean()
            Dim dtTimestamp As Date = .GetDate()

            clsNotify.UpdateStatus("Assigning the new clients' policies of company group " & iGroupProfileID)
            Dim oAssigned As Object = clsAgency.DatabaseProxy.ExecuteScalar( _
                "EXEC sPOL_PMAssignClients @Group_ProfileID, @SortNameMatches, @InsuredNameMatches, @AddressLineMatches, @Timestamp", _
                New String() {"@Group_ProfileID", "@SortNameMatches", "@InsuredNameMatches", "@AddressLineMatches", "@Timestamp"}, _
                New Object() {iGroupProfileID, iSortNameMatches, iInsuredNameMatches, iAddressLineMatches, dtTimestamp})

            If bUpdateCapitalization Then
                clsNotify.UpdateStatus("Capitalizing the new clients of company group " & iGroupProfileID)
                Const NEW_CLIENTS As String = "SELECT PO.Client_ProfileID FROM Policy PO JOIN Profile N ON N.ProfileID = PO.Client_ProfileID " & _
                    "JOIN CompanyNAIC C ON C.CompanyNAICID = PO.CompanyNAICID JOIN CompanyGroup G ON G.CompanyGroupID = C.CompanyGroupID " & _
                    "WHERE G.ProfileID = @Group_ProfileID AND N.CreatedDate >= @Timestamp"
                Capitalize(clsAgency, "Profile", "ProfileID", "ProfileID IN (" & NEW_CLIENTS & ")", iGroupProfileID, dtTimestamp, "Name", "SortName", "FName", "MName", "LName")
                Capitalize(clsAgency, "Address", "AddressID", "ProfileID IN (" & NEW_CLIENTS & ")", iGroupProfileID, dtTimestamp, "Addr1", "Addr2", "City")
            End If

            clsRequest.Results.AddString(CStr(oAssigned))
            clsNotify.UpdateStatus(CStr(oAssigned) & " policies of company group " & iGroupProfileID & " assigned")
        End With
    End Sub

    ''' <summary>Puts the columns of the table's rows that the condition selects in proper case.</summary>
    Private Shared Sub Capitalize(ByVal clsAgency As CAgency, ByVal sTable As String, ByVal sKey As String, ByVal sWhere As String, _
            ByVal iGroupProfileID As Integer, ByVal dtTimestamp As Date, ByVal ParamArray saColumns() As String)
        Dim clsRows As New List(Of Object())
        Using clsReader As IDataReader = clsAgency.DatabaseProxy.ExecuteReader("SELECT " & sKey & ", " & String.Join(", ", saColumns) & _
                " FROM " & sTable & " WHERE " & sWhere, New String() {"@Group_ProfileID", "@Timestamp"}, New Object() {iGroupProfileID, dtTimestamp})
            While clsReader.Read()
                Dim oaRow(saColumns.Length) As Object
                clsReader.GetValues(oaRow)
                clsRows.Add(oaRow)
            End While
        End Using
        Dim saNames(saColumns.Length) As String
        saNames(0) = "@" & sKey
        Dim sSet As String = ""
        For i As Integer = 0 To saColumns.Length - 1
            saNames(i + 1) = "@" & saColumns(i)
            sSet &= If(i = 0, "", ", ") & saColumns(i) & " = @" & saColumns(i)
        Next
        For Each oaRow As Object() In clsRows
            For i As Integer = 1 To saColumns.Length
                If Not IsDBNull(oaRow(i)) Then oaRow(i) = StrConv(CStr(oaRow(i)), VbStrConv.ProperCase)
            Next
            clsAgency.DatabaseProxy.ExecuteNonQuery("UPDATE " & sTable & " SET " & sSet & " WHERE " & sKey & " = @" & sKey, saNames, oaRow)
        Next
    End Sub

End Class
