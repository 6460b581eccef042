''' <summary>
''' How a policy was matched: None is 0, followed by exact, previous-term, assign-logic and three
''' SmartMatch values.
''' </summary>
Public Enum enumPolicyMatchTypes
  None
  ExactMatch
  PreviousTermMatch
  AssignLogicMatch
  SmartMatch1
  SmartMatch2
  SmartMatch3
End Enum
