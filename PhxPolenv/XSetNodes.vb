''' <summary>
''' Node names for the policy info, commercial policy info and producer elements.
''' </summary>
Public Class XSetNodes
    Public Const CommlPolicyInfo As String = "CommlPolicyInfo"
    Public Const PolicyInfo As String = "PolicyInfo"
    Public Const Producer As String = "Producer"
End Class
