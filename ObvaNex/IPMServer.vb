' The contract a queue server exposes: worker status and stack traces, request abort, queue
' release and online state.
Imports System.Runtime.Remoting 

Public Interface IPMServer
    Sub ReleaseQueue()
    Function GetWorkerStatus() As IList(Of CWorkerStatus)
    Function GetWorkerStackTrace(ByVal iServerID As Int32, ByVal iWorkerID As Int32) As StackTrace
    Function AbortRequest(ByVal iRequestId As Integer) As Boolean
    ReadOnly Property IsOnline() As Boolean
End Interface
