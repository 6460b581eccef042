<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared set-up for the tests: a temp folder, a Mono registry values file for
''' HKLM\SOFTWARE\VELTEVIK\PartnerXEServer\Install (MONO_REGISTRY_PATH, set before anything reads
''' the registry), and a recordset builder. Test classes call Init from their constructors.
''' </summary>
Public Class CTestEnvironment
    Private Shared msRoot As String

    Public Shared ReadOnly Property Root() As String
        Get
            Init()
            Return msRoot
        End Get
    End Property

    Private Shared mclsSqlServer As Process
    Private Shared msSqlServerAddress As String

    ''' <summary>
    ''' Starts the SQL Server stand-in once per test run (copied next to the tests; it picks a free
    ''' loopback port, keeps its data under the temp root and builds PHXSYS from db/PHXSYS.sql) and
    ''' returns the address to put in Data Source. The stand-in is stopped when the run ends.
    ''' </summary>
    Public Shared Function SqlServerAddress() As String
        SyncLock GetType(CTestEnvironment)
            If msSqlServerAddress Is Nothing Then
                Dim sBinDir As String = AppDomain.CurrentDomain.BaseDirectory
                Dim sRepoDir As String = sBinDir
                Do Until File.Exists(Path.Combine(sRepoDir, "db", "PHXSYS.sql"))
                    sRepoDir = Path.GetDirectoryName(sRepoDir.TrimEnd(Path.DirectorySeparatorChar))
                Loop
                Dim clsInfo As New ProcessStartInfo("mono", String.Format("""{0}"" 0 ""{1}"" ""{2}""",
                    Path.Combine(sBinDir, "SqlServer.exe"), Path.Combine(Root, "sqldata"), Path.Combine(sRepoDir, "db")))
                clsInfo.UseShellExecute = False
                clsInfo.RedirectStandardOutput = True
                mclsSqlServer = Process.Start(clsInfo)
                AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf StopSqlServer
                AddHandler AppDomain.CurrentDomain.DomainUnload, AddressOf StopSqlServer
                ' The stand-in prints "listening on 127.0.0.1:PORT" once it accepts connections.
                Dim sLine As String = mclsSqlServer.StandardOutput.ReadLine()
                msSqlServerAddress = "127.0.0.1," & sLine.Substring(sLine.LastIndexOf(":"c) + 1)
            End If
            Return msSqlServerAddress
        End SyncLock
    End Function

    Private Shared Sub StopSqlServer(ByVal sender As Object, ByVal e As EventArgs)
        If mclsSqlServer IsNot Nothing AndAlso Not mclsSqlServer.HasExited Then mclsSqlServer.Kill()
    End Sub

    Public Shared Sub Init()
        SyncLock GetType(CTestEnvironment)
            If msRoot IsNot Nothing Then Exit Sub
            Dim sRoot As String = Path.Combine(Path.GetTempPath(), "phxtests_" & Guid.NewGuid.ToString("N"))
            Dim sKey As String = Path.Combine(sRoot, "registry", "LocalMachine", "software", "veltevik", "partnerxeserver", "install")
            Directory.CreateDirectory(sKey)
            Directory.CreateDirectory(Path.Combine(sRoot, "server"))
            File.WriteAllText(Path.Combine(sKey, "values.xml"),
                "<values>" &
                "<value name=""ServerFolder"" type=""string"">" & Path.Combine(sRoot, "server") & "</value>" &
                "<value name=""ProcessManagerWorkerCount"" type=""int"">7</value>" &
                "<value name=""OverrideVersionCheck"" type=""int"">1</value>" &
                "</values>")
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(sRoot, "registry"))
            msRoot = sRoot
        End SyncLock
    End Sub

    ''' <summary>
    ''' A fresh empty folder under the temp root.
    ''' </summary>
    Public Shared Function NewFolder() As String
        Dim sPath As String = Path.Combine(Root, Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sPath)
        Return sPath
    End Function

    ''' <summary>
    ''' A two-row recordset (ID int, Name varchar) built the way CADOConverter builds its own.
    ''' </summary>
    Public Shared Function MakeRecordset() As ADODB.Recordset
        Dim rs As New ADODB.Recordset
        rs.Fields.Append("ID", ADODB.DataTypeEnum.adInteger, 0, ADODB.FieldAttributeEnum.adFldIsNullable)
        rs.Fields.Append("Name", ADODB.DataTypeEnum.adVarChar, 50, ADODB.FieldAttributeEnum.adFldIsNullable)
        rs.Open()
        rs.AddNew(New Object() {"ID", "Name"}, New Object() {1, "One"})
        rs.AddNew(New Object() {"ID", "Name"}, New Object() {2, "Two"})
        rs.UpdateBatch()
        rs.MoveFirst()
        Return rs
    End Function
End Class
