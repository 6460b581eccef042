''' <summary>
''' Per-policy import outcomes: the errors run from 0 to 3, then the success values are 4 and 5.
''' </summary>
Public Enum enumImportAL3PolicyResults
  ipVerificationError
  ipQueryNaicConfirm
  ipProcessingError
  ipPolicyLockedError
  ipSuccess
  ipSuccessWithWarnings
End Enum
