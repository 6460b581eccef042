''' <summary>
''' The task of CRequestBuilder.CreateToDoListsRequest: as CCreateNotesTask, but each owner gets a
''' to-do list of the request's to-do list title (NoteTitleID), with the steps of that title.
''' </summary>
Public Class CCreateToDoListsTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        CCreateNotesTask.AddNotes(clsRequest, clsAgency, clsNotify, True)
    End Sub

End Class
