' Contract for processing one imported AL3 policy, defaulting the activity to import and returning
' an import result code.
Imports SIL = ZENNEZO
<CLSCompliant(False)> _
Public Interface IImportLogic
  Function Process(ByVal clsPolicy As SIL.CAL3PolicyInfo, Optional ByVal iEntityID As Integer = 0, Optional ByVal iBranchID As Integer = 0, Optional ByVal eActivityStatus As enumPolActivity = enumPolActivity.paImport, Optional ByVal bIsDownload As Boolean = False) As enumImportAL3PolicyResults
End Interface
