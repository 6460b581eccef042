''' <summary>
''' One-letter type codes: "C" for commercial, "P" for personal.
''' </summary>
Public Class LOBTypeCodes
  Public Const Commercial = "C"
  Public Const Personal = "P"
End Class
