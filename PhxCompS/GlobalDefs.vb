' Declares module-wide string constants holding the names UpdatedBy, UpdatedTs, AddedBy and
' AddedTs.
Option Explicit On
Option Strict On

Module GlobalDefs

    Public Const UPDATEDBY As String = "UpdatedBy"
    Public Const UPDATEDTS As String = "UpdatedTs"
    Public Const ADDEDBY As String = "AddedBy"
    Public Const ADDEDTS As String = "AddedTs"


End Module
