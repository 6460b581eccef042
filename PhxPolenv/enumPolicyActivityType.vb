''' <summary>
''' Activity results numbered from 1 to 4; ptWarning equals ipWarn, and ptError and ptCriticalError
''' both equal ipFail (3).
''' </summary>
Public Enum enumPolicyActivityType
  ipSuccess = 1
  ipWarn
  ipFail
  ipDebug
  ptWarning = ipWarn
  ptError = ipFail
  ptCriticalError = ipFail
End Enum
