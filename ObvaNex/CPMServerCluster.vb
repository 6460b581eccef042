Imports System.Collections.Generic
Imports System.Threading
Imports MelviVan

''' <summary>
''' Fans each IPMServer call out to one proxy per row of PMWorkerServer, so callers see the cluster
''' as a single server.
''' </summary>
Friend Class CPMServerCluster
  Implements IPMServer

  Private mclsDatabase As CDatabase
  Private mclsServerMap As IDictionary(Of Int32, IPMServer)
  Private mclsLog As New CLog(Me.GetType())
  Private mclsThread As Thread
  ''' <summary>
  ''' Set by every ReleaseQueue call and cleared at the start of each pass, so a call made during a
  ''' pass causes one more pass.
  ''' </summary>
  Private mbReleaseQueuePending As Boolean
  Private ReadOnly mobjThreadLock As New Object()


  'The cluster starts by retrieving all server proxies from the database
  Public Sub New(ByVal clsDatabase As CDatabase)
    mclsDatabase = clsDatabase
    mclsServerMap = New Dictionary(Of Int32, IPMServer)()
    RefreshServers()
  End Sub
  Public Sub ReleaseQueue() Implements IPMServer.ReleaseQueue
    'We use a releaseQueuePending variable so that we can set that to true as many times as we want,
    'so that we don't do something, only to needlessly release the queue again.
    SyncLock mobjThreadLock
      mbReleaseQueuePending = True
      ' Only one release thread runs at a time; later calls just set the flag, and the running
      ' thread picks it up.
      If mclsThread Is Nothing Then
        mclsThread = New Thread(AddressOf ReleaseQueueThreadMain)
        mclsThread.Start()
      End If
    End SyncLock
  End Sub

  ''' <summary>
  ''' Clears the pending flag and returns True when another pass is needed; otherwise clears the
  ''' thread field under the same lock, so the next ReleaseQueue call starts a new thread.
  ''' </summary>
  Private Function ContinueReleasePass() As Boolean
    SyncLock mobjThreadLock
      If mbReleaseQueuePending Then
        mbReleaseQueuePending = False
        Return True
      End If
      mclsThread = Nothing
      Return False
    End SyncLock
  End Function

  Private Sub ReleaseQueueThreadMain()
    Dim clsServer As IPMServer
    Dim clsEx As Exception
    ' RefreshServers takes the same lock on the map, so it runs before this thread holds it.
    RefreshServers()

    SyncLock mclsServerMap

      ' Repeats until no call arrived during the last pass, so the last ReleaseQueue call is
      ' always followed by a full pass.
      While ContinueReleasePass()

        For Each clsServer In mclsServerMap.Values
          If clsServer.IsOnline = True Then
            Try
              'Tell the servers to release the queue
              clsServer.ReleaseQueue()
            Catch clsEx
              ' A failure on one server is logged and does not stop the others from being told.
              mclsLog.LogError("Could not tell a process manager server to release the queue.", clsEx)
            End Try
          End If
        Next
      End While

    End SyncLock

  End Sub

  ''' <summary>
  ''' Offline servers are skipped; with none online the result is an empty list.
  ''' </summary>
  Public Function GetWorkerStatus() As IList(Of CWorkerStatus) Implements IPMServer.GetWorkerStatus
    'Aggregates the status from all process manager servers
    Dim clsProxieStatuses As New List(Of CWorkerStatus)
    Dim clsStatusSet As IList(Of CWorkerStatus)
    Dim clsProxy As IPMServer

    RefreshServers()

    SyncLock mclsServerMap
      For Each clsProxy In mclsServerMap.Values
        If clsProxy.IsOnline = True Then
          'Retrieve the status and add it to the aggregate set
          clsStatusSet = clsProxy.GetWorkerStatus
          clsProxieStatuses.AddRange(clsStatusSet)
        End If
      Next
    End SyncLock

    Return clsProxieStatuses
  End Function

  ''' <summary>
  ''' Does not refresh; an unknown server ID returns Nothing, and the server ID is passed on to that
  ''' proxy.
  ''' </summary>
  Public Function GetWorkerStackTrace(iServerID As Integer, iWorkerID As Integer) As StackTrace Implements IPMServer.GetWorkerStackTrace
    Dim clsProxy As IPMServer = Nothing

    If mclsServerMap.TryGetValue(iServerID, clsProxy) = True Then
      Return clsProxy.GetWorkerStackTrace(iServerID, iWorkerID)
    Else
      Return Nothing
    End If

  End Function

  ''' <summary>
  ''' Servers are tried in map order. Returns False when no server is online or none could abort the
  ''' request.
  ''' </summary>
  Public Function AbortRequest(ByVal iRequestId As Integer) As Boolean Implements IPMServer.AbortRequest
    'Tries to abort request with each process manager.
    'Stops when one successfully aborts it.

    RefreshServers()

    Dim clsServer As IPMServer
    Dim bSuccess As Boolean
    SyncLock mclsServerMap
      For Each clsServer In mclsServerMap.Values
        If (clsServer.IsOnline = True) Then
          'Try the abort
          bSuccess = clsServer.AbortRequest(iRequestId)

          'If it succeeeded, stop trying
          If (bSuccess = True) Then
            Exit For
          End If
        End If
      Next
    End SyncLock

    Return bSuccess

  End Function

  ''' <summary>
  ''' True as soon as one proxy reports online. Each check may change that proxy's offline state.
  ''' </summary>
  Public ReadOnly Property IsOnline() As Boolean Implements IPMServer.IsOnline
    Get
      Dim clsServer As IPMServer

      RefreshServers()

      SyncLock mclsServerMap
        For Each clsServer In mclsServerMap.Values
          If clsServer.IsOnline = True Then
            Return True
          End If
        Next
      End SyncLock

      Return False
    End Get
  End Property

  Private Sub RefreshServers()
    'Creates additional proxies and removes dead ones
    SyncLock mclsServerMap
      CPMServerProxy.Refresh(mclsDatabase, mclsServerMap)
    End SyncLock
  End Sub

End Class
