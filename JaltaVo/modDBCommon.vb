' Holds shared recordset helpers: one makes an empty read-only, forward-only ADO recordset with a
' client cursor, and the other fetches the node definition recordset from a late-bound policy
' configuration object.
Imports ADODB

Module modDBCommon

   Public Function NewRecordset() As ADODB.Recordset
      Dim rsTemp As ADODB.Recordset
      rsTemp = New ADODB.Recordset

      ' A client-side cursor lets the recordset keep its rows after it is disconnected from its
      ' connection.
      rsTemp.CursorLocation = ADODB.CursorLocationEnum.adUseClient
      rsTemp.LockType = ADODB.LockTypeEnum.adLockReadOnly
      rsTemp.CursorType = ADODB.CursorTypeEnum.adOpenForwardOnly

      NewRecordset = rsTemp

   End Function

   Public Function GetNodeDef(ByVal clsPolConfig As Object) As ADODB.Recordset

      GetNodeDef = clsPolConfig.GetNodeDef()

   End Function

End Module
' ************************************************************************************************
'
' Name:          modDBCommon
' Description:   This module contains common XSET/XSETData functions
'
' ************************************************************************************************
