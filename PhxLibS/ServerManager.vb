''' <summary>
''' Serves server-administration requests for the agencies reachable through mclsAgency.Parent. It
''' reports network statistics from a stored procedure, reads fixed server files and ipconfig
''' output, and lists agencies and sessions as disconnected ADO recordsets. It also enables or
''' disables agencies, updates their files and drops sessions, working through CAgency and the
''' CSessionManager singleton. Each method catches a failure and rethrows a plain Exception whose
''' message carries the method name and the inner exception text. CDBProxy checks that a database's
''' stored version matches the running assembly's version, logging the outcome and reporting a
''' mismatch or a lookup failure as False rather than throwing.
''' </summary>
Public Class CServerManager

#Region "Object/Class Level Variables & Constants"

    Private Const CLASS_NAME = "CServerManager"
    Private Const ITEM_SEP = "|"

    ''' <summary>
    ''' Methods that look up agencies or the system database reach them through mclsAgency.Parent,
    ''' so this must be set before any of them runs.
    ''' </summary>
    Private mclsAgency As CAgency
    Private msState As String
#End Region
    Public Declare Function WinExec Lib "kernel32" (ByVal lpCmdLine As String, ByVal nCmdShow As Integer) As Integer
#Region "Object/Class Level Properties"
    Private Property State() As String
        Get
            Return msState
        End Get
        Set(ByVal Value As String)
            msState = Value
        End Set
    End Property
