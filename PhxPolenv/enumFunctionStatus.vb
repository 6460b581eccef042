' Edit states for a weblink function; SaveFunctions deletes fsDeleted ones and resets the rest to
' fsUnmodified.
Option Explicit On
Option Strict On

Public Enum enumFunctionStatus
    fsUnmodified
    fsModified
    fsNew
    fsDeleted
End Enum
