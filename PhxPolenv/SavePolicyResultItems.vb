''' <summary>
''' Names of result items from saving a policy: the policy itself and its header.
''' </summary>
Public Class SavePolicyResultItems
  Public Const Policy As String = "POLICY"
  Public Const PolicyHeader As String = "PolicyHeader"
End Class
