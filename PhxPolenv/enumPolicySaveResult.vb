''' <summary>
''' The Result of a policy header insert or update as SavePolicy reads it: epSaved is the success
''' code of InsertPolicyResult; epExists (the policy already exists) and epCancel (the save was
''' cancelled) end the save without an error. Any other code is an error.
''' </summary>
Public Enum enumPolicySaveResult
  epSaved = InsertPolicyResult.Success
  epExists = 2
  epCancel = 3
End Enum
