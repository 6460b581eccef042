Imports System.Data.SqlClient

''' <summary>
''' The task of CRequestBuilder.CreateDesktopSearchRequest, which CDeskTop queues for the desktop's
''' searches of the entity, each through the search procedure of its kind: a simple search
''' (sDSK_Search_Simple: the clients, policies, notes or documents of the search option whose name or
''' code holds the text, as the within option says), an advanced search (sDSK_Search_Advanced: a
''' condition on the search's columns), a unique data search (sDSK_Search_UniqueData: the clients
''' whose unique data field of the search option holds the text) or a list query
''' (sDSK_Search_ListQuery: the list query procedure that the search option names, with the values).
''' The override lifts the searches' limit on the rows. Answers the rows (a recordset), each with the
''' ViewID and ViewType that the desktop's quick view and owner lookup take.
''' </summary>
Public Class CDesktopSearchTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        Dim cmd As New SqlCommand
        cmd.CommandType = CommandType.StoredProcedure
        With clsRequest.Parameters
            Dim eSearchType As enumTypeOfSearches = CType(.GetLong(), enumTypeOfSearches)
            Dim iEntityID As Integer = .GetLong()
            Dim sSearchOption As String = .GetString()
            Dim iWithInOption As Integer = .GetLong()
            Dim sPara As String = .GetString()
            Dim bOverride As Boolean = .GetBoolean()

            cmd.Parameters.AddWithValue("@EntityID", iEntityID)
            Select Case eSearchType
                Case enumTypeOfSearches.eSimple
                    cmd.CommandText = "sDSK_Search_Simple"
                    cmd.Parameters.AddWithValue("@SearchOption", sSearchOption)
                    cmd.Parameters.AddWithValue("@WithInOption", iWithInOption)
                    cmd.Parameters.AddWithValue("@Para", sPara)
                    cmd.Parameters.AddWithValue("@Override", bOverride)
                Case enumTypeOfSearches.eAdvance, enumTypeOfSearches.eUnique
                    cmd.CommandText = If(eSearchType = enumTypeOfSearches.eAdvance, "sDSK_Search_Advanced", "sDSK_Search_UniqueData")
                    cmd.Parameters.AddWithValue("@SearchOption", sSearchOption)
                    cmd.Parameters.AddWithValue("@Para", sPara)
                    cmd.Parameters.AddWithValue("@Override", bOverride)
                Case enumTypeOfSearches.eList
                    cmd.CommandText = "sDSK_Search_ListQuery"
                    cmd.Parameters.AddWithValue("@SPName", sSearchOption)
                    cmd.Parameters.AddWithValue("@Values", sPara)
                Case Else
                    Throw New ApplicationException("The desktop has no search of type " & CInt(eSearchType) & ".")
            End Select
        End With

        clsNotify.UpdateStatus("Searching (" & cmd.CommandText & ")")
        Using dr As SqlDataReader = clsAgency.DatabaseProxy.ExecuteReader(cmd)
            clsRequest.Results.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))
        End Using
        clsNotify.UpdateStatus("Search done")
    End Sub

End Class
