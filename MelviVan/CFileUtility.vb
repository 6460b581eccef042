Imports System.IO

Public Class CFileUtility
    ''' <summary>
    ''' Returns sPath unchanged when no file exists there. Otherwise it tries name.0.ext, name.1.ext
    ''' and so on in the same folder, e.g. report.txt taken gives report.0.txt. The name is free
    ''' only at the moment of the check.
    ''' </summary>
    Public Shared Function MakeUniqueFile(ByVal sPath As String) As String
        Dim sTemp As String = sPath

        If File.Exists(sTemp) Then
            Dim sFolder As String = Path.GetDirectoryName(sPath)
            Dim sFile As String = Path.GetFileNameWithoutExtension(sPath)
            Dim sExtension As String = Path.GetExtension(sPath)
            Dim iCount As Integer

            Do While File.Exists(sTemp)
                Dim sNewFilename As String = String.Format("{0}.{1}{2}", sFile, iCount.ToString, sExtension)
                sTemp = Path.Combine(sFolder, sNewFilename)
                iCount += 1
            Loop
        End If

        Return sTemp
    End Function

    ' When doing a Path.Combine, you may inadvertantly end up outside your intended 
    ' root folder.  This combines paths and verifies that you are still within your intended
    ' root path.
    Public Shared Function PathCombine(ByVal rootPath As String, ByVal partialPath As String) As String
        ' Path.Combine returns partialPath alone when it is rooted, so an absolute partialPath is
        ' caught by the check below.
        Dim combinedPath As String = Path.Combine(rootPath, partialPath)
        ' GetFullPath resolves ".." segments, and trimming makes "C:\root\" equal "C:\root".
        Dim resolvedCombinedPath As String = Path.GetFullPath(combinedPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        ' An empty root is resolved against the current directory.
        Dim resolvedRootPath As String = Path.GetFullPath(If(String.IsNullOrEmpty(rootPath), ".", rootPath)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        ' Make sure we stayed within our group SPECIFIC folder, I don't care about the rest of the file system
        ' as the parent folders are managed by the system and frankly not my concern (unless it's the root folder of my group
        If Not (String.Equals(resolvedCombinedPath, resolvedRootPath, StringComparison.OrdinalIgnoreCase) OrElse
                resolvedCombinedPath.StartsWith(resolvedRootPath & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)) Then
            ' Appending the separator stops "C:\rootX" passing as inside "C:\root". Case is
            ' ignored.
            Throw New ArgumentException(String.Format("Encountered a security risk with the relative path {0}.", partialPath))
        End If
        ' The unresolved combined path is returned, not the normalized one.
        Return combinedPath
    End Function

End Class
