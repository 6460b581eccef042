' Orders file paths, passed as strings, by last write time, oldest first, for non-generic sorts
' such as Array.Sort.
Imports System.IO

Public Class CCompareFileInfo
    Implements IComparer

    Public Sub New()
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim dtFirst As DateTime = File.GetLastWriteTime(CStr(x))
        Dim dtSecond As DateTime = File.GetLastWriteTime(CStr(y))
        Return DateTime.Compare(dtFirst, dtSecond)
    End Function

End Class
