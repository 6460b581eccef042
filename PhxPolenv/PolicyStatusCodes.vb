''' <summary>
''' One-letter policy status codes: active, inactive and future.
''' </summary>
Public Class PolicyStatusCodes
  Public Const Active As String = "A"
  Public Const Inactive As String = "I"
  Public Const Future As String = "F"
End Class
