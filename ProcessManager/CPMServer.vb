Imports System.Collections
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp

''' <summary>
''' The service's IPMServer, served at tcp://Address:ListenerPortNum/PMServer.rem of its
''' PMWorkerServer row (the row whose Address is the registry value ProcessManagerListenerAddress),
''' where CPMServerProxy reaches it. It holds the workers, wakes them for ReleaseQueue and opens the
''' agencies that their tasks run in.
''' </summary>
Public Class CPMServer
    Inherits MarshalByRefObject
    Implements IPMServer

    ''' <summary>The object's name on the channel; CPMServerProxy asks for the same.</summary>
    Public Const OBJECT_URI As String = "PMServer.rem"

    Private mclsAgencies As CAgencyFactory
    Private miServerID As Integer
    Private msAddress As String
    Private miPort As Integer
    Private mclsWorkers As New List(Of CWorker)
    ''' <summary>
    ''' Counts the ReleaseQueue calls: a worker that found the queue empty waits until it changes.
    ''' </summary>
    Private miReleaseCount As Integer
    Private mbStopping As Boolean
    Private ReadOnly mobjLock As New Object

    Public Sub New(ByVal clsAgencies As CAgencyFactory)
        mclsAgencies = clsAgencies
        msAddress = If(CServerSettings.ProcessManagerListenerAddress, "")
        Using clsReader As IDataReader = clsAgencies.SystemDatabase.ExecuteReader( _
                "SELECT PMWorkerServerID, ListenerPortNum FROM PMWorkerServer WHERE Address = @Address", _
                New String() {"@Address"}, New Object() {msAddress})
            If Not clsReader.Read() Then
                Throw New ApplicationException("No PMWorkerServer row has the address '" & msAddress & "' (ProcessManagerListenerAddress).")
            End If
            miServerID = clsReader.GetInt32(0)
            miPort = clsReader.GetInt32(1)
        End Using

        For iWorkerID As Integer = 1 To CServerSettings.ProcessManagerWorkerCount
            mclsWorkers.Add(New CWorker(Me, iWorkerID))
        Next
    End Sub

    Public ReadOnly Property ServerID() As Integer
        Get
            Return miServerID
        End Get
    End Property

    ''' <summary>Address:port; the queue's AssignedServer of the requests it runs.</summary>
    Public ReadOnly Property Name() As String
        Get
            Return msAddress & ":" & miPort
        End Get
    End Property

    Friend ReadOnly Property Queue() As CRequestQueue
        Get
            Return mclsAgencies.ProcessManager.Queue
        End Get
    End Property

    ''' <summary>The agency of a request; the factory opens each agency once.</summary>
    Friend Function GetAgency(ByVal iAgencyID As Integer) As CAgency
        Dim clsAgency As CAgency
        SyncLock mclsAgencies
            clsAgency = mclsAgencies.GetAgency(iAgencyID)
        End SyncLock
        If clsAgency Is Nothing Then Throw New ApplicationException("Agency " & iAgencyID & " is not in RegServers.")
        Return clsAgency
    End Function

    ''' <summary>Serves IPMServer on the channel and starts the workers.</summary>
    Public Sub Start()
        Dim clsProperties As New Hashtable
        clsProperties("name") = "PMServer"
        clsProperties("port") = miPort
        clsProperties("bindTo") = msAddress
        ChannelServices.RegisterChannel(New TcpServerChannel(clsProperties, Nothing), False)
        RemotingServices.Marshal(Me, OBJECT_URI)

        For Each clsWorker As CWorker In mclsWorkers
            clsWorker.Start()
        Next
    End Sub

    ''' <summary>Wakes the waiting workers to stop, aborts the running tasks and waits for them.</summary>
    Public Sub [Stop]()
        SyncLock mobjLock
            mbStopping = True
            Monitor.PulseAll(mobjLock)
        End SyncLock
        For Each clsWorker As CWorker In mclsWorkers
            clsWorker.AbortTask()
        Next
        For Each clsWorker As CWorker In mclsWorkers
            clsWorker.Join(2 * CServerSettings.ProcessManagerWorkerAbortTimeout)
        Next
    End Sub

    Friend ReadOnly Property Stopping() As Boolean
        Get
            Return mbStopping
        End Get
    End Property

    Friend ReadOnly Property ReleaseCount() As Integer
        Get
            SyncLock mobjLock
                Return miReleaseCount
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Waits until ReleaseQueue is called after iReleaseCount was read; False when the service stops.
    ''' </summary>
    Friend Function WaitForRelease(ByVal iReleaseCount As Integer) As Boolean
        SyncLock mobjLock
            While miReleaseCount = iReleaseCount AndAlso Not mbStopping
                Monitor.Wait(mobjLock)
            End While
            Return Not mbStopping
        End SyncLock
    End Function

#Region " IPMServer "

    ''' <summary>
    ''' Wakes the workers to reserve what is waiting, and starts the crashed ones again.
    ''' </summary>
    Public Sub ReleaseQueue() Implements IPMServer.ReleaseQueue
        SyncLock mobjLock
            miReleaseCount += 1
            Monitor.PulseAll(mobjLock)
        End SyncLock
        For Each clsWorker As CWorker In mclsWorkers
            clsWorker.Start()
        Next
    End Sub

    Public Function GetWorkerStatus() As IList(Of CWorkerStatus) Implements IPMServer.GetWorkerStatus
        Dim clsStatuses As New List(Of CWorkerStatus)
        For Each clsWorker As CWorker In mclsWorkers
            clsStatuses.Add(clsWorker.GetStatus())
        Next
        Return clsStatuses
    End Function

    ''' <summary>
    ''' Where the worker's task last reported its status, or where it crashed; Nothing for another
    ''' server's ID, an unknown worker or an idle one.
    ''' </summary>
    Public Function GetWorkerStackTrace(ByVal iServerID As Integer, ByVal iWorkerID As Integer) As StackTrace Implements IPMServer.GetWorkerStackTrace
        If iServerID <> miServerID OrElse iWorkerID < 1 OrElse iWorkerID > mclsWorkers.Count Then Return Nothing
        Return mclsWorkers(iWorkerID - 1).StackTrace
    End Function

    ''' <summary>False when no worker runs the request.</summary>
    Public Function AbortRequest(ByVal iRequestId As Integer) As Boolean Implements IPMServer.AbortRequest
        For Each clsWorker As CWorker In mclsWorkers
            If clsWorker.Abort(iRequestId) Then Return True
        Next
        Return False
    End Function

    Public ReadOnly Property IsOnline() As Boolean Implements IPMServer.IsOnline
        Get
            Return Not mbStopping
        End Get
    End Property

#End Region

    ''' <summary>Served for as long as the service runs.</summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

End Class
