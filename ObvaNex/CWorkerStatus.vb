''' <summary>
''' Holds a snapshot of one worker thread: its state, its server, and the request it is handling,
''' with that request's status, text, function name and last update time. It is a plain data holder
''' marked Serializable, so it can be serialized, for example when IPMServer.GetWorkerStatus returns
''' a list of them.
''' </summary>
<Serializable()>
Public Class CWorkerStatus
	Private miServerID As Int32
	Private miWorkerID As Int32
	Private miRequestID As Int32
	Private meWorkerState As enumWorkerThreadState
	Private msServer As String
	Private meRequestStatus As enumRequestStatus
	Private msRequestStatusText As String
	Private msRequestFunctionName As String
	Private mdtRequestLastUpdateTime As Date

	''' <summary>
	''' Sets only the worker id, request id and worker state. ServerID, Server and the request
	''' details keep their defaults (0 or Nothing) until set through the properties.
	''' </summary>
	Public Sub New(ByVal iWorkerID As Integer, ByVal iRequestID As Integer, ByVal eWorkerState As enumWorkerThreadState)
		miWorkerID = iWorkerID
		miRequestID = iRequestID
		meWorkerState = eWorkerState
	End Sub

	Public Property ServerID() As Int32
		Get
			Return miServerID
		End Get
		Set(ByVal value As Int32)
			miServerID = value
		End Set
	End Property

	Public Property WorkerID() As Int32
		Get
			Return miWorkerID
		End Get
		Set(ByVal value As Int32)
			miWorkerID = value
		End Set
	End Property

	Public Property RequestID() As Int32
		Get
			Return miRequestID
		End Get
		Set(ByVal value As Int32)
			miRequestID = value
		End Set
	End Property

	Public Property WorkerState() As enumWorkerThreadState
		Get
			Return meWorkerState
		End Get
		Set(ByVal value As enumWorkerThreadState)
			meWorkerState = value
		End Set
	End Property

	Public Property Server() As String
		Get
			Return msServer
		End Get
		Set(ByVal value As String)
			msServer = value
		End Set
	End Property

	Public Property RequestFunctionName() As String
		Get
			Return msRequestFunctionName
		End Get
		Set(ByVal value As String)
			msRequestFunctionName = value
		End Set
	End Property

	Public Property RequestStatus() As enumRequestStatus
		Get
			Return meRequestStatus
		End Get
		Set(ByVal value As enumRequestStatus)
			meRequestStatus = value
		End Set
	End Property

	Public Property RequestStatusText() As String
		Get
			Return msRequestStatusText
		End Get
		Set(ByVal value As String)
			msRequestStatusText = value
		End Set
	End Property

    Public Property RequestLastUpdateTime() As Date
        Get
            Return mdtRequestLastUpdateTime
        End Get
        Set(ByVal value As Date)
            mdtRequestLastUpdateTime = value
        End Set
    End Property

End Class
