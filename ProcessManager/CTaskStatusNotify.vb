''' <summary>
''' The ITaskStatusNotify that a worker hands its task: UpdateStatus stores the status text on the
''' request; AbortRequests counts the aborts asked for the request. When the task has not ended
''' ProcessManagerWorkerAbortTimeout ms after the first abort, its worker thread is aborted.
''' </summary>
Friend Class CTaskStatusNotify
    Implements ITaskStatusNotify

    Private Const TASK_ENDED As Integer = 0
    Private Const TASK_RUNNING As Integer = 1
    Private Const TASK_ABORTING As Integer = 2

    Private mclsRequest As CRequest
    Private mclsQueue As CRequestQueue
    Private mclsThread As Thread
    Private miAbortRequests As Integer
    ''' <summary>TASK_RUNNING until the worker ends the task or the abort timeout aborts it.</summary>
    Private miTaskState As Integer = TASK_RUNNING
    Private mclsAbortTimer As Timer
    Private mclsStackTrace As StackTrace
    Private mdtLastUpdateTime As Date = Date.UtcNow

    ''' <summary>Made on the worker thread that runs the task.</summary>
    Public Sub New(ByVal clsRequest As CRequest, ByVal clsQueue As CRequestQueue)
        mclsRequest = clsRequest
        mclsQueue = clsQueue
        mclsThread = Thread.CurrentThread
    End Sub

    Public ReadOnly Property AbortRequests() As Integer Implements ITaskStatusNotify.AbortRequests
        Get
            Return Thread.VolatileRead(miAbortRequests)
        End Get
    End Property

    ''' <summary>Stores the status text, and keeps where the task reported it from.</summary>
    Public Sub UpdateStatus(ByVal sStatus As String) Implements ITaskStatusNotify.UpdateStatus
        mclsRequest.StatusText = sStatus
        mclsQueue.UpdateRequest(mclsRequest)
        mclsStackTrace = New StackTrace(1, True)
        mdtLastUpdateTime = Date.UtcNow
    End Sub

    Public ReadOnly Property StackTrace() As StackTrace
        Get
            Return mclsStackTrace
        End Get
    End Property

    ''' <summary>When the task last reported its status (UTC), or when it started.</summary>
    Public ReadOnly Property LastUpdateTime() As Date
        Get
            Return mdtLastUpdateTime
        End Get
    End Property

    ''' <summary>Counts an abort; the first one sets the abort timeout going.</summary>
    Friend Sub Abort()
        If Interlocked.Increment(miAbortRequests) = 1 Then
            mclsAbortTimer = New Timer(AddressOf AbortThread, Nothing, CServerSettings.ProcessManagerWorkerAbortTimeout, Timeout.Infinite)
        End If
    End Sub

    Private Sub AbortThread(ByVal oState As Object)
        If Interlocked.CompareExchange(miTaskState, TASK_ABORTING, TASK_RUNNING) = TASK_RUNNING Then mclsThread.Abort()
    End Sub

    ''' <summary>
    ''' Called by the worker when the task has returned; True when the abort timeout has already
    ''' begun to abort the thread.
    ''' </summary>
    Friend Function EndTask() As Boolean
        Return Interlocked.CompareExchange(miTaskState, TASK_ENDED, TASK_RUNNING) = TASK_ABORTING
    End Function

End Class
