''' <summary>
''' Used by the server to send status info back to the client.
''' </summary>
<CLSCompliant(True)>
Public Interface ITaskStatusNotify

	''' <summary>
	''' Number of times the client asked to abort.
	''' </summary>
	ReadOnly Property AbortRequests() As Integer

	''' <summary>
	''' Update status on the client.
	''' </summary>
	Sub UpdateStatus(ByVal sStatus As String)

End Interface
