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
    ''' <summary>
    ''' Built anew for each test over the PHXSYS system database, with Global\Data under the test
    ''' binaries' folder as its data path. Requests added here are the ones the service picks up,
    ''' and the CProcessStatus packets report on them.
    ''' </summary>
    Private ReadOnly mclsManager As CProcessManager

    ''' <summary>
    ''' xUnit passes in the fixture of the "Server" collection, so every test here shares one
    ''' started server and its one worker.
    ''' </summary>
    Public Sub New(ByVal clsServer As ServerFixture)
        mclsServer = clsServer
        mclsManager = New CProcessManager(New CDatabase("sa", "test", clsServer.DBServer, "PHXSYS"), _
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Global", "Data"))
    End Sub

    <Fact>
    Public Sub QueuedRequestRunsInTheAgencyDatabaseAndItsResultsAreRead()
        ' The session's client ID is what the CProcessStatus packets are sent under. Each test
        ' opens its own session number (1900 to 1905).
        Dim iClientID As Integer = mclsServer.AddSession(1900, 1, "PM")
        ' The two names share the prefix 'pm1900', so the request's LIKE matches them. The count
        ' of 2 asserted below depends on no other employee name matching that prefix.
        mclsServer.Execute("Agency", "INSERT INTO Employee (UserName) VALUES ('pm1900a'); INSERT INTO Employee (UserName) VALUES ('pm1900b')")

        Dim iRequestID As Integer = mclsManager.AddRequest(CRequestBuilder.CreateSQLExecuteRequest(1, 0, 1, 0, 0, 0, _
            "Resetting passwords", "UPDATE Employee SET Password = 'reset' WHERE UserName LIKE 'pm1900%'"))

        ' The text that comes back with status 2 is the request's description as given to the
        ' builder.
        Assert.Equal("Resetting passwords", WaitForStatus(iClientID, iRequestID, 2))
        ' The result bag's first long is the number of rows the UPDATE touched: one for each
        ' employee inserted above.
        Assert.Equal(2, Results(iClientID, iRequestID).GetLong())
        ' Reading the row back shows that the statement ran in the Agency database, not only that
        ' the request reported success.
        Assert.Equal("reset", mclsServer.Row("Agency", "SELECT Password FROM Employee WHERE UserName = 'pm1900b'")("Password"))
    End Sub

    <Fact>
    Public Sub DatabaseBackupIsWrittenWhereTheBackupHelperNamesIt()
        Dim iClientID As Integer = mclsServer.AddSession(1901, 1, "PM")

        Dim iRequestID As Integer = mclsManager.AddRequest(CRequestBuilder.CreateDBBackupRequest(1, 0, 1))

        ' Once the backup is done, the result bag holds the full path of the written file as its
        ' first string.
        Assert.Equal("Database Agency backed up", WaitForStatus(iClientID, iRequestID, 2))
        Dim sFile As String = Results(iClientID, iRequestID).GetString()
        ' The name is expected to be "Agency-" plus today's date and a dot. A run that crosses
        ' midnight between the backup and this check would see a different date.
        Assert.StartsWith("Agency-" & Date.Now.ToString("yyyy-MM-dd") & ".", Path.GetFileName(sFile))
        Assert.True(New FileInfo(sFile).Length > 0)
        ' The file is removed so that backups do not pile up across runs.
        File.Delete(sFile)
    End Sub

    <Fact>
    Public Sub RunningAbortableTaskIsAbortedThroughProcessStatus()
        Dim iClientID As Integer = mclsServer.AddSession(1902, 1, "PM")
        Dim iRequestID As Integer = mclsManager.AddRequest(CRequestBuilder.CreateAbortableRequest(1, 0, 1))
        ' Waiting for status 1 first makes sure the abort reaches a task that is already running,
        ' which is what the status-4 text below reports.
        WaitForStatus(iClientID, iRequestID, 1)

        ' CProcessStatus method 3 asks for the abort. A reply of "1" means it was accepted.
        Assert.Equal("1", Send(iClientID, 3, iRequestID).DeSerializeParamData())

        Assert.Equal("Request was aborted while it was running", WaitForStatus(iClientID, iRequestID, 4))
        ' The assertion accepts any result from 0 to 119, because the value depends on when the
        ' abort lands.
        Assert.InRange(Results(iClientID, iRequestID).GetLong(), 0, 119)
    End Sub

    <Fact>
    Public Sub FailedRequestIsRequeuedAndRunsAgain()
        Dim iClientID As Integer = mclsServer.AddSession(1903, 1, "PM")
        ' The row already in the table makes the queued INSERT fail on the primary key, so the
        ' first run ends in error (status 3).
        mclsServer.Execute("Agency", "INSERT INTO State (StateCode, StateName) VALUES ('ZQ', 'Blocking')")
        Dim iRequestID As Integer = mclsManager.AddRequest(CRequestBuilder.CreateSQLExecuteRequest(1, 0, 1, 0, 0, 0, _
            "Adding a state", "INSERT INTO State (StateCode, StateName) VALUES ('ZQ', 'Queued')"))
        Assert.Contains("PRIMARY KEY", WaitForStatus(iClientID, iRequestID, 3))

        ' With the blocking row gone, the requeued run can succeed.
        mclsServer.Execute("Agency", "DELETE FROM State WHERE StateCode = 'ZQ'")
        ' CProcessStatus method 4 requeues the failed request, and "1" means it was accepted.
        ' Right after that, method 1 reports it as waiting ("0,").
        Assert.Equal("1", Send(iClientID, 4, iRequestID).DeSerializeParamData())
        Assert.StartsWith("0,", CStr(Send(iClientID, 1, iRequestID).DeSerializeParamData()))
        ' After the queue is released, the requeued request is waited on until it is done.
        mclsManager.ReleaseQueue()

        Assert.Equal("Adding a state", WaitForStatus(iClientID, iRequestID, 2))
        ' "Queued" can only come from the second run's INSERT, not from the blocking row, which
        ' has been deleted.
        Assert.Equal("Queued", mclsServer.Row("Agency", "SELECT StateName FROM State WHERE StateCode = 'ZQ'")("StateName"))
    End Sub

    <Fact>
    Public Sub WorkerStatusListsTheWorkerAndTheRequestItRuns()
        Dim iRequestID As Integer = mclsManager.AddRequest(CRequestBuilder.CreateAbortableRequest(1, 0, 1))
        Dim iPort As Integer = CInt(mclsServer.Row("PHXSYS", "SELECT ListenerPortNum FROM PMWorkerServer")("ListenerPortNum"))

        ' This waits for the status text as well as the request ID, because the text only appears
        ' after the task's first update, and the "Step " check below needs it.
        Dim clsWorker As CWorkerStatus = WaitForWorker(Function(w) w.RequestID = iRequestID AndAlso w.RequestStatusText IsNot Nothing)
        ' The service runs exactly one worker, so the list has one entry.
        Assert.Equal(1, mclsManager.GetWorkerStatus().Count)
        Assert.Equal(1, clsWorker.ServerID)
        Assert.Equal("127.0.0.1:" & iPort, clsWorker.Server)
        Assert.Equal(enumWorkerThreadState.Running, clsWorker.WorkerState)
        Assert.Equal("SELRENORTasks.CAbortableTask", clsWorker.RequestFunctionName)
        Assert.Equal(enumRequestStatus.Running, clsWorker.RequestStatus)
        Assert.StartsWith("Step ", clsWorker.RequestStatusText)

        ' The abort goes straight through the manager here, not through a packet. Waiting until
        ' the worker is idle hands a free worker to the next test.
        Assert.True(mclsManager.AbortRequest(iRequestID))
        WaitForWorker(Function(w) w.WorkerState = enumWorkerThreadState.Idle)
    End Sub

    <Fact>
    Public Sub WaitingRequestsRunByPriorityThenInQueueOrder()
        ' The one worker is kept busy while the requests are queued.
        Dim iBusyID As Integer = mclsManager.AddRequest(CRequestBuilder.CreateAbortableRequest(1, 0, 1))
        ' Until the busy request is running, the four requests below stay waiting. That way their
        ' order comes from the queue, not from when they arrive.
        WaitForWorker(Function(w) w.RequestID = iBusyID)
        Dim clsLow As CRequest = CRequestBuilder.CreateTestPriorityLowRequest(1, 0, 1)
        ' Priorities -1 and 1 are set on two requests, and the two plain test requests keep the
        ' builder's priority. The expected order is the high one, then the two plain ones in the
        ' order they were added, then the low one.
        clsLow.Priority = -1
        Dim clsHigh As CRequest = CRequestBuilder.CreateTestPriorityHighRequest(1, 0, 1)
        clsHigh.Priority = 1
        Dim iaIDs() As Integer = {mclsManager.AddRequest(clsLow), mclsManager.AddRequest(CRequestBuilder.CreateTestRequest(1, 0, 1)), _
            mclsManager.AddRequest(CRequestBuilder.CreateTestRequest(1, 0, 1)), mclsManager.AddRequest(clsHigh)}

        ' Aborting the busy request frees the worker for the four waiting ones.
        Assert.True(mclsManager.AbortRequest(iBusyID))

        ' The one worker runs them one after another: each in this order ends before the next starts.
        Dim clsaRun() As CRequest = Array.ConvertAll({iaIDs(3), iaIDs(1), iaIDs(2), iaIDs(0)}, Function(i) WaitForRequest(i, enumRequestStatus.Success))
        ' Each request must finish no later than the next one starts. For example, i = 1 checks
        ' the high-priority request's FinishTime against the first plain request's StartTime.
        For i As Integer = 1 To 3
            Assert.True(clsaRun(i - 1).FinishTime <= clsaRun(i).StartTime, "request " & clsaRun(i).ID & " started before " & clsaRun(i - 1).ID & " ended")
        Next
    End Sub

    <Fact>
    Public Sub UnknownFunctionNameEndsInErrorWithItsMessage()
        Dim iClientID As Integer = mclsServer.AddSession(1904, 1, "PM")

        ' No task has this function name, so the request ends in error (status 3), and the error
        ' text names the function.
        Dim iRequestID As Integer = mclsManager.AddRequest(CRequestBuilder.CreateRequest(1, 0, 1, "SELRENORTasks.CNoSuchTask"))

        Assert.Equal("The Process Manager has no task named 'SELRENORTasks.CNoSuchTask'.", WaitForStatus(iClientID, iRequestID, 3))
    End Sub

    <Fact>
    Public Sub WorkerWhoseTaskCrashesIsReportedCrashedWithWhereItCrashed()
        Dim iClientID As Integer = mclsServer.AddSession(1905, 1, "PM")

        Dim iRequestID As Integer = mclsManager.AddRequest(CRequestBuilder.CreateAccessViolationRequest(1, 0, 1))

        ' The status text equals the default message of a new AccessViolationException, so the
        ' task's exception message is what gets reported.
        Assert.Equal(New AccessViolationException().Message, WaitForStatus(iClientID, iRequestID, 3))
        ' The crashed worker still reports the request's ID, which is how it is found here.
        Dim clsWorker As CWorkerStatus = WaitForWorker(Function(w) w.RequestID = iRequestID)
        Assert.Equal(enumWorkerThreadState.Crashed, clsWorker.WorkerState)
        ' The stack trace is fetched by server ID and worker ID, and it must contain the task's
        ' Run method.
        Assert.Contains("CAccessViolationTask.Run", mclsManager.GetWorkerStackTrace(clsWorker.ServerID, clsWorker.WorkerID).ToString())

        ' The next release of the queue starts the worker again.
        mclsManager.ReleaseQueue()
        ' Waiting until the worker is idle again hands the next test a worker that can run its
        ' requests.
        WaitForWorker(Function(w) w.WorkerState = enumWorkerThreadState.Idle)
    End Sub

#Region " Accounting tasks "

    ''' <summary>
    ''' The accounting handler's screens, reports and reconciliations queued through its …UsingPM
    ''' methods (214 to 226) answer, through CProcessStatus, what its direct calls (the same values)
    ''' answer, byte for byte: rows of entity 2000 that each one shows (the count of its last result set).
    ''' </summary>
    <Fact>
    Public Sub AccountingRequestsAnswerWhatTheDirectCallsAnswer()
        ' This session is used both for the queued accounting methods and for the direct calls
        ' they are compared against.
        Dim iClientID As Integer = mclsServer.AddSession(2000, 7, "ACCTPM")
        ' NewID returns each new row's ID. These IDs feed the @ parameters of the inserts below
        ' and the values sent in the calls.
        Dim iBank As Integer = mclsServer.NewID("INSERT INTO ActChartOfAcct (EntityID, AcctNo, AcctName, AssetTypeRef, BalTypeRef) VALUES (2000, 1010, 'Checking', 'BK', 'DR')")
        Dim iRent As Integer = mclsServer.NewID("INSERT INTO ActChartOfAcct (EntityID, AcctNo, AcctName, AssetTypeRef, BalTypeRef) VALUES (2000, 6000, 'Rent', 'EX', 'DR')")
        Dim iVendor As Integer = mclsServer.NewID("INSERT INTO Profile (ProfileClassID, Name, EntityID) VALUES (4, 'Vendor 2000', 2000)")
        Dim iCompany As Integer = mclsServer.NewID("INSERT INTO Profile (ProfileClassID, Name, EntityID) VALUES (13, 'Mutual 2000', 2000)")
        ' A check to employee 7, a miscellaneous one, one to the vendor and one to the company; the first
        ' one's bank transaction; a miscellaneous receipt; a journal entry; a direct bill entry of the
        ' company with producer 7's commission.
        mclsServer.Execute("Agency", "INSERT INTO ActAPPayment (EntityID, Bank_ActChartOfAcctID, CheckNo, TrnPartyID, TrnPartyType, TrnDt, CheckAmt, Memo, EnteredDt) " & _
            "VALUES (2000, @Bank, '101', 7, 'E', '2024-03-04', 9, 'Pay', GETDATE()), (2000, @Bank, '102', NULL, 'M', '2024-03-05', 7, 'Stamps', GETDATE()), " & _
            "(2000, @Bank, '103', @Vendor, 'V', '2024-03-06', 60, 'Bill', GETDATE()), (2000, @Bank, '104', @Company, 'I', '2024-03-07', 450, 'Premium', GETDATE()); " & _
            "INSERT INTO ActBankTransaction (EntityID, Bank_ActChartOfAcctID, TrnTypeRef, TrnDt, RefNo, Description, Amount) VALUES (2000, @Bank, 'CK', '2024-03-04', '101', 'Pay', -9); " & _
            "INSERT INTO ActARPayment (EntityID, TrnPartyType, CheckNo, TrnDt, ReceiptAmt, Bank_ActChartOfAcctID, Payer, EnteredDt) " & _
            "VALUES (2000, 'M', 'R1', '2024-03-08', 30, @Bank, 'Refund', GETDATE())", "@Bank", iBank, "@Vendor", iVendor, "@Company", iCompany)
        ' The journal entry's header row. Its ID ties together the two detail lines below, +800 to
        ' Rent and -800 to the bank account, which balance.
        Dim iEntry As Integer = mclsServer.NewID("INSERT INTO ActGLTransaction (EntityID, TrnTypeRef, TrnDt, Description, Reference, EnteredDt) VALUES (2000, 'JE', '2024-03-09', 'Rent', 'R1', GETDATE())")
        mclsServer.Execute("Agency", "INSERT INTO ActGLDetail (ActGLTransactionID, ActChartOfAcctID, Amount) VALUES (@Entry, @Rent, 800), (@Entry, @Bank, -800)", _
            "@Entry", iEntry, "@Rent", iRent, "@Bank", iBank)
        ' A direct-bill sale of the company with premium 1000 and commission 100. Its ID links the
        ' producer's commission row of 30 inserted next.
        Dim iDirectBill As Integer = mclsServer.NewID("INSERT INTO ActARSale (EntityID, InvTypeRef, TrnDt, Amount, CompanyID, DBPremiumAmt, TotalCommAmt, EnteredDt) " & _
            "VALUES (2000, 'DB', '2024-03-10', 0, " & iCompany & ", 1000, 100, GETDATE())")
        mclsServer.Execute("Agency", "INSERT INTO ActProducerComm (EntityID, ProducerID, ActARSaleID, Amount) VALUES (2000, 7, @Sale, 30)", "@Sale", iDirectBill)

        ' This period covers every dated row inserted above (3/4/2024 to 3/10/2024).
        Dim dtStart As Date = #3/1/2024#, dtEnd As Date = #3/31/2024#
        ' The queued method, the direct one, the rows of the last result set, the values.
        For Each oaCall As Object() In New Object()() { _
                New Object() {214, 125, 1, iBank, "", dtStart, dtEnd}, New Object() {215, 121, 1, iVendor, "", dtStart, dtEnd}, _
                New Object() {216, 27, 2, iCompany, "", dtStart, dtEnd}, New Object() {217, 124, 1, 7, dtStart, dtEnd}, _
                New Object() {218, 122, 1, dtStart, dtEnd}, New Object() {219, 123, 1, dtStart, dtEnd}, New Object() {220, 141, 1, dtStart, dtEnd}, _
                New Object() {221, 142, 2, "JE", dtStart, dtEnd}, New Object() {222, 109, 4, iBank, False, dtStart, dtEnd}, _
                New Object() {223, 143, 1, iBank, False, dtStart, dtEnd}, New Object() {224, 148, 1, 7, False, False, 1, 1, dtStart, dtEnd}, _
                New Object() {225, 126, 1, iCompany, "DB", False, dtEnd, False, dtStart, dtEnd}, New Object() {226, 116, 1, iRent, dtStart, dtEnd}}
            ' Each row is laid out as queued method, direct method, expected row count, then the
            ' values. Skip(3) keeps only the values. For {214, 125, 1, iBank, "", dtStart, dtEnd},
            ' the values are iBank, "", dtStart and dtEnd.
            Dim oaValues As Object() = oaCall.Skip(3).ToArray()
            ' The queued method's own result bag holds the new request's ID as its first long.
            Dim iRequestID As Integer = New CRPCBag(Accounting(iClientID, CInt(oaCall(0)), oaValues)).GetLong()
            WaitForStatus(iClientID, iRequestID, 2)

            ' CProcessStatus method 2 returns the stored results as raw bytes. These must match
            ' the direct call's bytes exactly, since both were made with the same values.
            Dim abtResults() As Byte = CType(Send(iClientID, 2, iRequestID).DeSerializeParamData(), Byte())
            Assert.Equal(Accounting(iClientID, CInt(oaCall(1)), oaValues), abtResults)
            Dim clsResults As New CRPCBag(abtResults)
            Dim rs As ADODB.Recordset
            ' Direct method 27 answers an integer and then a collection of recordsets, so the
            ' integer is read past and the rows are counted in RS2. Every other method answers a
            ' single recordset.
            If CInt(oaCall(1)) = 27 Then
                clsResults.GetInteger()
                rs = CType(clsResults.GetRSCollection()("RS2"), ADODB.Recordset)
            Else
                rs = CType(clsResults.GetRecordSet(), ADODB.Recordset)
            End If
            Dim iRows As Integer = ServerFixture.Rows(rs).Count
            ' The message names the queued method, so a wrong count points to the row of the table
            ' that failed.
            Assert.True(CInt(oaCall(2)) = iRows, "Method " & CInt(oaCall(0)) & " answered " & iRows & " rows")
        Next
    End Sub

