''' <summary>
''' Get or post method selector, valued 0 and 1.
''' </summary>
Public Enum enumMethodType
  mtGet
  mtPost
End Enum
