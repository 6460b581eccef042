Imports System.Threading
Imports MelviVan
Imports ObvaNex

''' <summary>
''' The Process Manager service that the fixture starts as the start does, running the requests that
''' are queued as the handlers queue them (CProcessManager over the system database, which reaches
''' the service through CPMServerProxy): their status, results, abort and requeue through
''' CProcessStatus (object 15) packets, the worker list through the service. The service runs one
''' worker here.
''' </summary>
<Collection("Server")>
Public Class ProcessManagerTests

    Private ReadOnly mclsServer As ServerFixture
    Private ReadOnly mclsManager As CProcessManager

    Public Sub New(ByVal clsServer As ServerFixture)
        mclsServer = clsServer
        mclsManager = New CProcessManager(New CDatabase("sa", "test", clsServer.DBServer, "PHXSYS"), _
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Global", "Data"))
    End Sub

    <Fact>
    Public Sub QueuedRequestRunsInTheAgencyDatabaseAndItsResultsAreRead()
        Dim iClientID As Integer = mclsServer.AddSession(1900, 1, "PM")
        mclsServer.Execute("Agency", "INSERT INTO Employee (UserName) VALUES ('pm1900a'); INSERT INTO Employee (UserName) VALUES ('pm1900b')")

        Dim iRequestID As Integer = mclsManager.AddRequest(CRequestBuilder.CreateSQLExecuteRequest(1, 0, 1, 0, 0, 0, _
            "Resetting passwords", "UPDATE Employee SET Password = 'reset' WHERE UserName LIKE 'pm1900%'"))

        Assert.Equal("Resetting passwords", WaitForStatus(iClientID, iRequestID, 2))
        Assert.Equal(2, Results(iClientID, iRequestID).GetLong())
        Assert.Equal("reset", mclsServer.Row("Agency", "SELECT Password FROM Employee WHERE UserName = 'pm1900b'")("Password"))
    End Sub

    <Fact>
    Public Sub DatabaseBackupIsWrittenWhereTheBackupHelperNamesIt()
        Dim iClientID As Integer = mclsServer.AddSession(1901, 1, "PM")

        Dim iRequestID As Integer = mclsManager.AddRequest(CRequestBuilder.CreateDBBackupRequest(1, 0, 1))

        Assert.Equal("Database Agency backed up", WaitForStatus(iClientID, iRequestID, 2))
        Dim sFile As String = Results(iClientID, iRequestID).GetString()
        Assert.StartsWith("Agency-" & Date.Now.ToString("yyyy-MM-dd") & ".", Path.GetFileName(sFile))
        Assert.True(New FileInfo(sFile).Length > 0)
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub RunningAbortableTaskIsAbortedThroughProcessStatus()
        Dim iClientID As Integer = mclsServer.AddSession(1902, 1, "PM")
        Dim iRequestID As Integer = mclsManager.AddRequest(CRequestBuilder.CreateAbortableRequest(1, 0, 1))
        WaitForStatus(iClientID, iRequestID, 1)

        Assert.Equal("1", Send(iClientID, 3, iRequestID).DeSerializeParamData())

        Assert.Equal("Request was aborted while it was running", WaitForStatus(iClientID, iRequestID, 4))
        Assert.InRange(Results(iClientID, iRequestID).GetLong(), 0, 119)
    End Sub

    <Fact>
    Public Sub FailedRequestIsRequeuedAndRunsAgain()
        Dim iClientID As Integer = mclsServer.AddSession(1903, 1, "PM")
        mclsServer.Execute("Agency", "INSERT INTO State (StateCode, StateName) VALUES ('ZQ', 'Blocking')")
        Dim iRequestID As Integer = mclsManager.AddRequest(CRequestBuilder.CreateSQLExecuteRequest(1, 0, 1, 0, 0, 0, _
            "Adding a state", "INSERT INTO State (StateCode, StateName) VALUES ('ZQ', 'Queued')"))
        Assert.Contains("PRIMARY KEY", WaitForStatus(iClientID, iRequestID, 3))

        mclsServer.Execute("Agency", "DELETE FROM State WHERE StateCode = 'ZQ'")
        Assert.Equal("1", Send(iClientID, 4, iRequestID).DeSerializeParamData())
        Assert.StartsWith("0,", CStr(Send(iClientID, 1, iRequestID).DeSerializeParamData()))
        mclsManager.ReleaseQueue()

        Assert.Equal("Adding a state", WaitForStatus(iClientID, iRequestID, 2))
        Assert.Equal("Queued", mclsServer.Row("Agency", "SELECT StateName FROM State WHERE StateCode = 'ZQ'")("StateName"))
    End Sub

    <Fact>
    Public Sub WorkerStatusListsTheWorkerAndTheRequestItRuns()
        Dim iRequestID As Integer = mclsManager.AddRequest(CRequestBuilder.CreateAbortableRequest(1, 0, 1))
        Dim iPort As Integer = CInt(mclsServer.Row("PHXSYS", "SELECT ListenerPortNum FROM PMWorkerServer")("ListenerPortNum"))

        Dim clsWorker As CWorkerStatus = WaitForWorker(Function(w) w.RequestID = iRequestID AndAlso w.RequestStatusText IsNot Nothing)
        Assert.Equal(1, mclsManager.GetWorkerStatus().Count)
        Assert.Equal(1, clsWorker.ServerID)
        Assert.Equal("127.0.0.1:" & iPort, clsWorker.Server)
        Assert.Equal(enumWorkerThreadState.Running, clsWorker.WorkerState)
        Assert.Equal("SELRENORTasks.CAbortableTask", clsWorker.RequestFunctionName)
        Assert.Equal(enumRequestStatus.Running, clsWorker.RequestStatus)
        Assert.StartsWith("Step ", clsWorker.RequestStatusText)

        Assert.True(mclsManager.AbortRequest(iRequestID))
        WaitForWorker(Function(w) w.WorkerState = enumWorkerThreadState.Idle)
    End Sub

    <Fact>
    Public Sub WaitingRequestsRunByPriorityThenInQueueOrder()
        ' The one worker is kept busy while the requests are queued.
        Dim iBusyID As Integer = mclsManager.AddRequest(CRequestBuilder.CreateAbortableRequest(1, 0, 1))
        WaitForWorker(Function(w) w.RequestID = iBusyID)
        Dim clsLow As CRequest = CRequestBuilder.CreateTestPriorityLowRequest(1, 0, 1)
        clsLow.Priority = -1
        Dim clsHigh As CRequest = CRequestBuilder.CreateTestPriorityHighRequest(1, 0, 1)
        clsHigh.Priority = 1
        Dim iaIDs() As Integer = {mclsManager.AddRequest(clsLow), mclsManager.AddRequest(CRequestBuilder.CreateTestRequest(1, 0, 1)), _
            mclsManager.AddRequest(CRequestBuilder.CreateTestRequest(1, 0, 1)), mclsManager.AddRequest(clsHigh)}

        Assert.True(mclsManager.AbortRequest(iBusyID))

        ' The one worker runs them one after another: each in this order ends before the next starts.
        Dim clsaRun() As CRequest = Array.ConvertAll({iaIDs(3), iaIDs(1), iaIDs(2), iaIDs(0)}, Function(i) WaitForRequest(i, enumRequestStatus.Success))
        For i As Integer = 1 To 3
            Assert.True(clsaRun(i - 1).FinishTime <= clsaRun(i).StartTime, "request " & clsaRun(i).ID & " started before " & clsaRun(i - 1).ID & " ended")
        Next
    End Sub

    <Fact>
    Public Sub UnknownFunctionNameEndsInErrorWithItsMessage()
        Dim iClientID As Integer = mclsServer.AddSession(1904, 1, "PM")

        Dim iRequestID As Integer = mclsManager.AddRequest(CRequestBuilder.CreateRequest(1, 0, 1, "SELRENORTasks.CNoSuchTask"))

        Assert.Equal("The Process Manager has no task named 'SELRENORTasks.CNoSuchTask'.", WaitForStatus(iClientID, iRequestID, 3))
    End Sub

    <Fact>
    Public Sub WorkerWhoseTaskCrashesIsReportedCrashedWithWhereItCrashed()
        Dim iClientID As Integer = mclsServer.AddSession(1905, 1, "PM")

        Dim iRequestID As Integer = mclsManager.AddRequest(CRequestBuilder.CreateAccessViolationRequest(1, 0, 1))

        Assert.Equal(New AccessViolationException().Message, WaitForStatus(iClientID, iRequestID, 3))
        Dim clsWorker As CWorkerStatus = WaitForWorker(Function(w) w.RequestID = iRequestID)
        Assert.Equal(enumWorkerThreadState.Crashed, clsWorker.WorkerState)
        Assert.Contains("CAccessViolationTask.Run", mclsManager.GetWorkerStackTrace(clsWorker.ServerID, clsWorker.WorkerID).ToString())

        ' The next release of the queue starts the worker again.
        mclsManager.ReleaseQueue()
        WaitForWorker(Function(w) w.WorkerState = enumWorkerThreadState.Idle)
    End Sub

#Region " Helpers "

    ''' <summary>A CProcessStatus method's result param, for the request.</summary>
    Private Function Send(ByVal iClientID As Integer, ByVal iMethodType As Integer, ByVal iRequestID As Integer) As PhxLibS.CPhxParam
        Return mclsServer.Send(iClientID, False, ServerFixture.Method(15, iMethodType, CStr(iRequestID))).Methods(0).Params(2)
    End Function

    Private Function Results(ByVal iClientID As Integer, ByVal iRequestID As Integer) As CRPCBag
        Return ServerFixture.Bag(Send(iClientID, 2, iRequestID))
    End Function

    ''' <summary>
    ''' Asks CProcessStatus for the status ("legacy status,text") until it is iStatus (0 waiting,
    ''' 1 running, 2 done, 3 error, 4 aborted) and returns the text. CProcessStatus reads the text
    ''' before the status, so the text is taken from the next reply.
    ''' </summary>
    Private Function WaitForStatus(ByVal iClientID As Integer, ByVal iRequestID As Integer, ByVal iStatus As Integer) As String
        Dim sStatus As String = Nothing
        Dim dtEnd As Date = Date.UtcNow.AddSeconds(60)
        Do While Date.UtcNow < dtEnd
            sStatus = CStr(Send(iClientID, 1, iRequestID).DeSerializeParamData())
            If sStatus.StartsWith(iStatus & ",") Then
                sStatus = CStr(Send(iClientID, 1, iRequestID).DeSerializeParamData())
                Return sStatus.Substring(sStatus.IndexOf(","c) + 1)
            End If
            If sStatus >= "2" Then Exit Do
            Thread.Sleep(100)
        Loop
        Throw New Xunit.Sdk.XunitException("Request " & iRequestID & " is """ & sStatus & """, not " & iStatus)
    End Function

    Private Function WaitForRequest(ByVal iRequestID As Integer, ByVal eStatus As enumRequestStatus) As CRequest
        Dim dtEnd As Date = Date.UtcNow.AddSeconds(60)
        Do
            Dim clsRequest As CRequest = mclsManager.GetRequestById(iRequestID)
            If clsRequest.Status = eStatus Then Return clsRequest
            If Date.UtcNow > dtEnd Then Throw New Xunit.Sdk.XunitException("Request " & iRequestID & " is " & clsRequest.Status.ToString())
            Thread.Sleep(100)
        Loop
    End Function

    ''' <summary>The service's first worker that matches, waited for.</summary>
    Private Function WaitForWorker(ByVal fnMatch As Func(Of CWorkerStatus, Boolean)) As CWorkerStatus
        Dim dtEnd As Date = Date.UtcNow.AddSeconds(60)
        Do
            Dim clsWorker As CWorkerStatus = mclsManager.GetWorkerStatus().FirstOrDefault(fnMatch)
            If clsWorker IsNot Nothing Then Return clsWorker
            If Date.UtcNow > dtEnd Then Throw New Xunit.Sdk.XunitException("No worker matches")
            Thread.Sleep(100)
        Loop
    End Function

#End Region

End Class
