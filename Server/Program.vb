Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Threading
Imports MelviVan
Imports Mono.Unix
Imports Mono.Unix.Native
Imports ObvaNex
Imports PhxLibS

''' <summary>
''' The server program: opens the agencies through CPHXValidation, loads the dispatch file into
''' CPhxDispatcher and answers each HTTP POST with the CPhxResponse of its body.
'''   usage: PhxServer.exe [PORT]   (the port defaults to the Port app setting)
''' The settings are CServerSettings' registry values; paths in them are taken from the server's
''' folder, which the server runs in.
''' </summary>
Module Program

    Private mclsValidation As CPHXValidation
    Private mclsDispatcher As CPhxDispatcher

    ''' <summary>
    ''' The dispatcher and the agency factory behind the validation are not thread-safe, and the
    ''' response reaches both, so one response is made at a time.
    ''' </summary>
    Private ReadOnly mobjDispatchLock As New Object

    Function Main(ByVal saArgs() As String) As Integer
        ' The code writes and parses its dates as MM/dd/yyyy.
        Dim clsCulture As New CultureInfo("en-US")
        CultureInfo.DefaultThreadCurrentCulture = clsCulture
        CultureInfo.DefaultThreadCurrentUICulture = clsCulture
        Thread.CurrentThread.CurrentCulture = clsCulture
        Thread.CurrentThread.CurrentUICulture = clsCulture

        ' The dispatch file names its dlls without a folder, and the settings name folders relative
        ' to the server's.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        PolicyDataFiles.Make(Environment.CurrentDirectory)

        Dim iPort As Integer
        If saArgs.Length > 0 Then
            iPort = CInt(saArgs(0))
        Else
            iPort = CInt(System.Configuration.ConfigurationManager.AppSettings("Port"))
        End If
        Dim sDBServer As String = CServerSettings.DatabaseServer

        PrepareCredentials(sDBServer)

        mclsValidation = New CPHXValidation
        mclsValidation.ServerDirectory = CServerSettings.ServerFolder
        mclsValidation.Open(sDBServer)

        mclsDispatcher = New CPhxDispatcher
        mclsDispatcher.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PhxObjects.xml"))

        Dim clsListener As New HttpListener
        clsListener.Prefixes.Add("http://127.0.0.1:" & iPort & "/")
        clsListener.Start()
        Dim clsThread As New Thread(Sub() Listen(clsListener))
        clsThread.IsBackground = True
        clsThread.Start()
        Dim clsTasks As New Thread(AddressOf RunTaskManagers)
        clsTasks.IsBackground = True
        clsTasks.Start()
        Console.WriteLine("listening on http://127.0.0.1:" & iPort & "/ (database server " & sDBServer & ")")

        ' Ctrl+C or a TERM signal stops the server.
        UnixSignal.WaitAny({New UnixSignal(Signum.SIGINT), New UnixSignal(Signum.SIGTERM)})
        clsListener.Stop()
        mclsValidation.Shutdown()
        Console.WriteLine("stopped")
        Return 0
    End Function

    Private Sub Listen(ByVal clsListener As HttpListener)
        Do
            Dim clsContext As HttpListenerContext
            Try
                clsContext = clsListener.GetContext()
            Catch ex As HttpListenerException
                Return
            Catch ex As ObjectDisposedException
                Return
            End Try
            ThreadPool.QueueUserWorkItem(Sub() Answer(clsContext))
        Loop
    End Sub

    Private Sub Answer(ByVal clsContext As HttpListenerContext)
        Try
            If clsContext.Request.HttpMethod <> "POST" Then
                clsContext.Response.StatusCode = 405
                Return
            End If
            Dim bytaRequest() As Byte
            Using msBody As New MemoryStream
                clsContext.Request.InputStream.CopyTo(msBody)
                bytaRequest = msBody.ToArray()
            End Using

            Dim clsResponse As New CPhxResponse(bytaRequest, mclsValidation)
            clsResponse.RemoteIP = clsContext.Request.RemoteEndPoint.Address.ToString()
            Dim bytaReply() As Byte
            SyncLock mobjDispatchLock
                bytaReply = clsResponse.GetPhxResponseData(mclsDispatcher)
            End SyncLock

            clsContext.Response.ContentType = "application/octet-stream"
            clsContext.Response.ContentLength64 = bytaReply.Length
            clsContext.Response.OutputStream.Write(bytaReply, 0, bytaReply.Length)
        Catch ex As Exception
            Console.Error.WriteLine("request from " & clsContext.Request.RemoteEndPoint.ToString() & " failed: " & ex.ToString())
            clsContext.Response.StatusCode = 500
        Finally
            clsContext.Response.Close()
        End Try
    End Sub

#Region " The task managers "

    ''' <summary>
    ''' The unattended work that the agency factory serves (CAgencies.Load): every two seconds the
    ''' scheduled task and the marketing task that have come due are queued for the Process Manager
    ''' (its requests wait in the queue while no service is online). A scheduled task's run is
    ''' recorded; a marketing task is marked in process.
    ''' </summary>
    Private Sub RunTaskManagers()
        Dim clsFactory As New CAgencyFactory
        Dim clsScheduler As New CSchedulerTaskManager(clsFactory)
        Dim clsMarketing As New CMarketingTaskManager(clsFactory)
        Do
            Try
                Dim clsTask As CSchedulerTask = clsScheduler.GetDueTask()
                If clsTask IsNot Nothing Then
                    Dim clsRequest As CRequest = CRequestBuilder.CreateRequest(clsTask.AgencyID, 0, 0, clsTask.ClassName)
                    clsRequest.Parameters.AddString(clsTask.InitParameters)
                    clsScheduler.SetLastRunTime(clsTask, clsFactory.ProcessManager.AddRequest(clsRequest, True))
                End If
                Dim clsMktTask As CMarketingTask = clsMarketing.GetDueMarketingTask()
                If clsMktTask IsNot Nothing Then
                    clsFactory.ProcessManager.AddRequest(MarketingRequest(clsMktTask), True)
                    Call New PhxCompS.CSystem(clsFactory.GetAgency(clsMktTask.AgencyID)).SetTaskAsInProcess(clsMktTask.TaskID)
                End If
            Catch ex As Exception
                Console.Error.WriteLine("task managers: " & ex.ToString())
            End Try
            Thread.Sleep(2000)
        Loop
    End Sub

    ''' <summary>The request of the Process Manager task that a marketing task names.</summary>
    Private Function MarketingRequest(ByVal t As CMarketingTask) As CRequest
        Select Case t.ClassName
            Case "SELRENORTasks.CSendEmailTask"
                Return CRequestBuilder.CreateSendEmailRequest(t.AgencyID, 0, t.EmployeeID, t.TaskID, t.EntityID, t.Name, _
                    t.RolodexValueList, t.TFDocumentList, t.Subject, t.ReplyToAddress, t.CC, t.BCC, t.CustomText, t.EmployeeID, _
                    t.TaskType, t.Title, t.TemplateID)
            Case "SELRENORTasks.CSendTextMessageTask"
                Return CRequestBuilder.CreateSendTextMessageRequest(t.AgencyID, 0, t.EmployeeID, t.TaskID, t.CustomText, _
                    t.RolodexValueList, t.PhoneNo_EmployeeID, t.EmployeeID, t.TaskType, t.Title)
            Case "SELRENORTasks.CCreateLetterTask"
                Return CRequestBuilder.CreateCreateLetterRequest(t.AgencyID, 0, t.EmployeeID, t.TaskID, t.EmployeeID, t.OwnerIDList, _
                    t.TaskType, t.Title, t.TemplateID)
            Case "SELRENORTasks.CCreateNotesTask"
                Return CRequestBuilder.CreateNotesRequest(t.AgencyID, 0, t.EmployeeID, t.TaskID, t.OwnerIDList, t.EmployeeID, _
                    t.EmployeeName, t.SendDt, t.Name, t.CustomText, t.CustomTitle, t.TaskType, t.Title, t.StartDt, t.LastRemindedDt, _
                    t.ReoccurringInd, t.PatternCde, t.DayFlags, t.IterationCde, t.IntervalCde, t.DayNo, t.MonthNo, t.Every, t.ReminderDesc)
            Case Else
                Return CRequestBuilder.CreateToDoListsRequest(t.AgencyID, 0, t.EmployeeID, t.TaskID, t.OwnerIDList, t.NoteTitleID, _
                    t.EmployeeID, t.EmployeeName, t.SendDt, t.Name, t.CustomText, t.CustomTitle, t.TaskType, t.Title, t.StartDt, _
                    t.LastRemindedDt, t.ReoccurringInd, t.PatternCde, t.DayFlags, t.IterationCde, t.IntervalCde, t.DayNo, t.MonthNo, _
                    t.Every, t.ReminderDesc)
        End Select
    End Function

