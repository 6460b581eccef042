''' <summary>
''' AL3 file import outcomes; the success-with-warnings value is 7, after aborted.
''' </summary>
Public Enum enumImportAL3PolicyFileResults
  ipfVerificationError
  ipfQueryNaicConfirm
  ipfProcessingError
  ipfPolicyLockedError
  ipfSuccessAllProcessed
  ipfSuccessSomeProcessed
  ipfImportAborted
  ipfSuccessAllProcessedHasWarnings
End Enum
