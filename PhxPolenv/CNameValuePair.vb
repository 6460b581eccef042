' Pairs a string name with a value of any type.
Imports Microsoft.VisualBasic

Public Class CNameValuePair
    Public Name As String
    Public Value As Object
End Class
