''' <summary>
''' Integer codes for a policy insert: -1 locked by another, 0 not locked, 1 success.
''' </summary>
Public Class InsertPolicyResult
  Public Const LockedByOther As Integer = -1
  Public Const NotLocked As Integer = 0
  Public Const Success As Integer = 1
End Class