#End Region

#Region " What a fresh machine lacks "

    ''' <summary>
    ''' Makes the environment key pair and the credential files of the system database and of each
    ''' agency database in RegServers when they are absent, and the data folder of each agency's home
    ''' path (where CPrintAcord composes the forms it prints).
    ''' </summary>
    Private Sub PrepareCredentials(ByVal sDBServer As String)
        Dim sMessage As String = ""
        If Not CDBSecure.CheckEnvironmentKeyPair(sMessage) Then
            Console.WriteLine("making the environment key pair (" & sMessage & ")")
            CDBSecure.GenerateEnvironmentKeyPair()
        End If

        PrepareCredential(sDBServer, "PHXSYS")
        Dim clsSysDatabase As CDatabase = CDBSecure.GetSecuredDatabase(sDBServer, "PHXSYS")
        Using clsReader As IDataReader = clsSysDatabase.ExecuteReader("SELECT ISNULL(Server, 'localhost') AS Server, DBName FROM RegServers")
            While clsReader.Read()
                PrepareCredential(clsReader.GetString(0), clsReader.GetString(1))
                Dim clsAgencyDatabase As CDatabase = CDBSecure.GetSecuredDatabase(clsReader.GetString(0), clsReader.GetString(1))
                Directory.CreateDirectory(Path.Combine(CStr(clsAgencyDatabase.ExecuteScalar("SELECT DefaultHomePath FROM Enterprise")), "data"))
            End While
        End Using
    End Sub

    ''' <summary>
    ''' CDBSecure.GenerateDatabaseUser makes the login and its file through the integrated login of
    ''' the database server. Under Mono, whose SqlClient reaches an integrated login only through
    ''' Kerberos, the file is written as CDBSecure writes it: "user|password" encrypted with the
    ''' public key of the environment key pair, for a database server that takes SQL logins as they
    ''' come (the SQL Server stand-in).
    ''' </summary>
    Private Sub PrepareCredential(ByVal sServer As String, ByVal sCatalog As String)
        Dim sFolder As String = CServerSettings.DatabaseCredentialsFolder
        Dim sFile As String = Path.Combine(sFolder, sServer & "." & sCatalog & ".cred")
        If File.Exists(sFile) Then Return

        If Type.GetType("Mono.Runtime") Is Nothing Then
            CDBSecure.GenerateDatabaseUser(sServer, sCatalog)
            Return
        End If

        Console.WriteLine("writing " & sFile)
        Directory.CreateDirectory(sFolder)
        Dim sKeyFile As String = Path.GetTempFileName()
        Try
            CDBSecure.ExportEnvironmentKeyPairToFile(sKeyFile)
            Using clsRSA As New RSACryptoServiceProvider
                clsRSA.ImportCspBlob(File.ReadAllBytes(sKeyFile))
                Dim sCredential As String = "ZZZ" & RandomText(10) & "|" & RandomText(16)
                File.WriteAllBytes(sFile, clsRSA.Encrypt(Text.Encoding.ASCII.GetBytes(sCredential), False))
            End Using
        Finally
            File.Delete(sKeyFile)
        End Try
    End Sub

    Private Function RandomText(ByVal iLength As Integer) As String
        Const sCHARACTERS As String = "abcdefghijkmnopqrstuvwxyzABCDEFGHJKLMNPQRSTUVWXYZ23456789"
        Dim bytaRandom(iLength - 1) As Byte
        Using clsRandom As New RNGCryptoServiceProvider
            clsRandom.GetBytes(bytaRandom)
        End Using
        Dim sbText As New Text.StringBuilder
        For Each b As Byte In bytaRandom
            sbText.Append(sCHARACTERS(b Mod sCHARACTERS.Length))
        Next
        Return sbText.ToString()
    End Function

#End Region

End Module
