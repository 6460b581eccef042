''' <summary>
''' Edit state of an item: unmodified (0), new, modified or deleted (3).
''' </summary>
Public Enum enumFunctionStatus
  fsUnmodified
  fsNew
  fsModified
  fsDeleted
End Enum
