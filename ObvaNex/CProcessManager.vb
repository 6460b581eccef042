' Front end for submitting and managing requests. It owns a request queue kept in the database and
' a local file store, plus a server cluster that stands for every process manager server listed in
' the database. New requests are written to the queue first, and the cluster is then told to
' release it. Request and status lookups read the database directly, while worker status, stack
' traces and aborts of running requests go through the cluster.
Imports System.Collections.Generic
Imports MelviVan

Public Class CProcessManager
  Private mclsDatabase As CDatabase
  Private mclsFileStore As IFileStore
  Private mclsQueue As CRequestQueue
  Private mclsPMServer As IPMServer

  ''' <summary>
  ''' The queue and the request lookups share one file store rooted at sDataPath, and the cluster
  ''' loads its server list from the database right away.
  ''' </summary>
  Public Sub New(ByVal clsDatabase As CDatabase, ByVal sDataPath As String)
    mclsDatabase = clsDatabase
    mclsFileStore = New CLocalFileStore(sDataPath)
    mclsQueue = New CRequestQueue(clsDatabase, mclsFileStore)

    mclsPMServer = New CPMServerCluster(clsDatabase)

  End Sub

  Public ReadOnly Property FileStore() As IFileStore
    Get
      Return mclsFileStore
    End Get
  End Property

  Public ReadOnly Property Queue() As CRequestQueue
    Get
      Return mclsQueue
    End Get
  End Property

  Public Function AddRequest(ByVal clsRequest As CRequest, ByVal bIgnoreDeadQueue As Boolean, ByVal bDeferQueueRelease As Boolean) As Integer
    Dim bOnline As Boolean = False
    Dim iWorkerID = 0

    ' The liveness check refreshes the cluster's server list from the database and probes the
    ' servers until one answers, so it costs round trips. Passing bIgnoreDeadQueue as True skips
    ' the check and lets a request be queued even when no server is running.
    If bIgnoreDeadQueue = False Then
      bOnline = mclsPMServer.IsOnline()
      If bOnline = False Then
        Throw New ApplicationException("No Process Manager Service is available to service the request. Please contact support.")
      End If
    End If

    'Add the request to the queue, allowing the database to assign an ID.
    'Return that ID.
    AddRequest = mclsQueue.AddRequest(clsRequest)

    'Tell the process manager to release the queue.
    If bDeferQueueRelease = False Then
      ' The cluster releases the queue on a background thread, so this returns before any server
      ' has been told. Callers adding many requests can defer the release and call ReleaseQueue
      ' once at the end.
      mclsPMServer.ReleaseQueue()
    End If
  End Function

  ''' <summary>
  ''' The shorter overloads default to releasing the queue at once, and the one-argument form also
  ''' requires a live server.
  ''' </summary>
  Public Function AddRequest(ByVal clsRequest As CRequest, ByVal bIgnoreDeadQueue As Boolean) As Integer
    Return AddRequest(clsRequest, bIgnoreDeadQueue, False)
  End Function

  Public Function AddRequest(ByVal clsRequest As CRequest) As Integer
    Return AddRequest(clsRequest, False)
  End Function

  Public Function GetRequests(
      Optional ByVal iRequestId As Integer = 0,
      Optional ByVal iAgencyId As Integer = 0,
      Optional ByVal eStatusMask As enumRequestStatus = enumRequestStatus.MaskAll,
      Optional ByVal eSortOrder As CRequest.enumRequestSortOrder = CRequest.enumRequestSortOrder.Prioritized,
      Optional ByVal iMaxResults As Integer = 0
    ) As IList(Of CRequest)
    Return CRequest.Retrieve(mclsDatabase, mclsFileStore, iRequestId, iAgencyId, eStatusMask, eSortOrder, iMaxResults)
  End Function

  Public Function GetRequestInfos(
      Optional ByVal iRequestId As Integer = 0,
      Optional ByVal iAgencyId As Integer = 0,
      Optional ByVal eStatusMask As enumRequestStatus = enumRequestStatus.MaskAll,
      Optional ByVal eSortOrder As CRequest.enumRequestSortOrder = CRequest.enumRequestSortOrder.Prioritized,
      Optional ByVal iMaxResults As Integer = 0
    ) As IList(Of CRequestInfo)
    Return CRequestInfo.Retrieve(mclsDatabase, iRequestId, iAgencyId, eStatusMask, eSortOrder, iMaxResults)
  End Function

  Public Function GetRequestById(ByVal iRequestId As Integer) As CRequest
    Return CRequest.RetrieveById(mclsDatabase, mclsFileStore, iRequestId)
  End Function

  Public Function GetRequestInfoById(ByVal iRequestId As Integer) As CRequestInfo
    Return CRequestInfo.RetrieveById(mclsDatabase, iRequestId)
  End Function

  Public Function GetResults(ByVal iRequestId As Integer) As CRPCBag
    Dim clsBag As CRPCBag = Nothing

    'Retrieve the results from the request
    Dim clsRequest As CRequest = CRequest.RetrieveById(mclsDatabase, mclsFileStore, iRequestId)

    'Return the results
    If (clsRequest IsNot Nothing) Then
      clsBag = clsRequest.Results
    End If

    ' An unknown request ID yields Nothing rather than an empty bag.
    GetResults = clsBag

  End Function

  ''' <summary>
  ''' When no request has that ID, this returns False and leaves eStatus and sStatusText as the
  ''' caller passed them.
  ''' </summary>
  Public Function GetStatus(ByVal iRequestId As Integer, ByRef eStatus As enumRequestStatus, ByRef sStatusText As String) As Boolean
    'Retrieve only the status for a request.
    Dim clsRequestInfo As CRequestInfo = CRequestInfo.RetrieveById(mclsDatabase, iRequestId)

    If (clsRequestInfo IsNot Nothing) Then
      eStatus = clsRequestInfo.Status
      sStatusText = clsRequestInfo.StatusText
      GetStatus = True
    Else
      GetStatus = False
    End If
  End Function

  Public Function AbortRequest(ByVal iRequestId As Integer) As Boolean
    ' The queue is asked first. Only when it does not abort the request are the servers tried,
    ' each online one in turn, stopping at the first that reports success.
    AbortRequest = mclsQueue.AbortRequest(iRequestId)

    If AbortRequest = False Then
      AbortRequest = mclsPMServer.AbortRequest(iRequestId)
    End If
  End Function

  Public Function RequeueRequest(ByVal iRequestId As Integer) As Boolean
    'Only requeue if the request isn't running or waiting
    Dim clsRequest As CRequest = GetRequestById(iRequestId)
    ' A Waiting request is already queued and a Running one is held by a worker, so only requests
    ' in other states are reset. No release is triggered here, so call ReleaseQueue to have the
    ' servers notified.
    If clsRequest IsNot Nothing AndAlso clsRequest.Status <> enumRequestStatus.Waiting AndAlso clsRequest.Status <> enumRequestStatus.Running Then
      clsRequest.Status = enumRequestStatus.Waiting
      mclsQueue.UpdateRequest(clsRequest)
      Return True
    Else
      Return False
    End If
  End Function

  Public Function GetWorkerStatus() As IList(Of CWorkerStatus)
    Return mclsPMServer.GetWorkerStatus()
  End Function

  ''' <summary>
  ''' The cluster finds the server by ID in its current map without refreshing it, and returns
  ''' Nothing when that ID is unknown.
  ''' </summary>
  Public Function GetWorkerStackTrace(ByVal iServerID As Integer, ByVal iWorkerID As Integer) As StackTrace
    Return mclsPMServer.GetWorkerStackTrace(iServerID, iWorkerID)
  End Function

  Public Sub ReleaseQueue()
    mclsPMServer.ReleaseQueue()
  End Sub

  ''' <summary>
  ''' Statuses outside the five listed cases leave the result at 0, the same code as Waiting.
  ''' </summary>
  Public Shared Function ConvertToLegacyStatus(ByVal eStatus As enumRequestStatus) As Integer
    'For backwards compatibility with the Site SELRENOR Processing page
    Select Case eStatus
      Case enumRequestStatus.Waiting
        ConvertToLegacyStatus = 0
      Case enumRequestStatus.Running
        ConvertToLegacyStatus = 1
      Case enumRequestStatus.Success
        ConvertToLegacyStatus = 2
      Case enumRequestStatus.Error
        ConvertToLegacyStatus = 3
      Case enumRequestStatus.Aborted
        ConvertToLegacyStatus = 4
    End Select
  End Function

End Class
