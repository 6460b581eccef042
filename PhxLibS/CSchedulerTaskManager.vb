' Finds the first due scheduled task, searching the system database and then each enabled agency
' database, and records a run once one is handled. The public GetDueTask checks the system
' database with agency ID 0 first, then agencies in the order GetAgencyIDs returns them. The
' private overload runs the sSCH_GetScheduledTasks procedure and loads rows until one reports
' IsDue. SetLastRunTime writes a history row into the database named by the task's AgencyID.
Imports MelviVan
Imports System.Data.SqlClient

Public Class CSchedulerTaskManager
    Private mclsAgencyFactory As CAgencyFactory
    Private mclsLog As New CLog(Me.GetType, "ENTERPRISE")

    Public Sub New(ByVal clsAgencyFactory As CAgencyFactory)
        mclsAgencyFactory = clsAgencyFactory
    End Sub

    Public Function GetDueTask() As CSchedulerTask
        Dim task As CSchedulerTask
        Dim iDBCount As Integer
        Dim clsAgency As CAgency


        task = GetDueTask(mclsAgencyFactory.SystemDatabase, 0)
        If task Is Nothing Then
            For Each iDBCount In mclsAgencyFactory.GetAgencyIDs
                clsAgency = Nothing

                ' An office whose lookup throws is skipped and its exception logged, and the
                ' search goes on with the next one.
                Try
                    clsAgency = mclsAgencyFactory.GetAgency(iDBCount)
                Catch ex As Exception
                    mclsLog.LogError("Agency " & iDBCount & " could not be loaded.", ex)
                End Try

                If Not clsAgency Is Nothing Then
                    If clsAgency.Enabled Then

                        task = GetDueTask(clsAgency.DatabaseProxy, clsAgency.ID)

                        If Not task Is Nothing Then

                            ' The search stops at the first due task, so later agencies are not
                            ' queried in this call.
                            Exit For
                        End If
                    End If
                End If
            Next iDBCount
        End If

        Return task
    End Function

    Private Function GetDueTask(ByVal clsDatabase As CDatabase, ByVal iAgencyId As Integer) As CSchedulerTask
        Dim clsCommand As SqlCommand
        Dim drReader As System.Data.IDataReader
        Dim task As CSchedulerTask

        clsCommand = New SqlCommand
        With clsCommand
            .CommandText = "sSCH_GetScheduledTasks"
            .CommandType = CommandType.StoredProcedure
        End With
        ' The Finally block disposes of the reader on every exit, including the early Return of a
        ' due task.
        drReader = clsDatabase.ExecuteReader(clsCommand)
        Try

            Do While drReader.Read
                ' A new object for each row matters because Load leaves the recurrence fields
                ' untouched for rows without a recurrence.
                task = New CSchedulerTask

                task.Load(drReader, iAgencyId) 'populates task fields
                If task.IsDue() = True Then
                    Return task
                End If
            Loop
        Finally
            If drReader IsNot Nothing Then drReader.Dispose()
        End Try

        Return Nothing
    End Function

    Public Sub SetLastRunTime(ByVal clsTask As CSchedulerTask, ByVal iRequestId As Integer)
        Dim clsAgency As CAgency
        Dim clsDatabase As MelviVan.CDatabase
        Dim clsCommand As SqlCommand

        ' Agency ID 0 marks a task loaded from the system database, so its history row goes back
        ' there.
        If clsTask.AgencyID = 0 Then
            clsDatabase = mclsAgencyFactory.SystemDatabase
        Else
            clsAgency = mclsAgencyFactory.GetAgency(clsTask.AgencyID)
            clsDatabase = clsAgency.DatabaseProxy
        End If

        clsCommand = New SqlCommand("INSERT INTO SCHProcessHistory (SCHProcessesID, RunTime, PMRequestID) VALUES (@SCHProcessesID, GETDATE(), @PMRequestID)")
        clsCommand.Parameters.AddWithValue("@SCHProcessesID", clsTask.ProcessID)
        clsCommand.Parameters.AddWithValue("@PMRequestID", iRequestId)

        clsDatabase.ExecuteNonQuery(clsCommand)
    End Sub

End Class
