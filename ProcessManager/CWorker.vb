''' <summary>
''' One worker thread of the service: reserves the next request of the queue, runs the task that its
''' FunctionName names and stores the outcome, then reserves again; with the queue empty it waits for
''' ReleaseQueue. A task that crashes (AccessViolationException) ends the thread: the worker stays
''' Crashed, with the crash's stack trace, until the next ReleaseQueue starts it again.
''' </summary>
Friend Class CWorker
    Private mclsServer As CPMServer
    Private miWorkerID As Integer
    Private mclsThread As Thread
    Private meState As enumWorkerThreadState = enumWorkerThreadState.Offline
    ''' <summary>The running request (or the one it crashed on) and its status notify.</summary>
    Private mclsRequest As CRequest
    Private mclsNotify As CTaskStatusNotify
    Private mclsCrashTrace As StackTrace
    Private ReadOnly mobjLock As New Object
    Private mclsLog As New CLog(GetType(CWorker))

    Public Sub New(ByVal clsServer As CPMServer, ByVal iWorkerID As Integer)
        mclsServer = clsServer
        miWorkerID = iWorkerID
    End Sub

    ''' <summary>Starts the worker's thread when it has none (a new worker, or a crashed one).</summary>
    Public Sub Start()
        SyncLock mobjLock
            If meState <> enumWorkerThreadState.Offline AndAlso meState <> enumWorkerThreadState.Crashed Then Return
            meState = enumWorkerThreadState.Idle
            mclsRequest = Nothing
            mclsNotify = Nothing
            mclsCrashTrace = Nothing
            mclsThread = New Thread(AddressOf Work)
            mclsThread.IsBackground = True
            mclsThread.Name = "Worker " & miWorkerID
            mclsThread.Start()
        End SyncLock
    End Sub

    Private Sub Work()
        Do Until mclsServer.Stopping
            Dim iReleaseCount As Integer = mclsServer.ReleaseCount
            Try
                Dim clsRequest As CRequest = mclsServer.Queue.ReserveNextRequest(mclsServer.Name)
                If clsRequest Is Nothing Then
                    mclsServer.WaitForRelease(iReleaseCount)
                ElseIf Not Run(clsRequest) Then
                    Return
                End If
            Catch ex As Exception
                mclsLog.LogError("Worker " & miWorkerID & " could not use the queue.", ex)
                mclsServer.WaitForRelease(iReleaseCount)
            End Try
        Loop
        SyncLock mobjLock
            meState = enumWorkerThreadState.Offline
        End SyncLock
    End Sub

    ''' <summary>Runs the request's task and stores its outcome; False when the task crashed.</summary>
    Private Function Run(ByVal clsRequest As CRequest) As Boolean
        Dim clsNotify As New CTaskStatusNotify(clsRequest, mclsServer.Queue)
        clsRequest.Results.Clear()
        SyncLock mobjLock
            meState = enumWorkerThreadState.Running
            mclsRequest = clsRequest
            mclsNotify = clsNotify
        End SyncLock

        Dim clsError As Exception = RunTask(clsRequest, clsNotify)
        Dim bCrashed As Boolean = TypeOf clsError Is AccessViolationException
        If TypeOf clsError Is ThreadAbortException OrElse (clsError Is Nothing AndAlso clsNotify.AbortRequests > 0) Then
            clsRequest.Status = enumRequestStatus.Aborted
            clsRequest.StatusText = "Request was aborted while it was running"
        ElseIf clsError Is Nothing Then
            clsRequest.Status = enumRequestStatus.Success
        Else
            clsRequest.Status = enumRequestStatus.Error
            clsRequest.StatusText = clsError.Message
            mclsLog.LogError("Request " & clsRequest.ID & " (" & clsRequest.FunctionName & ") failed.", clsError)
        End If

        SyncLock mobjLock
            If bCrashed Then
                meState = enumWorkerThreadState.Crashed
                mclsCrashTrace = New StackTrace(clsError, True)
            Else
                meState = enumWorkerThreadState.Idle
                mclsRequest = Nothing
                mclsNotify = Nothing
            End If
        End SyncLock
        mclsServer.Queue.UpdateRequest(clsRequest)
        Return Not bCrashed
    End Function

    ''' <summary>
    ''' Creates the task that the FunctionName names in SELRENORTasks and runs it in the request's
    ''' agency; returns what it threw, or Nothing.
    ''' </summary>
    Private Function RunTask(ByVal clsRequest As CRequest, ByVal clsNotify As CTaskStatusNotify) As Exception
        Dim clsError As Exception = Nothing
        Try
            Try
                Dim clsType As Type = GetType(ITask).Assembly.GetType(clsRequest.FunctionName)
                If clsType Is Nothing OrElse Not GetType(ITask).IsAssignableFrom(clsType) Then
                    Throw New ApplicationException("The Process Manager has no task named '" & clsRequest.FunctionName & "'.")
                End If
                CType(Activator.CreateInstance(clsType), ITask).Run(clsRequest, mclsServer.GetAgency(clsRequest.AgencyId), clsNotify)
            Catch ex As Exception When Not TypeOf ex Is ThreadAbortException
                clsError = ex
            End Try
            ' From here the abort timeout no longer aborts the thread; when it already has begun to,
            ' its ThreadAbortException is waited for here.
            If clsNotify.EndTask() Then Thread.Sleep(Timeout.Infinite)
        Catch ex As ThreadAbortException
            Thread.ResetAbort()
            clsError = ex
        End Try
        Return clsError
    End Function

    ''' <summary>Tells the task of the request to abort; False when this worker does not run it.</summary>
    Public Function Abort(ByVal iRequestId As Integer) As Boolean
        SyncLock mobjLock
            If meState <> enumWorkerThreadState.Running OrElse mclsRequest.ID <> iRequestId Then Return False
            mclsNotify.Abort()
            Return True
        End SyncLock
    End Function

    ''' <summary>Tells the running task, if any, to abort.</summary>
    Public Sub AbortTask()
        SyncLock mobjLock
            If meState = enumWorkerThreadState.Running Then mclsNotify.Abort()
        End SyncLock
    End Sub

    Public Sub Join(ByVal iTimeout As Integer)
        If mclsThread IsNot Nothing Then mclsThread.Join(iTimeout)
    End Sub

    Public ReadOnly Property StackTrace() As StackTrace
        Get
            SyncLock mobjLock
                If meState = enumWorkerThreadState.Running Then Return mclsNotify.StackTrace
                Return mclsCrashTrace
            End SyncLock
        End Get
    End Property

    Public Function GetStatus() As CWorkerStatus
        SyncLock mobjLock
            Dim clsStatus As New CWorkerStatus(miWorkerID, If(mclsRequest Is Nothing, 0, mclsRequest.ID), meState)
            clsStatus.ServerID = mclsServer.ServerID
            clsStatus.Server = mclsServer.Name
            If mclsRequest IsNot Nothing Then
                clsStatus.RequestFunctionName = mclsRequest.FunctionName
                clsStatus.RequestStatus = mclsRequest.Status
                clsStatus.RequestStatusText = mclsRequest.StatusText
                clsStatus.RequestLastUpdateTime = mclsNotify.LastUpdateTime
            End If
            Return clsStatus
        End SyncLock
    End Function

End Class