#End Region

#Region " Helpers "

    ''' <summary>
    ''' An accounting handler (object 11) method's result bag, as bytes: sent with entity 2000 and then
    ''' the values (Integer as a long, Boolean, Date, else a string) in its bag.
    ''' </summary>
    Private Function Accounting(ByVal iClientID As Integer, ByVal iMethodType As Integer, ByVal oaValues() As Object) As Byte()
        Dim clsBag As New CRPCBag
        ' Entity 2000 always goes first, before the call's own values.
        clsBag.AddLong(2000)
        For Each oValue As Object In oaValues
            ' Each value is added according to its runtime type. Integers go in as longs, and
            ' anything that is not an Integer, Boolean or Date goes in as a string, such as "" or
            ' "JE".
            If TypeOf oValue Is Integer Then
                clsBag.AddLong(CInt(oValue))
            ElseIf TypeOf oValue Is Boolean Then
                clsBag.AddBoolean(CBool(oValue))
            ElseIf TypeOf oValue Is Date Then
                clsBag.AddDate(CDate(oValue))
            Else
                clsBag.AddString(CStr(oValue))
            End If
        Next
        ' The result is parameter 2 of the reply's first method. Send reads the same position for
        ' CProcessStatus replies.
        Dim clsResult As PhxLibS.CPhxParam = mclsServer.Send(iClientID, False, ServerFixture.Method(11, iMethodType, clsBag)).Methods(0).Params(2)
        ' An error parameter becomes a test failure that names the method and carries the server's
        ' error text.
        If clsResult.PType = PhxLibS.MPhxDefs.enumcommParamType.paramError Then
            Throw New Xunit.Sdk.XunitException("Method " & iMethodType & ": " & ServerFixture.ErrorText(clsResult))
        End If
        Return CType(clsResult.DeSerializeParamData(), Byte())
    End Function

    ''' <summary>A CProcessStatus method's result param, for the request.</summary>
    Private Function Send(ByVal iClientID As Integer, ByVal iMethodType As Integer, ByVal iRequestID As Integer) As PhxLibS.CPhxParam
        ' The request ID is sent to object 15 as a string, and the reply's parameter 2 is returned
        ' unread, so callers can unpack it as they need.
        Return mclsServer.Send(iClientID, False, ServerFixture.Method(15, iMethodType, CStr(iRequestID))).Methods(0).Params(2)
    End Function

    Private Function Results(ByVal iClientID As Integer, ByVal iRequestID As Integer) As CRPCBag
        ' Method 2's result is unpacked into a bag, so its values can be read in order.
        Return ServerFixture.Bag(Send(iClientID, 2, iRequestID))
    End Function

    ''' <summary>
    ''' Asks CProcessStatus for the status ("legacy status,text") until it is iStatus (0 waiting,
    ''' 1 running, 2 done, 3 error, 4 aborted) and returns the text. CProcessStatus reads the text
    ''' before the status, so the text is taken from the next reply.
    ''' </summary>
    Private Function WaitForStatus(ByVal iClientID As Integer, ByVal iRequestID As Integer, ByVal iStatus As Integer) As String
        Dim sStatus As String = Nothing
        ' Polling stops after 60 seconds, checking every 100 ms.
        Dim dtEnd As Date = Date.UtcNow.AddSeconds(60)
        Do While Date.UtcNow < dtEnd
            sStatus = CStr(Send(iClientID, 1, iRequestID).DeSerializeParamData())
            ' The reply looks like "status,text", so the comparison is on the status digit
            ' followed by the comma.
            If sStatus.StartsWith(iStatus & ",") Then
                sStatus = CStr(Send(iClientID, 1, iRequestID).DeSerializeParamData())
                ' Everything after the first comma is returned, so a comma inside the text is
                ' kept.
                Return sStatus.Substring(sStatus.IndexOf(","c) + 1)
            End If
            ' A status of "2" or above (done, error, aborted) that is not the one awaited will not
            ' change, so the loop exits and fails at once instead of waiting 60 s. For example,
            ' awaiting 2 while the reply is "3,..." exits here, because "3,..." >= "2" as strings.
            If sStatus >= "2" Then Exit Do
            Thread.Sleep(100)
        Loop
        ' The failure message carries the last reply, which shows the state the request ended in.
        Throw New Xunit.Sdk.XunitException("Request " & iRequestID & " is """ & sStatus & """, not " & iStatus)
    End Function

    Private Function WaitForRequest(ByVal iRequestID As Integer, ByVal eStatus As enumRequestStatus) As CRequest
        Dim dtEnd As Date = Date.UtcNow.AddSeconds(60)
        Do
            ' The request is read straight from the manager, with no session or packet involved.
            Dim clsRequest As CRequest = mclsManager.GetRequestById(iRequestID)
            If clsRequest.Status = eStatus Then Return clsRequest
            ' The deadline is checked only after a read, so there is always at least one read.
            ' Unlike WaitForStatus, a different final status keeps the loop waiting until the 60 s
            ' are up.
            If Date.UtcNow > dtEnd Then Throw New Xunit.Sdk.XunitException("Request " & iRequestID & " is " & clsRequest.Status.ToString())
            Thread.Sleep(100)
        Loop
    End Function

    ''' <summary>The service's first worker that matches, waited for.</summary>
    Private Function WaitForWorker(ByVal fnMatch As Func(Of CWorkerStatus, Boolean)) As CWorkerStatus
        Dim dtEnd As Date = Date.UtcNow.AddSeconds(60)
        Do
            ' FirstOrDefault returns Nothing while no worker matches, so the loop keeps polling.
            Dim clsWorker As CWorkerStatus = mclsManager.GetWorkerStatus().FirstOrDefault(fnMatch)
            If clsWorker IsNot Nothing Then Return clsWorker
            ' When time runs out, the failure message does not say which condition was not met.
            If Date.UtcNow > dtEnd Then Throw New Xunit.Sdk.XunitException("No worker matches")
            Thread.Sleep(100)
        Loop
    End Function

#End Region

End Class
