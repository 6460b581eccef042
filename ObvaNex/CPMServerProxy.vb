Imports System.Collections.Generic
Imports System.Data
Imports MelviVan

''' <summary>
''' Proxies another process manager server
''' </summary>
''' <remarks>Used for process manager clustering</remarks>
Friend Class CPMServerProxy
  Implements IPMServer

  ''' <summary>
  ''' Once a proxy is marked offline it is not contacted again until this much time has passed.
  ''' </summary>
  Private miRetryTime As New TimeSpan(0, 5, 0)
  Private mclsLog As New CLog(GetType(CPMServerProxy))

  Private miID As Int32
  Private msAddress As String
  Private miPortNum As Int32
  ''' <summary>
  ''' Read from CServerSettings.ProcessManagerProxyTimeout. Here it is only used in the
  ''' warning text.
  ''' </summary>
  Private miProxyTimeout As Int32

  Private mclsRemoteServer As IPMServer
  Private mbIsOnline As Boolean
  ''' <summary>
  ''' Time of the most recent failed check, not the first one.
  ''' </summary>
  Private mdtFirstOfflineTime As DateTime

  Public ReadOnly Property ID() As Int32
    Get
      Return miID
    End Get
  End Property


  Public Property Address() As String
    Get
      Return msAddress
    End Get
    Set(bsNewValue As String)
      msAddress = bsNewValue
    End Set
  End Property


  Public Property PortNum() As Int32
    Get
      Return miPortNum
    End Get
    Set(biNewValue As Int32)
      miPortNum = biNewValue
    End Set
  End Property

  ''' <summary>
  ''' Private; proxies are only created by Retrieve and Refresh.
  ''' </summary>
  Private Sub New(ByVal iId As Int32, ByVal sAddress As String, ByVal iPortNum As Int32)
    miID = iId
    msAddress = sAddress
    miPortNum = iPortNum
    miProxyTimeout = CServerSettings.ProcessManagerProxyTimeout
    mclsRemoteServer = CType(Activator.GetObject(GetType(IPMServer), "tcp://" & sAddress & ":" & iPortNum & "/PMServer.rem"), IPMServer)
  End Sub

  Public Sub ReleaseQueue() Implements IPMServer.ReleaseQueue
    mclsRemoteServer.ReleaseQueue()
  End Sub

  Public Function GetWorkerStatus() As IList(Of CWorkerStatus) Implements IPMServer.GetWorkerStatus
    Return mclsRemoteServer.GetWorkerStatus
  End Function

  Public Function GetWorkerStackTrace(ByVal iServerID As Integer, ByVal iWorkerID As Integer) As StackTrace Implements IPMServer.GetWorkerStackTrace
    Return mclsRemoteServer.GetWorkerStackTrace(iServerID, iWorkerID)
  End Function

  Public Function AbortRequest(ByVal iRequestId As Integer) As Boolean Implements IPMServer.AbortRequest
    Return mclsRemoteServer.AbortRequest(iRequestId)
  End Function


  ''' <summary>
  ''' Builds a fresh proxy for each row, each starting with its own online state.
  ''' </summary>
  Public Shared Function Retrieve(ByVal clsDatabase As CDatabase) As IList(Of CPMServerProxy)
    Dim clsServerCol As IList(Of CPMServerProxy) = New List(Of CPMServerProxy)
    Dim clsServer As CPMServerProxy

    Using clsRecordSet As IDataReader = clsDatabase.ExecuteReader("SELECT PMWorkerServerID, Address, ListenerPortNum " & _
        "FROM PMWorkerServer")

      While clsRecordSet.Read = True
        Dim iID As Int32 = clsRecordSet.GetInt32(clsRecordSet.GetOrdinal("PMWorkerServerID"))
        Dim sAddress As String = clsRecordSet.GetString(clsRecordSet.GetOrdinal("Address"))
        Dim iPortNum As Int32 = clsRecordSet.GetInt32(clsRecordSet.GetOrdinal("ListenerPortNum"))

        'Instantiate the proxy
        clsServer = New CPMServerProxy(iID, sAddress, iPortNum)

        'Add the proxy to the collection
        clsServerCol.Add(clsServer)

      End While

    End Using

    Return clsServerCol

  End Function

  Public ReadOnly Property IsOnline() As Boolean Implements IPMServer.IsOnline
    Get
      Dim clsEx As Exception

      ' A new proxy has mbIsOnline False and mdtFirstOfflineTime at DateTime.MinValue, so the
      ' first read contacts the server. If the server was marked offline at time T, reads before T
      ' plus 5 minutes return False without contacting it.
      If (mbIsOnline = False) AndAlso ((Date.Now - mdtFirstOfflineTime) > miRetryTime) Then
        'Been a while
        mbIsOnline = True
      End If

      If (mbIsOnline = True) Then
        Try
          'Try to see if the remote server is online
          mbIsOnline = mclsRemoteServer.IsOnline

        Catch clsEx
          mclsLog.LogWarn("Process Manager on '" & msAddress & "' could not be contacted within the timeout value of " & miProxyTimeout & "ms.", clsEx)

          'If there were any hickups then consider it offline
          mbIsOnline = False
        End Try

        ' Reset on every failed check, so the 5 minute wait always counts from the latest failure.
        If (mbIsOnline = False) Then
          'For the first time we found out it's offline. Keep track of the time.
          'We will consider retrying to see whether the server is back up after a set amount of time.
          mdtFirstOfflineTime = Date.Now
        End If
      End If

      Return mbIsOnline

    End Get
  End Property

  ''' <summary>
  ''' Brings the map in line with PMWorkerServer. Existing proxies keep their offline state, and an
  ''' address or port change for an existing ID is not picked up. Callers hold the lock on the map.
  ''' </summary>
  Public Shared Sub Refresh(ByVal clsDatabase As CDatabase, ByVal clsServerMap As IDictionary(Of Int32, IPMServer))
    'Create additional proxies an remove dead ones
    Dim clsServer As CPMServerProxy = Nothing

    'Create an unordered hash set..
    Dim clsServersToRemove As New Dictionary(Of Int32, IPMServer)()

    'Make a shallow-copy of the current contents of the server map
    'A shallow map is any servers in the server map that we're not going to remove
    For Each clsPair As KeyValuePair(Of Int32, IPMServer) In clsServerMap
      ' Starts by assuming every current entry is to be removed.
      clsServersToRemove.Add(clsPair.Key, clsPair.Value)
    Next

    'A live result set
    Using clsRecordSet As IDataReader = clsDatabase.ExecuteReader("SELECT PMWorkerServerID, Address, ListenerPortNum " & _
                                                                  "FROM PMWorkerServer")
      'Start enumerating 
      While clsRecordSet.Read()
        ' IDs still in the table are taken off the removal list below.
        Dim iServerID As Int32 = clsRecordSet.GetInt32(clsRecordSet.GetOrdinal("PMWorkerServerID"))

        'If the server map already has a proxy for a server ID, retain it
        If clsServerMap.TryGetValue(iServerID, clsServer) = True Then
          'This server ID is also on our list of current running servers. 
          'Remove it from our list of servers to remove as we want to retain it.
          clsServersToRemove.Remove(iServerID)
        Else
          'The current query carried a server that we didn't have before
          Dim sAddress As String = clsRecordSet.GetString(clsRecordSet.GetOrdinal("Address"))
          ' Duplicate IDs in the result set keep the first proxy, because the second row finds it
          ' in the map.
          Dim iPortNum As Int32 = clsRecordSet.GetInt32(clsRecordSet.GetOrdinal("ListenerPortNum"))

          'Instantiate the proxy
          clsServer = New CPMServerProxy(iServerID, sAddress, iPortNum)

          'Add the newly created proxy
          clsServerMap.Add(iServerID, clsServer)
        End If
      End While
    End Using

    'Remove the servers that are no longer on our list.
    For Each clsPair As KeyValuePair(Of Int32, IPMServer) In clsServersToRemove
      ' Loops over the copy, so the map can be changed while iterating.
      clsServerMap.Remove(clsPair.Key)
    Next

  End Sub

End Class
