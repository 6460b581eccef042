' Declares enumerations for process priority, status and result codes, session states, performance
' counters, file types and file open state.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports MelviVan.CDatabase
Imports PHXPolicyCfg

Public Enum enumPMPriorities
	pmPriorityNormal = 0
	pmPriorityTimed = 1
	pmPriorityHigh = 2
End Enum

Public Enum enumPMStatusCodes
	''' <summary>
	''' The only negative status value; all other statuses run from 0 to 5.
	''' </summary>
	pmStatusInvalidProcessID = -1
	pmStatusPending = 0
	pmStatusActive = 1
	pmStatusFinished = 2
	pmStatusError = 3
	pmStatusAborted = 4
	pmStatusRequeuing = 5
End Enum

Public Enum enumPMResults
	''' <summary>
	''' Each result is a distinct power of two, so results can be combined with Or and still be told
	''' apart, e.g. Pending Or AOK = 9.
	''' </summary>
	pmResultPending = 1
	pmResultCritical = 2
	pmResultLarge = 4
	pmResultAOK = 8
End Enum


Public Enum enumSMSessionStatus
	smSessionStatusActive = 1
	smSessionStatusWaiting = 2
	smSessionStatusCached = 3
	''' <summary>
	''' All is a separate value 4, not the union of the others (1 Or 2 Or 3 = 3).
	''' </summary>
	smSessionStatusAll = 4
End Enum


Public Enum enumSMPerformanceCounters
	smPerformanceNetworkTraffic = 1
	smPerformanceLogInRequests = 2
	smPerformanceAvgResponseTime = 3
	smPerformanceAvgRequestSize = 4
	smPerformanceAvgResponseSize = 5
End Enum

Public Enum enumSMFileTypes
	smFileTypeSQLErrorLog = 1
	smFileTypeSQLAgentLog = 2
	smFileTypePHXObjects = 3
	smFileTypeTFiles = 4
	smFileTypeServerFiles = 5
	smFileTypeConfigFiles = 6
	smFileTypeIPConfig = 7
End Enum

Public Enum enumSMFileStatus
	smFileStatusClosed = 1
	smFileStatusOpen = 2
End Enum
