' Finds and reports database backup files. Backup folder paths come from install registry values
' with a fixed backup folder name appended, and are created on demand. GetBackupList walks the
' server-side folder and encodes each file as name, modified time, size and full path. File names
' made by ConstructName end in a dated suffix that ParseDBNameFromFile strips off again.
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Text
Imports Microsoft.Win32

Public Class CBackupRestoreHelper
    Private Const ITEM_SEP As String = "|"
    Private Const FIELD_SEP As String = "^"
    Private Const BACKUP_DIR As String = "Partner XE Backup"
    Private Const REG_BASE_PATH As String = "HKEY_LOCAL_MACHINE\SOFTWARE\VELTEVIK\PartnerXEServer\Install\"
    Private Const REG_TRUE_DATABASE_DIR As String = "DBDBDir"
    Private Const REG_SERVER_TEMP_DIR As String = "DBLocalTemp"
    Private Const REG_DB_TEMP_DIR As String = "DBRemoteTemp"
    Private mclsLog As New MelviVan.CLog(Me.GetType, "ENTERPRISE")

    Public Function GetBackupList() As String
        Dim dtModified As DateTime
        Dim iInt As Integer
        Dim lSize As Long
        Dim sBackupPath As String

        'db file 1 | db file 2 | ... | db file n
        'where db file = <filename>^<modified date>^<size>^<full path>

        sBackupPath = RemoteBackupDirectoryPath()

        Dim sb As New StringBuilder

        ' Files are listed in the order Directory.GetFiles returns them; an empty folder yields an
        ' empty string.
        Dim sFiles As String() = Directory.GetFiles(sBackupPath)
        For iInt = 0 To sFiles.Length - 1
            ' The literal matches ITEM_SEP.
            If iInt > 0 Then sb.Append("|")

            GetFileStats(sFiles(iInt), lSize, dtModified)

            sb.Append(ParseDBNameFromFile(sFiles(iInt)))
            sb.Append(FIELD_SEP)
            ' Uses the current culture's default date format, so whoever reads this list must
            ' parse it the same way.
            sb.Append(dtModified.ToString)
            sb.Append(FIELD_SEP)
            sb.Append(lSize)
            sb.Append(FIELD_SEP)
            sb.Append(sFiles(iInt))
        Next
        Return sb.ToString
    End Function

    Public Sub GetFileStats(ByVal sFilePath As String, ByRef lOutSize As Long, ByRef dtOutDate As DateTime)
        Try
            lOutSize = -1
            ' The defaults are assigned first, so a caller that catches the exception still sees
            ' -1 and the placeholder date in its ByRef variables.
            dtOutDate = #1/1/1900#
            With New System.IO.FileInfo(sFilePath)
                lOutSize = .Length
                dtOutDate = .LastWriteTime
            End With
        Catch ex As Exception
            Throw New Exception("CBackupRestoreHelper.GetFileStats could not retrieve file info: {" & ex.ToString & "}")
        End Try
    End Sub

    ''' <summary>
    ''' Undoes ConstructName: counts back three hyphens from the end and returns the text between
    ''' that hyphen and the backslash before it. For "X:\Bak\My-Db-yyyy-MM-dd.Hmm" the third hyphen
    ''' from the end follows "Db", giving "My-Db"; names with fewer than three hyphens, or no
    ''' backslash before them, come back unchanged.
    ''' </summary>
    Public Function ParseDBNameFromFile(ByVal sFileName As String) As String
        Dim iStart As Integer
        Dim iEnd As Integer

        iEnd = sFileName.LastIndexOf("-")
        If iEnd > -1 Then iEnd = sFileName.LastIndexOf("-", iEnd - 1)
        If iEnd > -1 Then iEnd = sFileName.LastIndexOf("-", iEnd - 1)

        If iEnd = -1 Then Return sFileName
        iStart = sFileName.LastIndexOf("\", iEnd - 1)
        If iStart > -1 Then Return sFileName.Substring(iStart + 1, iEnd - iStart - 1)
        Return sFileName
    End Function

    Public Function ConstructName(ByVal sDatabaseName As String) As String
        Dim dtToday As DateTime
        dtToday = Now()
        ' The time part uses "Hmm", so 9:05 gives "905" and 14:30 gives "1430"; the hour has no
        ' leading zero.
        Return sDatabaseName & "-" & Format(dtToday, "yyyy-MM-dd") & "." & Format(dtToday, "Hmm")
    End Function

    Public Function DBBackupDirectoryPath() As String
        Dim sRetVal As String

        'get registry key to try
        Dim sReg As String = GetDatabaseTempDBDir()
        ' Nothing only happens when the registry key itself is missing. A missing value gives "",
        ' which combines into the relative path "Partner XE Backup" and a separator, resolved
        ' against the working directory.
        If sReg Is Nothing Then
            Throw New Exception("CBackupRestoreHelper.DBBackupDirectoryPath: no registry key for database temp directory.")
        Else
            ' The trailing separator lets callers append a file name directly.
            sRetVal = Path.Combine(sReg, BACKUP_DIR & Path.DirectorySeparatorChar)
        End If

        'attempt to check for existence of the directory.
        Try
            ' Creates the folder if needed and returns the path with its trailing separator; any
            ' failure is wrapped with the path-check message.
            With New IO.DirectoryInfo(sRetVal)
                If Not .Exists Then .Create()
                Return sRetVal
            End With
        Catch ex As Exception
            Throw New Exception("CBackupRestoreHelper.DBBackupDirectoryPath could not ensure path existed. {" & ex.ToString & "}")
        End Try
    End Function

    ''' <summary>
    ''' Same as DBBackupDirectoryPath but based on the server's local temp directory; this is the
    ''' folder GetBackupList scans.
    ''' </summary>
    Public Function RemoteBackupDirectoryPath() As String
        Dim sRetVal As String

        Dim sReg As String = GetServerTempDBDir()
        If sReg Is Nothing Then
            Throw New Exception("CBackupRestoreHelper.RemoteBackupDirectoryPath: no registry key for server temp directory.")
        Else
            sRetVal = Path.Combine(sReg, BACKUP_DIR & Path.DirectorySeparatorChar)
        End If

        'attempt to check for existence of the directory.
        Try
            With New IO.DirectoryInfo(sRetVal)
                If Not .Exists Then .Create()
                Return sRetVal
            End With
        Catch ex As Exception
            Throw New Exception("CBackupRestoreHelper.RemoteBackupDirectoryPath could not ensure path existed. {" & ex.ToString & "}")
        End Try
    End Function


    Public Function GetTrueDBDir() As String
        Dim sRetVal As String = ""

        Try
            ' Errors reading the registry are logged rather than thrown, leaving the initial "" as
            ' the result.
            sRetVal = Registry.GetValue(REG_BASE_PATH, REG_TRUE_DATABASE_DIR, "")
        Catch ex As Exception
            mclsLog.LogError("CBackupRestoreHelper had error looking up registry value for database information: ", ex)
        End Try

        Return sRetVal
    End Function

    ''' <summary>
    ''' Same lookup rules as GetTrueDBDir, for the server-side temp directory used by
    ''' RemoteBackupDirectoryPath.
    ''' </summary>
    Public Function GetServerTempDBDir() As String
        Dim sRetVal As String = ""

        Try
            sRetVal = Registry.GetValue(REG_BASE_PATH, REG_SERVER_TEMP_DIR, "")
        Catch ex As Exception
            mclsLog.LogError("CBackupRestoreHelper had error looking up registry value for database information: ", ex)
        End Try

        Return sRetVal
    End Function

    ''' <summary>
    ''' Same lookup rules, for the database-side temp directory used by DBBackupDirectoryPath.
    ''' </summary>
    Public Function GetDatabaseTempDBDir() As String
        Dim sRetVal As String = ""

        Try
            sRetVal = Registry.GetValue(REG_BASE_PATH, REG_DB_TEMP_DIR, "")
        Catch ex As Exception
            mclsLog.LogError("CBackupRestoreHelper had error looking up registry value for database information: ", ex)
        End Try

        Return sRetVal
    End Function

End Class