#End Region

    Private miErrCode As Integer
    Private msLastError As String
    ''' <summary>
    ''' Length in seconds of the window, ending at the current time, over which
    ''' GetPerformanceStatistics asks for network statistics.
    ''' </summary>
    Private Const CST_POLL_INTERVAL As Integer = 3
    ''' <summary>
    ''' Expects a comma list whose first item is the agency ID and whose remaining items are 1-based
    ''' column numbers into the first result row, and returns the chosen values comma-joined in the
    ''' requested order. For example, "7,1,3" queries agency 7 and returns column 0 then column 2,
    ''' such as "12.5,0.25", while "7" alone returns an empty string.
    ''' </summary>
    Private Function GetPerformanceStatistics(ByVal sStaticticsType As String) As String
        Dim s As String
        Dim clsCommand As SqlClient.SqlCommand
        Dim clsParam As SqlClient.SqlParameter
        Dim clsDatabase As MelviVan.CDatabase
        Dim sRet As String
        Dim dtmEnd As Date
        Dim dtmStart As Date
        Dim arrData() As Double
        Dim iIndex As Integer
        Dim iMaxPoint As Integer
        Dim arrItems() As String
        Dim iAgencyID As Integer
        Dim dReader As SqlClient.SqlDataReader

        s = sStaticticsType

        arrItems = s.Split(","c)
        iMaxPoint = arrItems.Length - 1
        ' Six slots, 0 to 5, though only 0 to 4 are filled from the reader, so column number 6
        ' yields 0, and when no row comes back every requested value is 0.
        ReDim arrData(5)
        Try
            dtmEnd = Now
            dtmStart = dtmEnd.AddSeconds(-CST_POLL_INTERVAL)
            iAgencyID = CInt(arrItems(0))
            clsDatabase = mclsAgency.Parent.SysDatabaseProxy
            clsCommand = New SqlClient.SqlCommand("sp_GetNetworkStatistics")
            clsCommand.CommandType = CommandType.StoredProcedure
            clsParam = New SqlClient.SqlParameter("@AgencyId", SqlDbType.Int)
            clsParam.Direction = ParameterDirection.Input
            clsParam.Value = iAgencyID
            clsCommand.Parameters.Add(clsParam)
            clsParam = New SqlClient.SqlParameter("@StartDate", SqlDbType.DateTime)
            clsParam.Direction = ParameterDirection.Input
            clsParam.Value = dtmStart
            clsCommand.Parameters.Add(clsParam)
            clsParam = New SqlClient.SqlParameter("@EndDate", SqlDbType.DateTime)
            clsParam.Direction = ParameterDirection.Input
            clsParam.Value = dtmEnd
            clsCommand.Parameters.Add(clsParam)
            dReader = clsDatabase.ExecuteReader(clsCommand)
            Using dReader
                ' Only the first row is read, and its first five columns must hold doubles or
                ' GetDouble throws.
                If (dReader.Read) Then
                    For iIndex = 0 To 4
                        arrData(iIndex) = dReader.GetDouble(iIndex)
                    Next
                End If
            End Using
            sRet = ""
            For iIndex = 1 To iMaxPoint
                If (iIndex > 1) Then
                    sRet = sRet & ","
                End If
                ' A column number outside 1 to 6, or an item that is not a number, raises an
                ' exception that the Catch wraps.
                sRet = sRet & arrData(CInt(arrItems(iIndex)) - 1).ToString
            Next
        Catch ex As Exception
            Throw New Exception("CServerManager.GetPerformanceStatistics: Error: " & vbCrLf & ex.ToString)
        End Try
        GetPerformanceStatistics = sRet
    End Function
    ''' <summary>
    ''' Opening with FileShare.ReadWrite lets the file be read while another process still has it
    ''' open for writing, such as a log being appended to; closing the reader also closes the
    ''' underlying stream.
    ''' </summary>
    Private Function GetServerFileContents(ByVal eFileType As enumSMFileTypes) As String
        Dim sPath As String
        Dim fs As System.IO.FileStream
        Dim s As System.IO.StreamReader
        Dim sRet As String
        sPath = GetServerFilePath(eFileType)
        fs = New System.IO.FileStream(sPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        s = New System.IO.StreamReader(fs)
        sRet = s.ReadToEnd
        s.Close()
        GetServerFileContents = sRet
    End Function
    ''' <summary>
    ''' Maps each file type to a fixed local path; a type not listed here throws.
    ''' </summary>
    Private Function GetServerFilePath(ByVal eFileType As enumSMFileTypes) As String
        Select Case eFileType
            Case enumSMFileTypes.smFileTypePHXObjects
                Return "C:\phoenix\sisroot\Server\PhxObjects.xml"
            Case enumSMFileTypes.smFileTypeSQLAgentLog
                Return "c:\Program Files\Microsoft SQL Server\MSSQL\LOG\SQLAGENT.OUT"
            Case enumSMFileTypes.smFileTypeSQLErrorLog
                Return "c:\Program Files\Microsoft SQL Server\MSSQL\LOG\ERRORLOG"
            Case enumSMFileTypes.smFileTypeIPConfig
                Return "c:\ipconfig.txt"
            Case Else
                Throw New Exception("Unknown path type")
        End Select
    End Function
    ''' <summary>
    ''' Runs ipconfig /all without a window and returns its whole standard output as one string.
    ''' </summary>
    Private Function GetServerNetworkConfiguration() As String
        Dim p As Process
        Dim sRet As String
        Dim s As System.IO.StreamReader
        Try
            p = New Process
            p.StartInfo.CreateNoWindow = True
            p.StartInfo.FileName = "ipconfig"
            p.StartInfo.Arguments = "/all"
            p.StartInfo.RedirectStandardOutput = True
            p.StartInfo.UseShellExecute = False
            p.Start()
            s = p.StandardOutput
            ' The output is read to the end before WaitForExit, so the child cannot block on a
            ' full output pipe while this thread waits for it to exit.
            sRet = s.ReadToEnd()
            p.WaitForExit()
            s.Close()
            p = Nothing
        Catch ex As Exception
            Throw New Exception("CServerManager.GetServerNetworkConfiguration: Error: " & vbCrLf & ex.ToString)
        End Try
        GetServerNetworkConfiguration = sRet
    End Function
    ''' <summary>
    ''' Builds an in-memory ADO recordset with one row per session of the requested agency, storing
    ''' the timestamps as text: two-digit day, then month, four-digit year and 24-hour time.
    ''' </summary>
    Private Function GetAgencySessions(ByVal nAgencyID As Integer, ByVal eStatus As enumSMSessionStatus) As ADODB.Recordset
        Dim rsSessions As ADODB.Recordset
        Dim clsAgency As CAgency
        Dim clsSession As CSession
        Try
            rsSessions = New ADODB.Recordset
            clsAgency = Me.mclsAgency.Parent.ItemByAgencyID(nAgencyID)
            rsSessions.Fields.Append("SessionID", ADODB.DataTypeEnum.adInteger)
            rsSessions.Fields.Append("Username", ADODB.DataTypeEnum.adVarChar, 50)
            rsSessions.Fields.Append("StationName", ADODB.DataTypeEnum.adVarChar, 50)
            rsSessions.Fields.Append("StationCode", ADODB.DataTypeEnum.adVarChar, 50)
            rsSessions.Fields.Append("Assigned", ADODB.DataTypeEnum.adVarChar, 20)
            rsSessions.Fields.Append("LastUsed", ADODB.DataTypeEnum.adVarChar, 20)

            rsSessions.Open()
            ' A session is added only when its agency ID equals the requested one, even among the
            ' sessions the manager returns for that agency.
            For Each clsSession In CSessionManager.GetSessionManager.GetAgencySessions(clsAgency.ID)
                If clsSession.Agency.ID = nAgencyID Then
                    rsSessions.AddNew()
                    With clsSession
                        rsSessions.Fields("SessionID").Value = .SessionID
                        rsSessions.Fields("Username").Value = .UserName
                        rsSessions.Fields("StationName").Value = .StationName
                        rsSessions.Fields("StationCode").Value = .StationCode
                        rsSessions.Fields("Assigned").Value = .Assigned.ToString("dd/MM/yyyy HH:mm:ss")
                        rsSessions.Fields("LastUsed").Value = .LastUsed.ToString("dd/MM/yyyy HH:mm:ss")
                    End With
                    rsSessions.Update()
                End If
            Next
            GetAgencySessions = rsSessions
        Catch ex As Exception
            Throw New Exception("CServerManager.GetAgencySessions: Error: " & vbCrLf & ex.ToString)
        End Try
    End Function
    Private Function GetServerFiles(ByVal nAgencyID As Long, ByVal eFileType As enumSMFileTypes, ByVal eFileStatus As enumSMFileStatus) As ADODB.Recordset
        Dim clsAgency As CAgency
        Try
            clsAgency = Me.mclsAgency.Parent.ItemByAgencyID(CInt(nAgencyID))
        Catch ex As Exception
            Throw New Exception("CServerManager.GetServerFiles: Error: " & vbCrLf & ex.ToString)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Resolves the agency by ID and returns whatever its UpdateServerFile returns. CInt overflows
    ''' for an ID outside the Integer range, and that surfaces as the wrapped exception.
    ''' </summary>
    Private Function UpdateServerFile(ByVal nAgencyID As Long, ByVal sFilename As String, ByVal sServerPath As String, ByVal barrFile As Byte()) As Boolean
        Dim clsAgency As CAgency
        Try
            clsAgency = Me.mclsAgency.Parent.ItemByAgencyID(CInt(nAgencyID))
            Return clsAgency.UpdateServerFile(sFilename, sServerPath, barrFile)
        Catch ex As Exception
            Throw New Exception("CServerManager.UpdateServerFile: Error: " & vbCrLf & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Looks up the agency and returns the result of its Disable call; a failed lookup is wrapped
    ''' and rethrown.
    ''' </summary>
    Private Function DisableAgency(ByVal nAgencyID As Long) As Boolean
        Dim clsAgency As CAgency
        Try
            clsAgency = Me.mclsAgency.Parent.ItemByAgencyID(CInt(nAgencyID))
            Return clsAgency.Disable()
        Catch ex As Exception
            Throw New Exception("CServerManager.DisableAgency: Error: " & vbCrLf & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Mirror of DisableAgency, returning the result of the agency's Enable call.
    ''' </summary>
    Public Function EnableAgency(ByVal nAgencyID As Long) As Boolean
        Dim clsAgency As CAgency
        Try
            clsAgency = Me.mclsAgency.Parent.ItemByAgencyID(CInt(nAgencyID))
            Return clsAgency.Enable()
        Catch ex As Exception
            Throw New Exception("CServerManager.EnableAgency: Error: " & vbCrLf & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Returns one recordset row per agency in the collection, with the license key string, the
    ''' connection settings, and a Status of Active or Disabled taken from Enabled.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function GetAgencies() As ADODB.Recordset
        Dim clsAgencies As CAgencies
        Dim rsAgencies As ADODB.Recordset
        Dim clsAgency As CAgency
        Try
            clsAgencies = Me.mclsAgency.Parent
            rsAgencies = New ADODB.Recordset
            rsAgencies.Fields.Append("ID", ADODB.DataTypeEnum.adInteger)
            rsAgencies.Fields.Append("AgencyName", ADODB.DataTypeEnum.adVarChar, 100)
            rsAgencies.Fields.Append("LicenceKey", ADODB.DataTypeEnum.adVarChar, 100)
            rsAgencies.Fields.Append("Server", ADODB.DataTypeEnum.adVarChar, 100)
            rsAgencies.Fields.Append("Database", ADODB.DataTypeEnum.adVarChar, 100)
            rsAgencies.Fields.Append("ServerDirectory", ADODB.DataTypeEnum.adVarChar, 200)
            rsAgencies.Fields.Append("SessionsAllowed", ADODB.DataTypeEnum.adInteger)
            rsAgencies.Fields.Append("DBConnections", ADODB.DataTypeEnum.adInteger)
            rsAgencies.Fields.Append("Status", ADODB.DataTypeEnum.adVarChar, 10)

            rsAgencies.Open()
            For Each clsAgency In clsAgencies
                rsAgencies.AddNew()
                With clsAgency
                    rsAgencies.Fields("ID").Value = .ID
                    rsAgencies.Fields("AgencyName").Value = .AgencyName
                    rsAgencies.Fields("LicenceKey").Value = .License.KeyCode
                    rsAgencies.Fields("Server").Value = .Server
                    rsAgencies.Fields("Database").Value = .Database
                    rsAgencies.Fields("ServerDirectory").Value = .ServerDirectory
                    rsAgencies.Fields("SessionsAllowed").Value = .SessionsAllowed
                    rsAgencies.Fields("DBConnections").Value = .DBConnections
                    If (.Enabled) Then
                        rsAgencies.Fields("Status").Value = "Active"
                    Else
                        rsAgencies.Fields("Status").Value = "Disabled"
                    End If
                End With
                rsAgencies.Update()
            Next
            GetAgencies = rsAgencies
        Catch ex As Exception
            Throw New Exception("CServerManager.GetAgencies: Error: " & vbCrLf & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Drops the session through the session manager singleton by session ID alone, returning True
    ''' on success and wrapping any failure, including a CInt overflow of the ID.
    ''' </summary>
    Public Function TerminateSession(ByVal nAgencyID As Long, ByVal nSessionID As Long) As Boolean
        Try
            CSessionManager.GetSessionManager().DropSession(CInt(nSessionID))
            Return True
        Catch ex As Exception
            Throw New Exception("CServerManager.TerminateSession: Error: " & vbCrLf & ex.ToString)
        End Try
    End Function

End Class

<CLSCompliant(False)> _
Public Class CDBProxy

    ''' <summary>
    ''' Returns True at once when the server setting turns version checking off. Otherwise it reads
    ''' Major, Minor and Build from the first row of sSYS_GetDatabaseVersion and compares them with
    ''' the executing assembly's version. A missing row, a failure to read either version, or a
    ''' mismatch is logged and yields False.
    ''' </summary>
    Public Shared Function ValidateVersion(ByVal clsDatabase As MelviVan.CDatabase, ByVal sName As String) As Boolean
        Dim dr As IDataReader
        Dim log As MelviVan.CLog
        Dim m_verDBID As Version
        Dim m_verActual As Version
        Dim iMajor As Integer
        Dim iMinor As Integer
        Dim iBuild As Integer

        Dim iCol As Integer

        If Not MelviVan.CServerSettings.ServerCheckDBVersion Then
            Return True
        End If

        log = New MelviVan.CLog(GetType(CDBProxy))

        Try
            'version number is stored with database objects
            dr = clsDatabase.ExecuteReader("sSYS_GetDatabaseVersion")
            Using dr
                If dr.Read() Then
                    iCol = dr.GetOrdinal("Major")
                    iMajor = dr.GetInt32(iCol)
                    iCol = dr.GetOrdinal("Minor")
                    iMinor = dr.GetInt32(iCol)
                    iCol = dr.GetOrdinal("Build")
                    iBuild = dr.GetInt32(iCol)
                    m_verDBID = New Version(iMajor, iMinor, 0, iBuild)
                Else
                    log.LogError("No Partner XE version information found in database '" & _
                        sName & "'.")
                    Return False
                End If
            End Using
        Catch ex As Exception
            log.LogError("Could not retrieve Partner XE version information from " & _
                "database '" & sName & "'.", ex)
            Return False
        End Try

        Try
            'version number is stored with the application assembly
            m_verActual = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        Catch ex As Exception
            log.LogError("Could not retrieve Partner XE version information from " & _
                "application.", ex)
            Return False
        End Try

        Try
            ' Version inequality compares all four components, so a nonzero third component in the
            ' assembly version also fails the check.
            If m_verDBID <> m_verActual Then
                log.LogError("Database '" & sName & "' Version '" & m_verDBID.ToString & _
                    "' did not match application version '" & m_verActual.ToString & _
                    "'")
                Return False
            Else
                log.LogInfo("Database '" & sName & "' Version '" & m_verDBID.ToString & _
                    "' verified.")
                Return True
            End If
        Catch ex As Exception
            log.LogError("Could not compare versions for database '" & sName & "'.", ex)
            Return False
        End Try

    End Function
End Class
