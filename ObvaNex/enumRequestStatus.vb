''' <summary>
''' Request statuses are separate bits that masks combine; MaskAll (31) leaves out NotReady.
''' </summary>
Public Enum enumRequestStatus
	Waiting = 1
	Running = 2
	Success = 4
	[Error] = 8
	Aborted = 16
	NotReady = 32
	MaskAll = 31
End Enum

Public Enum enumWorkerThreadState
	Idle
	Running
	Crashed
	Offline
End Enum
