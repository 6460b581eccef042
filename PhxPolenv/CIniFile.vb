''' <summary>
''' Reads and writes key/value settings in an INI-style text file whose path is fixed at
''' construction, using managed replacements for the kernel32 profile-string functions. WriteValue
''' loads the whole file, edits it in memory and writes it all back, while ReadStringValue scans the
''' file line by line. Both read the file again on every call, so nothing is cached between calls.
''' Section and key names match ignoring case and surrounding spaces.
''' </summary>
Public Class CIniFile
    Private msFile As String

    Public Sub New(ByVal sFile As String)
        ' A name without a path resolves to the current directory.
        msFile = sFile
    End Sub
    Public Sub WriteValue(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String)
        WritePrivateProfileString(sSection, sKey, sValue, msFile)
    End Sub
    Public Function ReadStringValue(ByVal sSection As String, ByVal sKey As String) As String
        ' A missing key or file yields an empty string, and a value is cut to 254 characters
        ' because 255 is passed as the size.
        Dim retVal As New System.Text.StringBuilder(255)
        Dim ret As Integer
        ret = GetPrivateProfileString(sSection, sKey, "", retVal, 255, msFile)
        Return retVal.ToString
    End Function

    ' Managed in place of kernel32's WritePrivateProfileString: a Nothing key removes the section, a
    ' Nothing value removes the key; otherwise the key is set, adding the section or key if needed.
    Private Shared Function WritePrivateProfileString(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, ByVal sFilePath As String) As Long
        Dim lines As New List(Of String)
        If IO.File.Exists(sFilePath) Then lines.AddRange(IO.File.ReadAllLines(sFilePath))
        ' Only the first header with this name is edited, which matches the reader, since it stops
        ' at the first matching key.
        Dim iSection As Integer = lines.FindIndex(Function(s) String.Equals(s.Trim, "[" & sSection & "]", StringComparison.OrdinalIgnoreCase))
        If iSection < 0 Then
            ' A section that does not exist has nothing to remove, so the file is left untouched
            ' and not created.
            If sKey Is Nothing Then Return 1
            lines.Add("[" & sSection & "]")
            iSection = lines.Count - 1
        End If
        ' The section body runs up to the next line starting with "[", or to the end of the file.
        Dim iEnd As Integer = iSection + 1
        Do While iEnd < lines.Count AndAlso Not lines(iEnd).TrimStart.StartsWith("[")
            iEnd += 1
        Loop
        If sKey Is Nothing Then
            ' This drops the header and every body line, including comments and blank lines.
            lines.RemoveRange(iSection, iEnd - iSection)
        Else
            ' The search covers only the body; an "=" in the first column does not count as a key.
            Dim iKey As Integer = lines.FindIndex(iSection + 1, iEnd - iSection - 1, Function(s) s.IndexOf("=") > 0 AndAlso String.Equals(s.Substring(0, s.IndexOf("=")).Trim, sKey, StringComparison.OrdinalIgnoreCase))
            If iKey >= 0 Then lines.RemoveAt(iKey)
            ' A replaced key keeps its position; a new one goes at iEnd, after any trailing blank
            ' lines of the section.
            If sValue IsNot Nothing Then lines.Insert(If(iKey >= 0, iKey, iEnd), sKey & "=" & sValue)
        End If
        IO.File.WriteAllLines(sFilePath, lines)
        Return 1
    End Function

    ' Managed in place of kernel32's GetPrivateProfileString: names ignore case, the value is trimmed
    ' and loses one pair of surrounding quotes, and at most iSize - 1 characters are returned.
    Private Shared Function GetPrivateProfileString(ByVal sSection As String, ByVal sKey As String, ByVal sDef As String, ByVal clsReturnValue As System.Text.StringBuilder, ByVal iSize As Integer, ByVal sFilePath As String) As Integer
        Dim sValue As String = sDef
        Dim bInSection As Boolean
        If IO.File.Exists(sFilePath) Then
            For Each sLine As String In IO.File.ReadAllLines(sFilePath)
                sLine = sLine.Trim
                If sLine.StartsWith("[") AndAlso sLine.EndsWith("]") Then
                    ' A later header with another name switches matching off again, so keys are
                    ' only taken from inside the named section.
                    bInSection = String.Equals(sLine.Substring(1, sLine.Length - 2).Trim, sSection, StringComparison.OrdinalIgnoreCase)
                ElseIf bInSection AndAlso sLine.IndexOf("=") > 0 AndAlso String.Equals(sLine.Substring(0, sLine.IndexOf("=")).Trim, sKey, StringComparison.OrdinalIgnoreCase) Then
                    sValue = sLine.Substring(sLine.IndexOf("=") + 1).Trim
                    If sValue.Length >= 2 AndAlso sValue.StartsWith("""") AndAlso sValue.EndsWith("""") Then sValue = sValue.Substring(1, sValue.Length - 2)
                    Exit For
                End If
            Next
        End If
        ' With iSize 255, a 300-character value keeps its first 254 characters.
        If sValue.Length > iSize - 1 Then sValue = sValue.Substring(0, iSize - 1)
        ' The buffer is cleared first so that text already in it is not kept.
        clsReturnValue.Length = 0
        clsReturnValue.Append(sValue)
        Return sValue.Length
    End Function

End Class
