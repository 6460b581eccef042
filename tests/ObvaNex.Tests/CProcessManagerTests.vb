''' <summary>
''' The queue calls that run without a worker service, on PMRequest in the stand-in's PHXSYS.
''' </summary>
Public Class CProcessManagerTests
    Private mclsManager As CProcessManager
    Private msDataPath As String

    Public Sub New()
        CTestEnvironment.Init()
        msDataPath = CTestEnvironment.NewFolder()
        ' Each test gets its own data folder. The PHXSYS database on the SQL server process is
        ' shared for the whole run.
        mclsManager = New CProcessManager(New CDatabase("sa", "test", CTestEnvironment.SqlServerAddress(), "PHXSYS"), msDataPath)
    End Sub

    <Fact>
    Public Sub QueueAddsReportsAbortsAndRequeues()
        Dim clsRequest As CRequest = CRequestBuilder.CreateDesktopPMRequest(1, 1, 2, "SELECT 1")
        clsRequest.Priority = 100
        ' The plain call throws ApplicationException for this request. The overload with True
        ' accepts the same request and returns its new id.
        Assert.Throws(Of ApplicationException)(Function() mclsManager.AddRequest(clsRequest))
        Dim iId As Integer = mclsManager.AddRequest(clsRequest, True)

        Dim clsStored As CRequest = mclsManager.GetRequestById(iId)
        Assert.Equal("SELRENORTasks.CDesktopPMTask", clsStored.FunctionName)
        Assert.Equal("SELECT 1", clsStored.Parameters.GetString())
        Assert.Contains(mclsManager.GetRequests(iAgencyId:=1, eStatusMask:=enumRequestStatus.Waiting), Function(r) r.ID = iId)
        Assert.Contains(mclsManager.GetRequestInfos(iAgencyId:=1), Function(r) r.ID = iId AndAlso r.RequestTime = r.RequestTimeUTC)
        Assert.Empty(mclsManager.GetRequestInfos(iAgencyId:=5))

        Dim eStatus As enumRequestStatus
        Dim sText As String = Nothing
        ' Aborting a waiting request succeeds once. The second attempt returns False because the
        ' request is no longer waiting.
        Assert.True(mclsManager.AbortRequest(iId))
        Assert.True(mclsManager.GetStatus(iId, eStatus, sText))
        Assert.Equal(enumRequestStatus.Aborted, eStatus)
        Assert.Equal("Request was aborted before it was started", sText)
        Assert.False(mclsManager.AbortRequest(iId))

        ' Requeue works on the aborted request once. The repeat fails because the request is
        ' waiting again, and an id that does not exist fails too.
        Assert.True(mclsManager.RequeueRequest(iId))
        Assert.False(mclsManager.RequeueRequest(iId))
        Assert.False(mclsManager.RequeueRequest(iId + 1000))
        ' The requeued request is the one reserved. Reserving marks it Running and records the
        ' worker name as AssignedServer.
        Dim clsNext As CRequest = mclsManager.Queue.ReserveNextRequest("worker1")
        Assert.Equal(iId, clsNext.ID)
        Assert.Equal(enumRequestStatus.Running, clsNext.Status)
        Assert.Equal("worker1", clsNext.AssignedServer)
    End Sub

    <Fact>
    Public Sub LargeParametersGoToTheFileStore()
        ' This gives 5001 bytes (indices 0 to 5000). The last byte is non-zero, so a read that
        ' stops short would differ.
        Dim baXSet(5000) As Byte
        baXSet(5000) = 7
        Dim clsRequest As CRequest = CRequestBuilder.CreatePrintAcordRequest(5, 1, 2, baXSet, Nothing)
        ' With the third argument True, parameters this large go to Request_<id>_Parameters.dat in
        ' the data folder instead of the row.
        Dim iId As Integer = mclsManager.AddRequest(clsRequest, True, True)

        Assert.True(File.Exists(Path.Combine(msDataPath, "Request_" & iId & "_Parameters.dat")))
        Dim clsStored As CRequest = mclsManager.GetRequestById(iId)
        Assert.Equal(enumRequestStatus.Waiting, clsStored.Status)
        ' The byte array is read back whole from the file, and no recordset follows it in the bag.
        Assert.Equal(baXSet, clsStored.Parameters.GetByteArray())
        Assert.Null(clsStored.Parameters.GetRecordSet())
    End Sub

    <Fact>
    Public Sub UnreadableParametersFileIsNotTakenForAnEmptyBag()
        Dim clsRequest As CRequest = CRequestBuilder.CreatePrintAcordRequest(5, 1, 2, New Byte(5000) {}, Nothing)
        clsRequest.Priority = 200
        Dim iId As Integer = mclsManager.AddRequest(clsRequest, True, True)
        ' Deleting the file leaves the request row pointing at a parameter store that cannot be
        ' read.
        File.Delete(Path.Combine(msDataPath, "Request_" & iId & "_Parameters.dat"))

        ' Reading and reserving both raise an IOException instead of handing back an empty
        ' parameter bag.
        Assert.ThrowsAny(Of IOException)(Function() mclsManager.GetRequestById(iId))
        Assert.ThrowsAny(Of IOException)(Function() mclsManager.Queue.ReserveNextRequest("worker1"))
        Dim eStatus As enumRequestStatus
        Dim sText As String = Nothing
        ' After the failed read the request's status is Error.
        Assert.True(mclsManager.GetStatus(iId, eStatus, sText))
        Assert.Equal(enumRequestStatus.Error, eStatus)
    End Sub

    <Fact>
    Public Sub ParametersUnderTheThresholdStayInTheDatabase()
        Dim clsInner As New CRPCBag
        ' A nested bag of 2,496 characters keeps the whole parameter set below the file-store
        ' threshold, so no .dat file is written.
        clsInner.AddString(New String("x"c, 2496))
        Dim clsRequest As CRequest = CRequestBuilder.CreateDesktopPMRequest(6, 1, 2, "SELECT 1")
        clsRequest.Parameters.AddPropertyBag(clsInner)
        Dim iId As Integer = mclsManager.AddRequest(clsRequest, True)

        Assert.False(File.Exists(Path.Combine(msDataPath, "Request_" & iId & "_Parameters.dat")))
        Dim clsStored As CRequest = mclsManager.GetRequestById(iId)
        Assert.Equal("SELECT 1", clsStored.Parameters.GetString())
        ' The nested bag comes back after the string with its full length.
        Assert.Equal(2496, clsStored.Parameters.GetPropertyBag().GetString().Length)
    End Sub
End Class
