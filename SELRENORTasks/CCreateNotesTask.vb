''' <summary>
''' The task of CRequestBuilder.CreateNotesRequest, which the server queues for a marketing task
''' (MktTask) that has come due: CNotes.AddNoteOrToDoList adds, in the marketing task's entity, a
''' note of each owner of the list ("ProfileID~Name~C|...", P for a prospect) with the text in its
''' history, assigned to the employees of the list ("EmployeeID~Name|..."), each with a reminder (an
''' appointment on the calendar from the start date, when there is one). The marketing task is then
''' marked processed. Answers the number of owners.
''' </summary>
Public Class CCreateNotesTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        AddNotes(clsRequest, clsAgency, clsNotify, False)
    End Sub

    ''' <summary>
    ''' Reads a notes request, or a to-do lists request (whose to-do list title follows the employee
    ''' names), and adds its notes or to-do lists through CNotes.
    ''' </summary>
    Friend Shared Sub AddNotes(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify, ByVal bToDoList As Boolean)
        With clsRequest.Parameters
            Dim iTaskID As Integer = .GetInteger()
            Dim sOwnerIDList As String = .GetString()
            Dim iEmployeeID As Integer = .GetInteger()
            Dim sEmployeeName As String = .GetString()
            Dim lNoteTitleID As Long = If(bToDoList, .GetLong(), 0)
            Dim dtReminderDt As Date = .GetDate()
            Dim sNoteSubType As String = .GetString()
            Dim sNoteText As String = .GetString()
            Dim sSubTitle As String = .GetString()
            Dim sTaskType As String = .GetString()
            Dim sTitle As String = .GetString()
            Dim sStartDt As String = .GetString()
            Dim sEndDt As String = .GetString()
            Dim bReoccurringInd As Boolean = .GetBoolean()
            Dim iPatternCde As Short = .GetInteger()
            Dim bytDayFlags As Byte = .GetByte()
            Dim bytIterationCde As Byte = .GetByte()
            Dim bytIntervalCde As Byte = .GetByte()
            Dim bytDayNo As Byte = .GetByte()
            Dim bytMonthNo As Byte = .GetByte()
            Dim bytEvery As Byte = .GetByte()
            Dim sReminderDesc As String = .GetString()

            clsNotify.UpdateStatus("Adding the " & If(bToDoList, "to-do lists", "notes") & " of marketing task " & iTaskID & " (" & sTitle & ")")
            Dim clsNotes As New CNotes(clsAgency, MarketingTaskEntityID(clsAgency, iTaskID), iEmployeeID)
            If Not clsNotes.AddNoteOrToDoList(iTaskID, sOwnerIDList, lNoteTitleID, iEmployeeID, sEmployeeName, dtReminderDt, _
                    sNoteSubType, sNoteText, sStartDt, sEndDt, bReoccurringInd, iPatternCde, bytDayFlags, bytIterationCde, _
                    bytIntervalCde, bytDayNo, bytMonthNo, bytEvery, sReminderDesc, sSubTitle) Then
                Throw New ApplicationException("The " & If(bToDoList, "to-do lists", "notes") & " of marketing task " & iTaskID & " could not be added.")
            End If
            Call New CSystem(clsAgency).SetTaskAsProcessed(iTaskID)
            clsRequest.Results.AddLong(OwnerIDs(sOwnerIDList).Count)
            clsNotify.UpdateStatus("Marketing task " & iTaskID & " (" & sTitle & ") done")
        End With
    End Sub

End Class
