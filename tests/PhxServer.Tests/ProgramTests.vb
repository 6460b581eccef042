Imports MelviVan
Imports ObvaNex
Imports PhxLibS
Imports PhxPolenv

''' <summary>
''' The programs that the policy engine (009 CPolicy) runs from the agency's server folder, each
''' started by the code that launches it, on the started server's agency and Process Manager queue:
''' ImportAL3, ClaimXMLImporter and AcordXMLImporter (for a running request of the queue) and
''' GARRATIXPolicySummary (after a save with the summary asked for). Each test works in an entity of
''' its own; its request IDs are the queue's.
''' </summary>
<Collection("Server")>
Public Class ProgramTests

    ''' <summary>
    ''' This is the shared server fixture. It provides the server's Root folder, the database server
    ''' and the SQL helpers used to set up and check rows.
    ''' </summary>
    Private ReadOnly mclsServer As ServerFixture
    ''' <summary>
    ''' The counter is Shared, because xUnit builds a new instance for each test, and names must
    ''' stay distinct across all tests in a run.
    ''' </summary>
    Private Shared miNext As Integer

    Public Sub New(ByVal clsServer As ServerFixture)
        mclsServer = clsServer
    End Sub

#Region " Helpers "

    Private Shared Function Unique(ByVal sPrefix As String) As String
        ' The counter is incremented before it is formatted, so the first name is prefix & "0001".
        ' Past 9999 the number grows to five digits.
        Return sPrefix & Threading.Interlocked.Increment(miNext).ToString("0000")
    End Function

    Private Function NewProfile(ByVal iClass As Integer, ByVal sName As String, Optional ByVal iEntityID As Object = Nothing) As Integer
        ' The same text is stored as both Name and Code. iEntityID is typed Object so callers can
        ' leave it as Nothing.
        Return mclsServer.NewID("INSERT INTO Profile (ProfileClassID, Name, Code, EntityID) VALUES (@Class, @Name, @Name, @EntityID)", _
            "@Class", iClass, "@Name", sName, "@EntityID", iEntityID)
    End Function

    ''' <summary>An entity with a branch and a clerk, and a company group with one company of the NAIC code.</summary>
    Private Class CWorld
        ''' <summary>
        ''' The world's unique name, from Unique. It is used as the policy number, the folder name,
        ''' the user name and the start of every profile name.
        ''' </summary>
        Public Name As String
        Public EntityID As Integer
        Public BranchID As Integer
        Public EmployeeID As Integer
        Public GroupProfileID As Integer
        Public CompanyNAICID As Integer
        ''' <summary>
        ''' The NAIC code the test files carry. The company row of this world is registered under
        ''' it.
        ''' </summary>
        Public NAIC As String
    End Class

    Private Function NewWorld() As CWorld
        Dim w As New CWorld
        w.Name = Unique("PRG")
        ' The code is "N" plus the name's last four characters. For example, PRG0007 gives N0007,
        ' so each world's company code is different.
        w.NAIC = "N" & w.Name.Substring(w.Name.Length - 4)
        w.EntityID = mclsServer.NewID("INSERT INTO Entity (ProfileID) VALUES (@P)", "@P", NewProfile(11, w.Name & "Entity"))
        w.BranchID = mclsServer.NewID("INSERT INTO Branch (EntityID, ProfileID) VALUES (@E, @P)", "@E", w.EntityID, "@P", NewProfile(10, w.Name & "Branch"))
        w.EmployeeID = mclsServer.NewID("INSERT INTO Employee (UserName, ProfileID, EntityID) VALUES (@U, @P, @E)", _
            "@U", w.Name, "@P", NewProfile(7, w.Name & " Clerk"), "@E", w.EntityID)
        w.GroupProfileID = NewProfile(6, w.Name & "Group")
        ' The group's CSETName is the world's name. Its profile ID is what the import calls
        ' receive as the company group.
        Dim iGroupID As Integer = mclsServer.NewID("INSERT INTO CompanyGroup (ProfileID, CSETName) VALUES (@P, @C)", "@P", w.GroupProfileID, "@C", w.Name)
        ' This row links the company's profile, the group, the NAIC code and the entity. The
        ' import tests expect their policies to end up under this CompanyNAICID.
        w.CompanyNAICID = mclsServer.NewID("INSERT INTO CompanyNAIC (ProfileID, CompanyGroupID, NAICCode, EntityID) VALUES (@P, @G, @N, @E)", _
            "@P", NewProfile(13, w.Name & "Company"), "@G", iGroupID, "@N", w.NAIC, "@E", w.EntityID)
        Return w
    End Function

    ''' <summary>
    ''' The agency as the Process Manager's task mounts it, its server folder this one (where the
    ''' programs lie beside the server), with the queue of the started server's system database.
    ''' </summary>
    Private Function Agency() As CAgency
        ' The system database comes from CDBSecure for the fixture's database server, with no
        ' credentials given here.
        Dim clsSystem As CDatabase = CDBSecure.GetSecuredDatabase(mclsServer.DBServer, "PHXSYS")
        Dim sBin As String = AppDomain.CurrentDomain.BaseDirectory
        ' Agency 1 is built over the system database and the test binaries' folder, with a Process
        ' Manager that uses the same Global\Data path as ProcessManagerTests.
        Return New CAgencyFactory(clsSystem, sBin, New CProcessManager(clsSystem, Path.Combine(sBin, "Global", "Data"))).GetAgency(1)
    End Function

    ''' <summary>A request of the queue that a worker runs (the service leaves a running request alone).</summary>
    Private Function RunningRequest(ByVal clsAgency As CAgency, ByVal w As CWorld, ByVal sTask As String) As Integer
        ' The task name takes the same "SELRENORTasks." prefix as the function names in
        ' ProcessManagerTests. The branch and clerk come from the world.
        Dim clsRequest As New CRequest("SELRENORTasks." & sTask, 1, w.BranchID, w.EmployeeID)
        ' Because the request is stored as already running, the launchers can write progress to it
        ' while no worker takes it up.
        clsRequest.Status = enumRequestStatus.Running
        ' The queue's AddRequest returns an Object, hence the CInt.
        Return CInt(clsAgency.ProcessManager.Queue.AddRequest(clsRequest))
    End Function

    Private Function StatusText(ByVal iRequestID As Integer) As String
        ' StatusText is where the launchers leave their final "x|y|message" text, which the tests
        ' compare in full.
        Return CStr(mclsServer.Row("PHXSYS", "SELECT StatusText FROM PMRequest WHERE PMRequestID = @R", "@R", iRequestID)("StatusText"))
    End Function

    ''' <summary>The task's status notify: no abort asked, unless Aborts is set.</summary>
    Private Class CNotify
        Implements ITaskStatusNotify
        ''' <summary>
        ''' This is the count returned through AbortRequests. It is zero unless a test sets it.
        ''' </summary>
        Public Aborts As Integer
        Public ReadOnly Property AbortRequests As Integer Implements ITaskStatusNotify.AbortRequests
            Get
                Return Aborts
            End Get
        End Property
        ''' <summary>
        ''' Status updates are dropped. The tests read the request's StatusText row instead.
        ''' </summary>
        Public Sub UpdateStatus(ByVal sStatus As String) Implements ITaskStatusNotify.UpdateStatus
        End Sub
    End Class

    ''' <summary>A folder of its own for the test's files: the input file's, the archive and the error folder.</summary>
    Private Function NewFolder(ByVal w As CWorld) As String
        ' The folder sits under the fixture's Root and is named after the world, so tests never
        ' share files.
        Dim sFolder As String = Path.Combine(mclsServer.Root, w.Name)
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    ''' <summary>Imports through AcordXMLImporter a policy of the world's company, with the insured element given.</summary>
    Private Function ImportNewPolicyXML(ByVal w As CWorld, ByVal sInsured As String) As enumImportAL3PolicyFileResults
        Dim clsAgency As CAgency = Agency()
        Dim sFolder As String = NewFolder(w)
        Dim sFile As String = Path.Combine(sFolder, "new.xml")
        ' The file is an add request (PersAutoPolicyAddRq) for the world's policy number and NAIC
        ' code, with a term premium of 320. The caller supplies only the insured element.
        File.WriteAllText(sFile, "<ACORD><InsuranceSvcRq><PersAutoPolicyAddRq>" & _
            "<PolicyInfo><PolicyNo>" & w.Name & "</PolicyNo><LOBCd>AUTOP</LOBCd><NAICCd>" & w.NAIC & "</NAICCd>" & _
            "<EffDt>2024-03-01</EffDt><ExpDt>2025-03-01</ExpDt><CurTermAmt>320</CurTermAmt></PolicyInfo>" & _
            sInsured & "</PersAutoPolicyAddRq></InsuranceSvcRq></ACORD>")
        ' An archive folder is given and the error folder is left empty.
        Return New CPolicy(clsAgency, w.EmployeeID).LaunchImportXMLFile(sFile, w.GroupProfileID, _
            New CNotify, RunningRequest(clsAgency, w, "CImportAL3PolicyFileTask"), 0, Path.Combine(sFolder, "archive"), "", w.EntityID, w.BranchID)
    End Function

    ''' <summary>An AL3 group: its name, its 3-digit length and the fields at their 1-based positions.</summary>
    Private Shared Function Group(ByVal sName As String, ByVal iLength As Integer, ByVal ParamArray oaFields() As Object) As String
        ' The group starts as iLength spaces. Its first seven characters are the four-character
        ' name and the length in three digits; for example, Group("3MTG", 240) starts "3MTG240"
        ' and the rest is spaces.
        Dim ac() As Char = New String(" "c, iLength).ToCharArray()
        Call (sName & iLength.ToString("000")).CopyTo(0, ac, 0, 7)
        ' Fields come in pairs of position and value. Position 22 with "3" puts "3" at index 21. A
        ' value that runs past iLength makes CopyTo throw.
        For i As Integer = 0 To oaFields.Length - 1 Step 2
            CStr(oaFields(i + 1)).CopyTo(0, ac, CInt(oaFields(i)) - 1, CStr(oaFields(i + 1)).Length)
        Next
        Return New String(ac)
    End Function

    ''' <summary>
    ''' A new-business transaction of a personal auto policy of the company, for the insured (without
    ''' its policy group when asked).
    ''' </summary>
    Private Shared Function AL3Policy(ByVal w As CWorld, ByVal sPolicyNo As String, ByVal iSeq As Integer, ByVal sInsured As String, _
            Optional ByVal bPolicyGroup As Boolean = True) As String
        ' The groups go in this order, each ending in CRLF: the 2TRG transaction group (sequence
        ' as 4 digits at 143, "NBS" at 168), then 5BPI (policy number at 31, NAIC at 66, "AUTOP"
        ' at 72, dates at 258 and 266) unless it is left out, then 5BIS (insured at 40, world name
        ' at 67), then 9BIS (the address).
        Return Group("2TRG", 220, 22, "3", 143, iSeq.ToString("0000"), 168, "NBS", 205, "20240301") & vbCrLf & _
            If(bPolicyGroup, Group("5BPI", 300, 11, "F10001", 31, sPolicyNo, 66, w.NAIC, 72, "AUTOP", 258, "20240301", 266, "20250301") & vbCrLf, "") & _
            Group("5BIS", 200, 11, "B10001", 17, "F15BPI0001", 31, "P", 40, sInsured, 67, w.Name) & vbCrLf & _
            Group("9BIS", 130, 11, "B20001", 17, "F15BPI0001", 31, "1 Main St", 91, "Barre", 110, "VT", 112, "05641") & vbCrLf
    End Function

    ''' <summary>
    ''' A new personal auto policy of the client, numbered as the world, from the company, in force from
    ''' 3/1/2024, saved (with the summary cache asked for when asked). Returns its ID.
    ''' </summary>
    Private Function SaveNewPolicy(ByVal clsAgency As CAgency, ByVal w As CWorld, ByVal iClientID As Integer, ByVal decPremium As Decimal, _
            ByVal bCacheSummary As Boolean) As Integer
        Dim clsPolicy As New CPolicy(clsAgency, w.EmployeeID)
        ' The XSet is created for line of business AUTOP, and its PolicyInfo row gets the world's
        ' name as PolicyNo through the new row's XSETID.
        Dim clsXSet As TalleVo.CXSet = clsPolicy.CreateNewXSet("AUTOP", Nothing)
        clsXSet.Field(clsXSet.AddNew("PolicyInfo")("XSETID").Value.ToString(), "PolicyNo").Value = w.Name
        ' This is the header recordset for the world's entity and the given client. Its fields are
        ' filled in before the save.
        Dim rsHeader As ADODB.Recordset = clsPolicy.GetPolicyHeader(w.EntityID, iClientID, 0)
        rsHeader.Fields("PolicyNo").Value = w.Name
        rsHeader.Fields("CompanyNAICID").Value = w.CompanyNAICID
        ' PolLOBID is looked up by the code "AUTOP", so the header matches the XSet's line of
        ' business.
        rsHeader.Fields("PolLOBID").Value = CInt(mclsServer.Row("Agency", "SELECT PolLOBID FROM PolLOB WHERE LOBCd = 'AUTOP'")("PolLOBID"))
        rsHeader.Fields("EffDt").Value = New Date(2024, 3, 1)
        rsHeader.Fields("ExpDt").Value = New Date(2025, 3, 1)
        rsHeader.Fields("Premium").Value = decPremium
        rsHeader.Fields("Status").Value = "A"
        ' Update commits the field changes to the recordset before it is passed to SavePolicy.
        rsHeader.Update()
        ' The XSet is serialized with the agency's policy configuration. bCacheSummary is passed
        ' as the last argument.
        Dim clsSaved As Collection = clsPolicy.SavePolicy(CPolicyUtility.SerializeXSet(CType(clsAgency.PolicyConfig.getPolConfig, PHXPolicyCfg.CPolConfig), clsXSet), _
            rsHeader, enumSavePolicyFlags.None, Nothing, False, False, bCacheSummary)
        ' The save's "Results" recordset carries the new policy's ID.
        Return CInt(CType(clsSaved("Results"), ADODB.Recordset).Fields("PolicyID").Value)
    End Function

#End Region

    <Fact>
    Public Sub AL3FileOfTwoPoliciesIsImportedByImportAL3AndArchived()
        Dim w As CWorld = NewWorld()
        Dim sFolder As String = NewFolder(w)
        Dim sFile As String = Path.Combine(sFolder, "two.al3")
        ' The file is a 1MHG header group, two policies numbered name-1 and name-2 with sequences
        ' 1 and 2, and a 3MTG trailer group.
        File.WriteAllText(sFile, Group("1MHG", 100, 47, "K" & w.Name, 79, "000001") & vbCrLf & AL3Policy(w, w.Name & "-1", 1, "ANN") & _
            AL3Policy(w, w.Name & "-2", 2, "BOB") & Group("3MTG", 240) & vbCrLf)
        Dim clsAgency As CAgency = Agency()
        ' The launcher is given this request's ID, so its final status text lands on the row that
        ' StatusText reads.
        Dim iRequestID As Integer = RunningRequest(clsAgency, w, "CImportAL3PolicyFileTask")

        Dim eResult As enumImportAL3PolicyFileResults = New CPolicy(clsAgency, w.EmployeeID).LaunchImportAL3PolicyFile(sFile, w.GroupProfileID, _
            New CNotify, iRequestID, 0, Path.Combine(sFolder, "archive"), Path.Combine(sFolder, "error"), w.EntityID, w.BranchID)

        Assert.Equal(enumImportAL3PolicyFileResults.ipfSuccessAllProcessed, eResult)
        ' Policies are counted by entity, company and the world's "name-" prefix, so the count of
        ' two comes only from this file.
        Assert.Equal(2, CInt(mclsServer.Row("Agency", "SELECT COUNT(*) AS N FROM Policy WHERE EntityID = @E AND CompanyNAICID = @C AND PolicyNo LIKE @P", _
            "@E", w.EntityID, "@C", w.CompanyNAICID, "@P", w.Name & "-%")("N")))
        ' The input file is gone from the folder and sits in the archive under the same name.
        Assert.False(File.Exists(sFile))
        Assert.True(File.Exists(Path.Combine(sFolder, "archive", "two.al3")))
        Assert.Equal("3|3|All policies were imported successfully.", StatusText(iRequestID))
    End Sub

    <Fact>
    Public Sub MalformedAL3FileLandsInTheErrorFolderWithAVerificationError()
        Dim w As CWorld = NewWorld()
        Dim sFolder As String = NewFolder(w)
        Dim sFile As String = Path.Combine(sFolder, "bad.al3")
        ' A message whose one transaction has no policy group (5BPI).
        File.WriteAllText(sFile, Group("1MHG", 100, 47, "K" & w.Name, 79, "000001") & vbCrLf & AL3Policy(w, w.Name & "-1", 1, "ANN", False) & _
            Group("3MTG", 240) & vbCrLf)
        Dim clsAgency As CAgency = Agency()
        Dim iRequestID As Integer = RunningRequest(clsAgency, w, "CImportAL3PolicyFileTask")

        ' No archive folder is given here, and the error folder is set.
        Dim eResult As enumImportAL3PolicyFileResults = New CPolicy(clsAgency, w.EmployeeID).LaunchImportAL3PolicyFile(sFile, w.GroupProfileID, _
            New CNotify, iRequestID, 0, "", Path.Combine(sFolder, "error"), w.EntityID, w.BranchID)

        Assert.Equal(enumImportAL3PolicyFileResults.ipfVerificationError, eResult)
        Assert.False(File.Exists(sFile))
        ' The copy in the error folder gains the ".error" extension.
        Assert.True(File.Exists(Path.Combine(sFolder, "error", "bad.al3.error")))
        ' No policy with the file's number was saved.
        Assert.Equal(0, CInt(mclsServer.Row("Agency", "SELECT COUNT(*) AS N FROM Policy WHERE PolicyNo = @P", "@P", w.Name & "-1")("N")))
        Assert.Equal("3|1|None of the policies were imported due to verification errors.", StatusText(iRequestID))
    End Sub

    <Fact>
    Public Sub AbortAskedWhileImportAL3RunsLetsItFinishAndReturnsItsResult()
        Dim w As CWorld = NewWorld()
        Dim sFolder As String = NewFolder(w)
        Dim sFile As String = Path.Combine(sFolder, "many.al3")
        ' Policies enough that the import outlasts two of the launcher's 3-second waits.
        Dim sbFile As New Text.StringBuilder(Group("1MHG", 100, 47, "K" & w.Name, 79, "000001") & vbCrLf)
        For i As Integer = 1 To 50
            sbFile.Append(AL3Policy(w, w.Name & "-" & i, i, "ANN"))
        Next
        File.WriteAllText(sFile, sbFile.ToString() & Group("3MTG", 240) & vbCrLf)
        Dim clsAgency As CAgency = Agency()
        Dim iRequestID As Integer = RunningRequest(clsAgency, w, "CImportAL3PolicyFileTask")
        ' The clock starts before the launch, so the elapsed time below covers the launcher's
        ' waits.
        Dim dtStart As Date = Date.UtcNow

        ' The abort is asked from the start; the launcher releases its abort mutex once, at its first wait.
        ' Under Mono the importer cannot open that mutex, so it imports the whole file.
        Dim eResult As enumImportAL3PolicyFileResults = New CPolicy(clsAgency, w.EmployeeID).LaunchImportAL3PolicyFile(sFile, w.GroupProfileID, _
            New CNotify With {.Aborts = 1}, iRequestID, 0, Path.Combine(sFolder, "archive"), Path.Combine(sFolder, "error"), w.EntityID, w.BranchID)

        ' More than 6 seconds passed, which shows the launcher did not return at its first wait
        ' after the abort. The result and text then match an import of the whole file.
        Assert.True(Date.UtcNow - dtStart > TimeSpan.FromSeconds(6))
        Assert.Equal(enumImportAL3PolicyFileResults.ipfSuccessAllProcessed, eResult)
        Assert.Equal("3|3|All policies were imported successfully.", StatusText(iRequestID))
    End Sub

    <Fact>
    Public Sub SaveWithTheSummaryAskedForLeavesThePolicysSummaryRow()
        Dim w As CWorld = NewWorld()
        ' The client is a profile of class 1 in the world's entity, and the policy header is built
        ' for it.
        Dim iClientID As Integer = NewProfile(1, w.Name & "Client", w.EntityID)
        ' The clerk's permissions in the entity: none granted (the summary's SSN and commission checks read them).
        mclsServer.Execute("Agency", "INSERT INTO SecEmployeeBranch (EmployeeID, BranchID, ACList, RoleList) VALUES (@E, @B, @ACList, 0)", _
            "@E", w.EmployeeID, "@B", w.EntityID, "@ACList", LibraryTests.EncodedACList(New String("@"c, 80)))
        ' True asks the save to build the summary.
        Dim iPolicyID As Integer = SaveNewPolicy(Agency(), w, iClientID, 100D, True)

        Dim clsRow As Dictionary(Of String, Object) = Nothing
        Dim dtEnd As Date = Date.UtcNow.AddSeconds(60)
        ' The summary row appears after SavePolicy returns, so the loop polls every 200 ms for up
        ' to 60 s. Row gives Nothing until the row exists.
        Do While clsRow Is Nothing AndAlso Date.UtcNow < dtEnd
            Threading.Thread.Sleep(200)
            clsRow = mclsServer.Row("Agency", "SELECT SummaryData FROM PolicySummary WHERE PolicyID = @P", "@P", iPolicyID)
        Loop
        Assert.NotNull(clsRow)
        ' The summary's HTML must contain a table cell holding the policy number, which is the
        ' world's name.
        Assert.Contains("<td>" & w.Name & "</td>", CStr(clsRow("SummaryData")))
    End Sub

    <Fact>
    Public Sub AcordXMLFileOfAPolicyOnFileIsImportedByAcordXMLImporterAsItsNewVersion()
        Dim w As CWorld = NewWorld()
        Dim clsAgency As CAgency = Agency()
        ' The policy already on file has a premium of 500 and no summary, so the XML below is a
        ' change to an existing policy.
        Dim iPolicyID As Integer = SaveNewPolicy(clsAgency, w, NewProfile(1, w.Name & "Client", w.EntityID), 500D, False)
        Dim sFolder As String = NewFolder(w)
        Dim sFile As String = Path.Combine(sFolder, "policy.xml")
        ' A change request (PersAutoPolicyModRq) for the same policy number and NAIC code. It
        ' carries a premium of 777.50 and a VIN of "VIN" plus the name.
        File.WriteAllText(sFile, "<ACORD><InsuranceSvcRq><PersAutoPolicyModRq>" & _
            "<PolicyInfo><PolicyNo>" & w.Name & "</PolicyNo><LOBCd>AUTOP</LOBCd><NAICCd>" & w.NAIC & "</NAICCd>" & _
            "<EffDt>2024-03-01</EffDt><ExpDt>2025-03-01</ExpDt><CurTermAmt>777.50</CurTermAmt></PolicyInfo>" & _
            "<Insured><NameTcd>P</NameTcd><FName>Ann</FName><LName>" & w.Name & "</LName><Address><Addr1>1 Main St</Addr1><StateCd>VT</StateCd></Address></Insured>" & _
            "<Vehicle><VIN>VIN" & w.Name & "</VIN><ModelYear>2020</ModelYear></Vehicle>" & _
            "</PersAutoPolicyModRq></InsuranceSvcRq></ACORD>")
        Dim iRequestID As Integer = RunningRequest(clsAgency, w, "CImportAL3PolicyFileTask")

        Dim eResult As enumImportAL3PolicyFileResults = New CPolicy(clsAgency, w.EmployeeID).LaunchImportXMLFile(sFile, w.GroupProfileID, _
            New CNotify, iRequestID, 0, Path.Combine(sFolder, "archive"), Path.Combine(sFolder, "error"), w.EntityID, w.BranchID)

        Assert.Equal(enumImportAL3PolicyFileResults.ipfSuccessAllProcessed, eResult)
        ' The same PolicyID now has the file's premium, so the import updated the existing policy
        ' instead of adding a new one.
        Assert.Equal(777.5D, CDec(mclsServer.Row("Agency", "SELECT Premium FROM Policy WHERE PolicyID = @P", "@P", iPolicyID)("Premium")))
        ' There are two tracking rows for the policy: the version saved first and the one the
        ' import made.
        Assert.Equal(2, CInt(mclsServer.Row("Agency", "SELECT COUNT(*) AS N FROM PolTracking WHERE PolicyID = @P", "@P", iPolicyID)("N")))
        ' The VIN is reached through the policy's current PolTrackingID, which shows that the
        ' policy now points at the imported version.
        Assert.Equal("VIN" & w.Name, mclsServer.Row("Agency", "SELECT V.VIN FROM XSETVehicle V JOIN PolTracking T ON T.XSETHeaderID = V.XSETHeaderID " & _
            "JOIN Policy P ON P.PolTrackingID = T.PolTrackingID WHERE P.PolicyID = @P", "@P", iPolicyID)("VIN"))
        Assert.True(File.Exists(Path.Combine(sFolder, "archive", "policy.xml")))
        Assert.Equal("3|3|All policies were imported successfully.", StatusText(iRequestID))
    End Sub

    <Fact>
    Public Sub ClaimXMLFileIsImportedByClaimXMLImporterAsAClaimOfThePolicy()
        Dim w As CWorld = NewWorld()
        Dim clsAgency As CAgency = Agency()
        Dim iPolicyID As Integer = SaveNewPolicy(clsAgency, w, NewProfile(1, w.Name & "Client", w.EntityID), 500D, False)
        Dim sFolder As String = NewFolder(w)
        Dim sFile As String = Path.Combine(sFolder, "claims.xml")
        ' A claims notification for the world's policy and NAIC code. The company's claim code is
        ' "C" plus the name, with a loss date of 6/5/2024 and a description.
        File.WriteAllText(sFile, "<ACORD><ClaimsSvcRs><ClaimsNotificationAddRs>" & _
            "<Policy><PolicyNumber>" & w.Name & "</PolicyNumber><NAICCd>" & w.NAIC & "</NAICCd></Policy>" & _
            "<ClaimsOccurrence><ItemIdInfo><InsurerId>C" & w.Name & "</InsurerId></ItemIdInfo><LossDt>2024-06-05</LossDt>" & _
            "<ClaimsReported><ReportedDt>2024-06-06</ReportedDt></ClaimsReported><IncidentDesc>Rear-ended at a light</IncidentDesc></ClaimsOccurrence>" & _
            "</ClaimsNotificationAddRs></ClaimsSvcRs></ACORD>")
        Dim iRequestID As Integer = RunningRequest(clsAgency, w, "CImportAL3PolicyFileTask")

        Dim eResult As enumImportAL3PolicyFileResults = New CPolicy(clsAgency, w.EmployeeID).LaunchImportXMLClaimFile(sFile, w.GroupProfileID, _
            New CNotify, iRequestID, 0, Path.Combine(sFolder, "archive"), Path.Combine(sFolder, "error"), w.EntityID, w.BranchID)

        Assert.Equal(enumImportAL3PolicyFileResults.ipfSuccessAllProcessed, eResult)
        ' The claim is found through the policy's current tracking ID and the company's claim code
        ' taken from the file.
        Dim clsClaim As Dictionary(Of String, Object) = mclsServer.Row("Agency", "SELECT K.ClaimCode, K.LossDt, K.LossDesc FROM PolClaim K " & _
            "JOIN Policy P ON P.PolTrackingID = K.PolTrackingID WHERE P.PolicyID = @P AND K.CoClaimCode = @C", "@P", iPolicyID, "@C", "C" & w.Name)
        ' The dates are compared as yyyy-MM-dd strings, so any time of day stored with the loss
        ' date does not matter.
        Assert.Equal({"2024-06-05", "Rear-ended at a light"}, {CDate(clsClaim("LossDt")).ToString("yyyy-MM-dd"), CStr(clsClaim("LossDesc"))})
        ' The claim activity row of type 1 for the company's claim code carries the same ClaimCode
        ' that the claim was given.
        Assert.Equal(CStr(clsClaim("ClaimCode")), CStr(mclsServer.Row("Agency", "SELECT ClaimCd FROM LOGClaimActivity WHERE CoClaimCd = @C AND ClaimActivityType = 1", _
            "@C", "C" & w.Name)("ClaimCd")))
        Assert.True(File.Exists(Path.Combine(sFolder, "archive", "claims.xml")))
        Assert.Equal("3|3|All claims were imported successfully.", StatusText(iRequestID))
    End Sub

    <Fact>
    Public Sub AcordXMLPolicyOfAnInsuredNotOnFileIsImportedForANewClientOfItsName()
        Dim w As CWorld = NewWorld()
        ' The first name comes in lowercase. The expected name is "Ann" plus the world's name with
        ' its first letter kept and the rest lowercased, so PRG0003 gives "Ann Prg0003".
        Assert.Equal(enumImportAL3PolicyFileResults.ipfSuccessAllProcessed, ImportNewPolicyXML(w, "<Insured><NameInfo><NameTcd>P</NameTcd><FName>ann</FName><LName>" & w.Name & "</LName></NameInfo></Insured>"))
        Dim clsPolicy As Dictionary(Of String, Object) = mclsServer.Row("Agency", "SELECT C.Name, P.Premium FROM Policy P JOIN Profile C ON C.ProfileID = P.Client_ProfileID " & _
            "WHERE P.PolicyNo = @N AND P.CompanyNAICID = @C", "@N", w.Name, "@C", w.CompanyNAICID)
        Assert.Equal("Ann " & w.Name.Substring(0, 1) & w.Name.Substring(1).ToLower(), CStr(clsPolicy("Name")))
        ' The premium comes from the file's CurTermAmt of 320.
        Assert.Equal(320D, CDec(clsPolicy("Premium")))
    End Sub

    <Fact>
    Public Sub AcordXMLPolicyOfAnInsuredWithNoNameIsImportedForANewClientWithNoName()
        Dim w As CWorld = NewWorld()
        ' The insured element has no name at all.
        Assert.Equal(enumImportAL3PolicyFileResults.ipfSuccessAllProcessed, ImportNewPolicyXML(w, "<Insured></Insured>"))
        Dim clsPolicy As Dictionary(Of String, Object) = mclsServer.Row("Agency", "SELECT C.Name, C.SortName, C.EntityID FROM Policy P JOIN Profile C ON C.ProfileID = P.Client_ProfileID " & _
            "WHERE P.PolicyNo = @N AND P.CompanyNAICID = @C", "@N", w.Name, "@C", w.CompanyNAICID)
        ' The new client's Name is empty, its SortName is a single space, and it belongs to the
        ' world's entity.
        Assert.Equal({"", " ", CStr(w.EntityID)}, {CStr(clsPolicy("Name")), CStr(clsPolicy("SortName")), CStr(clsPolicy("EntityID"))})
    End Sub

End Class
