''' <summary>
''' Finds the first due marketing task across all agencies the factory lists, in the order it lists
''' their IDs. The public method loads each agency, passing over ones that fail to load or are
''' disabled, and hands the agency's database proxy and ID to the private overload. That overload
''' reads the agency's tasks and returns the first due one, and the outer loop stops at the first
''' non-Nothing result.
''' </summary>
Public Class CMarketingTaskManager
    Private mclsAgencyFactory As CAgencyFactory
    Private mclsLog As New MelviVan.CLog(Me.GetType, "ENTERPRISE")

    Public Sub New(ByVal clsAgencyFactory As CAgencyFactory)
        mclsAgencyFactory = clsAgencyFactory
    End Sub

    Public Function GetDueMarketingTask() As CMarketingTask
        ' If no enabled agency is reached, Nothing is returned. Otherwise the result
        ' of the last agency queried is returned, which is Nothing when none was due.
        Dim clsMarketingTask As CMarketingTask = Nothing
        Dim alAgencyIDs As IList(Of Integer) = mclsAgencyFactory.GetAgencyIDs
        Dim clsAgency As CAgency

        For Each iAgencyId As Integer In alAgencyIDs
            ' Cleared on each pass so that when GetAgency throws, the agency from the previous
            ' iteration is not checked again.
            clsAgency = Nothing

            ' An agency that cannot be loaded is skipped and its exception logged.
            Try
                clsAgency = mclsAgencyFactory.GetAgency(iAgencyId)
            Catch ex As Exception
                mclsLog.LogError("Agency " & iAgencyId & " could not be loaded.", ex)
            End Try

            If Not clsAgency Is Nothing Then
                If clsAgency.Enabled Then
                    clsMarketingTask = GetDueMarketingTask(clsAgency.DatabaseProxy, clsAgency.ID)
                    If Not clsMarketingTask Is Nothing Then
                        Exit For
                    End If
                End If
            End If

        Next

        Return clsMarketingTask
    End Function

    Private Function GetDueMarketingTask(ByVal clsDatabase As MelviVan.CDatabase, ByVal iAgencyId As Integer) As CMarketingTask
        Dim clsMarketingTask As CMarketingTask

        Dim SqlCmd As New SqlClient.SqlCommand
        With SqlCmd
            .CommandText = "sSCH_GetMarketingTasks"
            .CommandType = CommandType.StoredProcedure
        End With

        ' Using disposes the reader even when a due task is returned from inside the loop.
        Using drTask As IDataReader = clsDatabase.ExecuteReader(SqlCmd)
            With drTask
                While .Read()
                    ' A fresh task is made for each row, loaded from the reader's current row and
                    ' tagged with the agency ID.
                    clsMarketingTask = New CMarketingTask
                    clsMarketingTask.Load(drTask, iAgencyId)
                    If clsMarketingTask.IsDue Then
                        Return clsMarketingTask
                    End If
                End While
            End With
        End Using

        Return Nothing
    End Function

End Class
