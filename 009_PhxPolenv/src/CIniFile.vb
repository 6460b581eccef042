Public Class CIniFile
    Private msFile As String

    Public Sub New(ByVal sFile As String)
        ' A name without a path resolves to the Windows directory.
        msFile = sFile
    End Sub
    Public Sub WriteValue(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        ' A Nothing key removes the section.
        WritePrivateProfileString(sSection, sKey, sValue, msFile)
    End Sub
    Public Function ReadStringValue(ByVal sSection As String, ByVal sKey As String) As String
        Dim retVal As New System.Text.StringBuilder(255)
        Dim ret As Integer
        ' Values longer than 254 characters come back truncated; a missing key, section or file
        ' yields the empty default.
        ret = GetPrivateProfileString(sSection, sKey, "", retVal, 255, msFile)
        Return retVal.ToString
    End Function

    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileString" (ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, ByVal sFilePath As String) As Long

    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileString" (ByVal sSection As String, ByVal sKey As String, ByVal sDef As String, ByVal clsReturnValue As System.Text.StringBuilder, ByVal iSize As Integer, ByVal sFilePath As String) As Integer

End Class
