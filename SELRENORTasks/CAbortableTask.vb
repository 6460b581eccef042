''' <summary>
''' The task of CRequestBuilder.CreateAbortableRequest (no parameters): a minute of half-second steps,
''' each reported as the status, that stops at the first step after an abort was asked. Answers the
''' number of steps done.
''' </summary>
Public Class CAbortableTask
    Implements ITask

    Private Const STEPS As Integer = 120
    Private Const STEP_MS As Integer = 500

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        Dim iStep As Integer
        For iStep = 1 To STEPS
            If clsNotify.AbortRequests > 0 Then Exit For
            clsNotify.UpdateStatus("Step " & iStep & " of " & STEPS)
            Thread.Sleep(STEP_MS)
        Next
        clsRequest.Results.AddLong(iStep - 1)
    End Sub

End Class
