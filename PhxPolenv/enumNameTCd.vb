''' <summary>
''' Name type codes: Unknown is 0, followed by personal, commercial, family and generic.
''' </summary>
Public Enum enumNameTCd
  Unknown
  Personal
  Commercial
  Family
  Generic
End Enum
