Imports MelviVan
Imports PhxLibS

''' <summary>
''' The import and output side of the policy engine: AL3 download files of policies, commissions
''' and company messages imported into the agency (mounted in this process against the started
''' server's database, as the importer program mounts it), and over the started server the policy
''' summary, the ACORD forms printed for a policy, the web-link look-ups and the merge fields.
''' </summary>
<Collection("Server")>
Public Class ImportTests

    ''' <summary>
    ''' The fixture of the "Server" collection gives every helper here its database server name,
    ''' agency folder, row inserts that return keys, sessions and the send of server methods.
    ''' </summary>
    Private ReadOnly mclsServer As ServerFixture
    ''' <summary>
    ''' Shared because xUnit makes a new instance of the class for each test, and incremented with
    ''' Interlocked so each call of Unique gets a new number.
    ''' </summary>
    Private Shared miNext As Integer

    ''' <summary>
    ''' xUnit passes in the collection's fixture, so each test of the "Server" collection works
    ''' against one server and database.
    ''' </summary>
    Public Sub New(ByVal clsServer As ServerFixture)
        mclsServer = clsServer
    End Sub

#Region " Helpers "

    ''' <summary>
    ''' Appends the counter's next value with at least three digits: the seventh call with "IM"
    ''' gives "IM007", and past 999 the suffix grows to four digits.
    ''' </summary>
    Private Shared Function Unique(ByVal sPrefix As String) As String
        Return sPrefix & Threading.Interlocked.Increment(miNext).ToString("000")
    End Function

    ''' <summary>The first column of each row of a query.</summary>
    Private Function Column(ByVal sSQL As String, ByVal ParamArray oaNamesAndValues() As Object) As List(Of Object)
        Dim clsValues As New List(Of Object)
        ' Each query opens its own connection to the Agency catalog with the tests login, and the
        ' Using closes it once the rows are read.
        Using clsConnection As New SqlClient.SqlConnection("Data Source=" & mclsServer.DBServer & ";Initial Catalog=Agency;User ID=tests;Password=tests")
            clsConnection.Open()
            Dim clsCommand As New SqlClient.SqlCommand(sSQL, clsConnection)
            ' Parameters come in name/value pairs: even indexes are names and the next index is
            ' their value. An odd count makes the last name's value lookup throw.
            For i As Integer = 0 To oaNamesAndValues.Length - 1 Step 2
                clsCommand.Parameters.AddWithValue(CStr(oaNamesAndValues(i)), oaNamesAndValues(i + 1))
            Next
            Using clsReader As SqlClient.SqlDataReader = clsCommand.ExecuteReader()
                Do While clsReader.Read()
                    ' Only column 0 is kept, in its database type, so callers use Cast(Of String)
                    ' only on queries that build a string.
                    clsValues.Add(clsReader.GetValue(0))
                Loop
            End Using
        End Using
        ' A query with no rows gives an empty list, which lets the tests assert a count of zero.
        Return clsValues
    End Function

    ''' <summary>An entity with a branch and an employee, a company group with a company (NAIC) and a contract.</summary>
    Private Class CWorld
        ''' <summary>
        ''' The unique name marks every row, folder and session of the world, so tests sharing the
        ''' database do not see each other's data.
        ''' </summary>
        Public Name As String
        Public EntityID As Integer
        Public BranchID As Integer
        ''' <summary>
        ''' Held as Short because the activity insert, the importer's CPolicy and AddSession take it
        ''' as it is.
        ''' </summary>
        Public EmployeeID As Short
        ''' <summary>
        ''' The profile of the company group, not the CompanyGroup key. The importer gets this
        ''' profile, and company-message notes are queried by it as their owner.
        ''' </summary>
        Public GroupProfileID As Integer
        Public CompanyNAICID As Integer
        ''' <summary>
        ''' Written into the file header and into each commission summary. It is the contract
        ''' inserted for this world's group, entity and branch.
        ''' </summary>
        Public ContractNo As String
        ''' <summary>
        ''' Written into every policy group and statement line. It matches the CompanyNAIC row of
        ''' the world.
        ''' </summary>
        Public NAICCode As String
    End Class

    ''' <summary>
    ''' Rows go in the order their references need: profiles, the entity, its branch, the employee
    ''' of both, the group, its NAIC company under the entity, and last the contract tying group,
    ''' entity and branch.
    ''' </summary>
    Private Function NewWorld() As CWorld
        Dim w As New CWorld
        w.Name = Unique("IM")
        w.EntityID = mclsServer.NewID("INSERT INTO Entity (ProfileID) VALUES (@P)", "@P", NewProfile(11, w.Name & " Agency"))
        w.BranchID = mclsServer.NewID("INSERT INTO Branch (EntityID, ProfileID) VALUES (@E, @P)", "@E", w.EntityID, "@P", NewProfile(10, w.Name & " Branch"))
        w.EmployeeID = CShort(mclsServer.NewID("INSERT INTO Employee (UserName, ProfileID, EntityID, BranchID) VALUES (@U, @P, @E, @B)", _
            "@U", w.Name, "@P", NewProfile(7, w.Name & " Clerk"), "@E", w.EntityID, "@B", w.BranchID))
        w.GroupProfileID = NewProfile(6, w.Name & " Group")
        Dim iGroupID As Integer = mclsServer.NewID("INSERT INTO CompanyGroup (ProfileID, CSETName) VALUES (@P, @C)", "@P", w.GroupProfileID, "@C", w.Name)
        ' Read right after Unique has incremented the counter. When Unique gave "IM007", the code
        ' is "10007".
        w.NAICCode = (10000 + miNext).ToString()
        w.CompanyNAICID = mclsServer.NewID("INSERT INTO CompanyNAIC (ProfileID, CompanyGroupID, NAICCode, EntityID) VALUES (@P, @G, @N, @E)", _
            "@P", NewProfile(13, w.Name & " Mutual"), "@G", iGroupID, "@N", w.NAICCode, "@E", w.EntityID)
        ' For example "KIM007" for the world "IM007".
        w.ContractNo = "K" & w.Name
        mclsServer.Execute("Agency", "INSERT INTO CompanyContractNo (CompanyGroupID, EntityID, BranchID, ContractNo) VALUES (@G, @E, @B, @K)", _
            "@G", iGroupID, "@E", w.EntityID, "@B", w.BranchID, "@K", w.ContractNo)
        Return w
    End Function

    Private Function NewProfile(ByVal iClass As Integer, ByVal sName As String) As Integer
        Return mclsServer.NewID("INSERT INTO Profile (ProfileClassID, Name, Code) VALUES (@Class, @Name, @Name)", "@Class", iClass, "@Name", sName)
    End Function

    ''' <summary>An AL3 group: its name, its 3-digit length and the fields at their 1-based positions in a blank body.</summary>
    Private Shared Function Group(ByVal sName As String, ByVal iLength As Integer, ByVal ParamArray oaFields() As Object) As String
        ' The body starts as iLength spaces, so any position not set stays blank.
        Dim ac() As Char = New String(" "c, iLength).ToCharArray()
        ' The first seven characters are the name and the three-digit length: "1MHG" with 100
        ' gives "1MHG100". The copy therefore needs a four-character name and a length of at most
        ' 999.
        Call (sName & iLength.ToString("000")).CopyTo(0, ac, 0, 7)
        ' Fields come as position/value pairs. A value that overlaps an earlier one overwrites it,
        ' and one that runs past iLength throws.
        For i As Integer = 0 To oaFields.Length - 1 Step 2
            Dim s As String = CStr(oaFields(i + 1))
            ' Positions are 1-based, so position 31 is written at array index 30.
            s.CopyTo(0, ac, CInt(oaFields(i)) - 1, s.Length)
        Next
        ' Group("5PTS", 120, 31, "R1") is 120 characters: "5PTS120", then spaces, with "R1" in
        ' columns 31-32.
        Return New String(ac)
    End Function

    Private Shared Function Header(ByVal w As CWorld) As String
        ' Puts the world's contract number at position 47 and "000001" at 79. Every import file
        ' here begins with it.
        Return Group("1MHG", 100, 47, w.ContractNo, 79, "000001")
    End Function

    ''' <summary>A transaction header: automation level, sequence number, type and effective date.</summary>
    Private Shared Function Transaction(ByVal sType As String, ByVal iSequence As Integer, Optional ByVal sLevel As String = "3") As String
        ' The sequence is four digits (1 gives "0001"), and every transaction has the fixed
        ' effective date 20240301 at position 205. Level "3" is used unless a test passes another.
        Return Group("2TRG", 220, 22, sLevel, 143, iSequence.ToString("0000"), 168, sType, 205, "20240301")
    End Function

    Private Shared Function Policy(ByVal w As CWorld, ByVal sPolicyNo As String, ByVal sPremium As String) As String
        ' The premium is a 12-character signed amount. "00000012000+" is stored as 120 and
        ' "00000013000+" as 130, as the first test checks. The term runs from 20240301 to
        ' 20250301.
        Return Group("5BPI", 300, 11, "F10001", 31, sPolicyNo, 66, w.NAICCode, 72, "AUTOP", 112, sPremium, 258, "20240301", 266, "20250301")
    End Function

    Private Shared Function Insured(ByVal sName As String, ByVal sAddress As String, ByVal sState As String) As String
        ' Two groups joined by CRLF into one string. The second names the first with "5BISB10001",
        ' just as the first names the policy group with "5BPIF10001". The city and ZIP are fixed.
        Return Group("5BIS", 200, 11, "B10001", 17, "5BPIF10001", 31, "C" & sName) & vbCrLf & _
            Group("9BIS", 260, 11, "B10001", 17, "5BISB10001", 31, sAddress, 91, "BURLINGTON", 110, sState, 112, "05401")
    End Function

    ''' <summary>
    ''' Writes the groups as the AL3 file Download\NAME\download.al3 of the agency's folder and imports it for
    ''' the world's group under an import activity of its own, archiving into Archive and failing into
    ''' Error beside it. Returns the result and the activity.
    ''' </summary>
    Private Function Import(ByVal w As CWorld, ByVal ParamArray saGroups() As String) As Tuple(Of PhxPolenv.enumImportAL3PolicyFileResults, Integer)
        ' Each world gets its own download folder, so one test's Archive and Error folders never
        ' hold another test's file.
        Dim sFolder As String = Path.Combine(mclsServer.AgencyFolder, "Download", w.Name)
        Directory.CreateDirectory(sFolder)
        Dim sFile As String = Path.Combine(sFolder, "download.al3")
        ' Every group, the last included, ends with CRLF. Insured's two groups already hold the
        ' break between them.
        File.WriteAllText(sFile, String.Join(vbCrLf, saGroups) & vbCrLf)
        Dim clsAgency As CAgency = mclsServer.Agency()
        ' The activity is opened as in progress before the import. Its ID is what the
        ' LOGPolicyActivity and PolDBillSummary rows are queried by afterwards.
        Dim iActivityID As Integer = clsAgency.Activities.InsertActivity(0, CActivities.enumActivityTypes.atImport, Date.Now, Date.Now, w.EmployeeID, _
            CActivities.enumActivityStatus.asInProgress, "Importing", CActivities.enumModuleTypes.mtPolicy, CActivities.enumApplicationTypes.appPhx, 0, enumObjectTypes.otPolicy)
        ' The import runs in this process against the fixture's CAgency. A malformed file is
        ' reported through the result value, as the theory below checks.
        Dim eResult As PhxPolenv.enumImportAL3PolicyFileResults = New PhxPolenv.CPolicy(clsAgency, w.EmployeeID).ImportAL3PolicyFile(sFile, _
            w.GroupProfileID, Nothing, Nothing, iActivityID, Path.Combine(sFolder, "Archive"), Path.Combine(sFolder, "Error"))
        ' Item1 is the import result and Item2 the activity ID.
        Return Tuple.Create(eResult, iActivityID)
    End Function

    Private Function Folder(ByVal w As CWorld, ByVal ParamArray saNames() As String) As String
        ' The path parts after the world's download folder. For example, Folder(w, "Archive",
        ' "download.al3") is where a processed file ends up.
        Return Path.Combine({mclsServer.AgencyFolder, "Download", w.Name}.Concat(saNames).ToArray())
    End Function

    ''' <summary>A commission statement's summary: contract, item count, gross, commission and adjustment totals, account date.</summary>
    Private Shared Function Summary(ByVal w As CWorld, ByVal iItems As Integer, ByVal sGross As String, ByVal sCommission As String) As String
        ' For Summary(w, 2, "00000030000+", "00000004500+") the database holds 2 items, gross 300
        ' and commission 45. The item count is five digits, and the adjustment and account date
        ' are fixed.
        Return Group("6DBC", 120, 31, w.ContractNo, 51, iItems.ToString("00000"), 56, sGross, 68, sCommission, 80, "20240331", 88, "00000000000+")
    End Function

    ''' <summary>A statement line of a policy: insured, producer, policy, writing company, transaction, gross, rate, commission, line, term.</summary>
    Private Shared Function Line(ByVal w As CWorld, ByVal iItem As Integer, ByVal sPolicyNo As String, ByVal sGross As String, ByVal sCommission As String) As String
        ' The policy number at 78 and the NAIC code at 118 are what the second test finds the
        ' line's policy and company by. The rate "015000" is fixed.
        Return Group("6DBD", 230, 31, iItem.ToString("0000"), 35, "DOE J", 55, "C1", 70, "PS1", 78, sPolicyNo, 103, "20240301", 111, "PCH", _
            118, w.NAICCode, 124, sGross, 136, "015000", 142, sCommission, 154, "01", 156, "D", 157, "AUTOP", 170, "20240301", 178, "20250301")
    End Function

    ''' <summary>
    ''' Shared like miNext, so the sessions of all tests get 1801, 1802 and so on.
    ''' </summary>
    Private Shared miNextSession As Integer = 1800

    ''' <summary>
    ''' A session of the world's employee (1800-1899), a producer with its permissions row (the stored form of
    ''' an access list of 80 slots granting nothing), which the code looks up by the entity.
    ''' </summary>
    Private Function Session(ByVal w As CWorld) As Integer
        ' Forty repeats of a two-character code make 80 characters. ACList wraps two such runs
        ' with "00", "00" and "05".
        Dim sNone As String = String.Concat(Enumerable.Repeat("40", 40))
        ' @E puts the entity ID into the BranchID column.
        mclsServer.Execute("Agency", "INSERT INTO SecEmployeeBranch (EmployeeID, BranchID, ACList, RoleList) VALUES (@Emp, @E, @ACList, 2)", "@Emp", w.EmployeeID, "@E", w.EntityID, _
            "@ACList", "00" & sNone & "00" & sNone & "05")
        ' The result of AddSession is the client ID that Result sends on.
        Return mclsServer.AddSession(CShort(Threading.Interlocked.Increment(miNextSession)), w.EmployeeID, w.Name)
    End Function

    ''' <summary>Sends one method of the session and returns its result param (an error fails the test).</summary>
    Private Function Result(ByVal iClientID As Integer, ByVal iObjType As Integer, ByVal iMethod As Integer, ByVal ParamArray oaValues() As Object) As CPhxParam
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, ServerFixture.Method(iObjType, iMethod, oaValues))
        ' Params is read at index Count, so the collection is 1-based and the result is the last
        ' param of the first method.
        Dim clsParam As CPhxParam = clsReply.Methods(0).Params(clsReply.Methods(0).Params.Count)
        ' An error param throws with the server's text, so the test fails with the server's own
        ' message.
        If clsParam.PType = MPhxDefs.enumcommParamType.paramError Then Throw New Exception(ServerFixture.ErrorText(clsParam))
        Return clsParam
    End Function

    ''' <summary>An RPC bag of the values (Integer as long, String).</summary>
    Private Shared Function Bag(ByVal ParamArray oaValues() As Object) As CRPCBag
        Dim clsBag As New CRPCBag
        For Each oValue As Object In oaValues
            ' Any value that is not a String is added as a long through CInt, so it must convert
            ' to Integer.
            If TypeOf oValue Is String Then clsBag.AddString(CStr(oValue)) Else clsBag.AddLong(CInt(oValue))
        Next
        Return clsBag
    End Function

    ''' <summary>A new AUTOP policy of the world imported from AL3 (its insured in VT); its PolicyID.</summary>
    Private Function ImportedPolicy(ByVal w As CWorld, ByVal sPolicyNo As String) As Integer
        ' Asserting full success here stops a test at the import instead of at a missing policy.
        ' The "3MTG" group closes the file.
        Assert.Equal(PhxPolenv.enumImportAL3PolicyFileResults.ipfSuccessAllProcessed, Import(w, Header(w), Transaction("NBS", 1), _
            Policy(w, sPolicyNo, "00000012000+"), Insured("ANN LEE", "5 OAK ST", "VT"), Group("3MTG", 240)).Item1)
        ' Found by policy number alone, which the world's unique name keeps distinct across tests.
        Return CInt(mclsServer.Scalar("SELECT PolicyID FROM Policy WHERE PolicyNo = @N", "@N", sPolicyNo))
    End Function

    ''' <summary>The recordset at an index of a collection param (the policy's XSet, packed, and its header).</summary>
    Private Shared Function Recordset(ByVal clsParam As CPhxParam, ByVal iIndex As Integer) As ADODB.Recordset
        Dim bytaParam() As Byte = clsParam.Param
        ' The first 6 bytes of the param are skipped. After them come blocks, each a 4-byte length
        ' followed by that many bytes.
        Dim iOffset As Integer = 6
        For i As Integer = 0 To iIndex - 1
            ' Skips whole blocks. For index 1 with a first block of 100 bytes, the offset goes
            ' from 6 to 110.
            iOffset += 4 + BitConverter.ToInt32(bytaParam, iOffset)
        Next
        ' VB takes the upper bound, hence the -1. The data then starts 4 bytes after the length,
        ' at 114 in that example.
        Dim bytaAdtg(BitConverter.ToInt32(bytaParam, iOffset) - 1) As Byte
        Array.Copy(bytaParam, iOffset + 4, bytaAdtg, 0, bytaAdtg.Length)
        Return CADOConverter.AdtgBytesToRecordset(bytaAdtg)
    End Function

#End Region

    <Fact>
    Public Sub AL3FileOfANewPolicyAndAChangeIsImportedForTheClientAndLogged()
        ' The file holds a new business (NBS) and a change (PCH) of the same policy number and
        ' insured, at premiums 120 and 130.
        Dim w As CWorld = NewWorld()

        Dim clsImport As Tuple(Of PhxPolenv.enumImportAL3PolicyFileResults, Integer) = Import(w, Header(w),
            Transaction("NBS", 1), Policy(w, w.Name & "-A", "00000012000+"), Insured("JOHN Q DOE", "12 MAIN ST", "VT"),
            Transaction("PCH", 2), Policy(w, w.Name & "-A", "00000013000+"), Insured("JOHN Q DOE", "12 MAIN ST", "VT"),
            Group("3MTG", 240))

        Assert.Equal(PhxPolenv.enumImportAL3PolicyFileResults.ipfSuccessAllProcessed, clsImport.Item1)
        ' One policy of the number, for a client made from the insured; the change is its second version.
        Dim clsPolicy As Dictionary(Of String, Object) = mclsServer.Row("Agency", "SELECT PolicyID, Client_ProfileID, Premium, POLState FROM Policy WHERE PolicyNo = @N", "@N", w.Name & "-A")
        ' One tracking row per transaction, in file order, each with the premium of its own
        ' transaction.
        Assert.Equal({"NBS 120", "PCH 130"}, Column("SELECT TrnStatus + ' ' + CAST(Premium AS varchar(20)) FROM PolTracking WHERE PolicyID = @P ORDER BY PolTrackingID", "@P", clsPolicy("PolicyID")).Cast(Of String)())
        ' The policy shows the change's premium of 130, and its state comes from the insured's
        ' address group.
        Assert.Equal({130D, "VT"}, {CDec(clsPolicy("Premium")), clsPolicy("POLState")})
        ' The client is the insured's profile, checked under the world's entity, joined to an
        ' address built from the 9BIS group.
        Assert.Equal("JOHN Q DOE, 12 MAIN ST", mclsServer.Scalar("SELECT P.Name + ', ' + A.Addr1 FROM Profile P JOIN Address A ON A.ProfileID = P.ProfileID WHERE P.ProfileID = @C AND P.EntityID = @E", "@C", clsPolicy("Client_ProfileID"), "@E", w.EntityID))
        ' Each transaction is logged under the import's activity, and the file is archived.
        Assert.Equal({"NBS", "PCH"}, Column("SELECT TransactionType FROM LOGPolicyActivity WHERE ActivityID = @A AND PolicyActivityType = 1 ORDER BY PolicyActivityID", "@A", clsImport.Item2).Cast(Of String)())
        ' The processed file is moved into Archive, not left behind or copied.
        Assert.True(File.Exists(Folder(w, "Archive", "download.al3")) AndAlso Not File.Exists(Folder(w, "download.al3")))
    End Sub

    <Fact>
    Public Sub CommissionStatementsAreImportedAsLinesOfTheirPoliciesAndCompanies()
        Dim w As CWorld = NewWorld()
        ' A client profile of the world, owner of the policy that the first statement's lines
        ' name.
        Dim iClientID As Integer = NewProfile(1, w.Name & " Client")
        ' The policy exists before the import with number NAME-C. The second statement's NAME-X
        ' has no policy in the agency.
        Dim iPolicyID As Integer = mclsServer.NewID("INSERT INTO Policy (Client_ProfileID, EntityID, CompanyNAICID, PolicyNo, EffDt, ExpDt) VALUES (@C, @E, @N, @P, @Eff, @Exp)", _
            "@Eff", #3/1/2024#, "@Exp", #3/1/2025#, "@C", iClientID, "@E", w.EntityID, "@N", w.CompanyNAICID, "@P", w.Name & "-C")

        ' The first statement has two lines of 100/15 and 200/30 that add up to its 300/45. The
        ' second has one line of 50/7.5.
        Dim clsImport As Tuple(Of PhxPolenv.enumImportAL3PolicyFileResults, Integer) = Import(w, Header(w),
            Transaction("COM", 1), Summary(w, 2, "00000030000+", "00000004500+"),
            Line(w, 1, w.Name & "-C", "00000010000+", "00000001500+"), Line(w, 2, w.Name & "-C", "00000020000+", "00000003000+"),
            Transaction("COM", 2), Summary(w, 1, "00000005000+", "00000000750+"), Line(w, 1, w.Name & "-X", "00000005000+", "00000000750+"),
            Group("3MTG", 240))

        Assert.Equal(PhxPolenv.enumImportAL3PolicyFileResults.ipfSuccessAllProcessed, clsImport.Item1)
        ' Ordered by summary ID, so the two summaries appear in file order, each with its own
        ' count and totals.
        Assert.Equal({"2 300 45", "1 50 7.5"}, Column("SELECT CAST(NumItems AS varchar(5)) + ' ' + CAST(GrossAmtTotal AS varchar(20)) + ' ' + CAST(CommAmtTotal AS varchar(20)) " & _
            "FROM PolDBillSummary WHERE ActivityID = @A ORDER BY PolDBillSummaryID", "@A", clsImport.Item2).Cast(Of String)())
        ' The lines of the agency's policy are tied to it and its client; the other one to the company only.
        Dim sCompany As String = CStr(mclsServer.Scalar("SELECT ProfileID FROM CompanyNAIC WHERE CompanyNAICID = @N", "@N", w.CompanyNAICID))
        ' ISNULL turns the missing policy and client of the NAME-X line into 0 0, while its
        ' company is still filled in.
        Assert.Equal({iPolicyID & " " & iClientID & " " & sCompany & " 100 15", iPolicyID & " " & iClientID & " " & sCompany & " 200 30", "0 0 " & sCompany & " 50 7.5"}, _
            Column("SELECT CAST(ISNULL(L.PolicyID, 0) AS varchar(9)) + ' ' + CAST(ISNULL(L.ClientID, 0) AS varchar(9)) + ' ' + CAST(L.CompanyID AS varchar(9)) + ' ' + " & _
                "CAST(L.PremiumAmt AS varchar(20)) + ' ' + CAST(L.CommAmt AS varchar(20)) FROM PolDBillLineItem L JOIN PolDBillSummary S ON S.PolDBillSummaryID = L.PolDBillSummaryID " & _
                "WHERE S.ActivityID = @A AND L.EntityID = @E AND L.AssignedInd = 1 ORDER BY L.PolDBillLineItemID", "@A", clsImport.Item2, "@E", w.EntityID).Cast(Of String)())
        ' Three entries of this type under the activity, as many as the statement lines.
        Assert.Equal(3, Column("SELECT PolicyActivityID FROM LOGPolicyActivity WHERE ActivityID = @A AND PolicyActivityType = 6", "@A", clsImport.Item2).Count)
    End Sub

    <Fact>
    Public Sub CompanyMessagesAreKeptAsMessagesOfTheEntityWithRemindersForTheAssignedEmployee()
        Dim w As CWorld = NewWorld()
        ' These settings at context level 4, key 1, are not tied to the world. Each test that
        ' relies on them deletes and rewrites both before importing.
        mclsServer.Execute("Agency", "DELETE FROM XESetting WHERE ContextLevel = 4 AND ContextKey = 1 AND Path IN ('Download\DLNotesAssign', 'Download\AssignToID'); " & _
            "INSERT INTO XESetting (ContextLevel, ContextKey, Path, Value) VALUES (4, 1, 'Download\DLNotesAssign', '1'), (4, 1, 'Download\AssignToID', @E)", "@E", CStr(w.EmployeeID))

        ' A level-1 print image (PRT) of two 5PTS lines, and a level-2 memo (MEM) with a 6MEM
        ' title and one 5ELG line.
        Dim clsImport As Tuple(Of PhxPolenv.enumImportAL3PolicyFileResults, Integer) = Import(w, Header(w),
            Transaction("PRT", 1, "1"), Group("5PTS", 120, 31, "R1", 41, "001", 44, "YOUR POLICY RENEWS"), Group("5PTS", 120, 31, "R1", 41, "002", 44, "ON MARCH 1"),
            Transaction("MEM", 2, "2"), Group("6MEM", 100, 11, "M10001", 31, "RATE CHANGE"), Group("5ELG", 120, 31, "R2", 41, "001", 44, "RATES RISE 5 PERCENT"),
            Group("3MTG", 240))

        Assert.Equal(PhxPolenv.enumImportAL3PolicyFileResults.ipfSuccessAllProcessed, clsImport.Item1)
        ' The print image's lines each end with CRLF under a subtitle naming the group profile.
        ' The memo's subtitle is its 6MEM text. Both notes are owned by the group profile.
        Assert.Equal({"Print Image Transaction from Company " & w.GroupProfileID & ": YOUR POLICY RENEWS" & vbCrLf & "ON MARCH 1" & vbCrLf, "RATE CHANGE: RATES RISE 5 PERCENT" & vbCrLf}, _
            Column("SELECT N.SubTitle + ': ' + H.Content FROM Note N JOIN NoteHistory H ON H.NoteID = N.NoteID WHERE N.CompanyMsgInd = 1 AND N.EntityID = @E AND N.OwnerID = @G ORDER BY N.NoteID", _
                "@E", w.EntityID, "@G", w.GroupProfileID).Cast(Of String)())
        ' Each message is logged with its note, and the assigned employee is reminded of each.
        Assert.Equal(2, Column("SELECT M.NoteID FROM LOGPolicyActivity A JOIN LOGDownloadMessage M ON M.PolicyActivityID = A.PolicyActivityID " & _
            "JOIN Note N ON N.NoteID = M.NoteID WHERE A.ActivityID = @A AND A.PolicyActivityType = 7 AND N.CompanyMsgInd = 1", "@A", clsImport.Item2).Count)
        ' One reminder per message for the employee named in AssignToID.
        Assert.Equal(2, Column("SELECT NoteID FROM NoteAssignment WHERE Assigned_EmployeeID = @E AND ReminderDesc = 'Company Message'", "@E", w.EmployeeID).Count)
    End Sub

    <Fact>
    Public Sub CompanyMessageRemindsTheAssignedEmployeeWhenTheSettingEndsWithItsSeparator()
        Dim w As CWorld = NewWorld()
        ' Here AssignToID is the employee ID followed by ";".
        mclsServer.Execute("Agency", "DELETE FROM XESetting WHERE ContextLevel = 4 AND ContextKey = 1 AND Path IN ('Download\DLNotesAssign', 'Download\AssignToID'); " & _
            "INSERT INTO XESetting (ContextLevel, ContextKey, Path, Value) VALUES (4, 1, 'Download\DLNotesAssign', '1'), (4, 1, 'Download\AssignToID', @E)", "@E", w.EmployeeID & ";")

        Dim clsImport As Tuple(Of PhxPolenv.enumImportAL3PolicyFileResults, Integer) = Import(w, Header(w),
            Transaction("MEM", 1, "2"), Group("6MEM", 100, 11, "M10001", 31, "RATE CHANGE"), Group("5ELG", 120, 31, "R2", 41, "001", 44, "RATES RISE 5 PERCENT"),
            Group("3MTG", 240))

        Assert.Equal(PhxPolenv.enumImportAL3PolicyFileResults.ipfSuccessAllProcessed, clsImport.Item1)
        ' The trailing separator still yields exactly one reminder for the one message.
        Assert.Equal(1, Column("SELECT NoteID FROM NoteAssignment WHERE Assigned_EmployeeID = @E AND ReminderDesc = 'Company Message'", "@E", w.EmployeeID).Count)
    End Sub

    ''' <summary>
    ''' A file out of form is logged under the import and moved to the error folder as NAME.error, and nothing
    ''' of it is imported: a policy without its policy group, a statement without its automation level, a
    ''' message without its transaction header.
    ''' </summary>
    <Theory>
    <InlineData("policy", "Missing 5BPI")>
    <InlineData("commission", "Invalid 2TRG04 - Not a valid Automation level")>
    <InlineData("message", "Missing 2TRG")>
    Public Sub MalformedFileIsLoggedAndMovedToTheErrorFolder(ByVal sKind As String, ByVal sError As String)
        Dim w As CWorld = NewWorld()
        Dim saGroups() As String
        Select Case sKind
            ' No 5BPI group between the transaction and the insured.
            Case "policy" : saGroups = {Transaction("NBS", 1), Insured("JANE ROE", "1 ELM ST", "VT")}
            ' The automation level is a blank instead of a digit.
            Case "commission" : saGroups = {Transaction("COM", 1, " "), Summary(w, 1, "00000010000+", "00000001500+"), Line(w, 1, "P-1", "00000010000+", "00000001500+")}
            ' A message group with no 2TRG before it.
            Case Else : saGroups = {Group("5PTS", 120, 31, "R1", 41, "001", 44, "NO HEADER")}
        End Select

        ' Each case is wrapped in the usual header and trailer, so only the named fault differs
        ' from a valid file.
        Dim clsImport As Tuple(Of PhxPolenv.enumImportAL3PolicyFileResults, Integer) = Import(w, {Header(w)}.Concat(saGroups).Concat({Group("3MTG", 240)}).ToArray())

        Assert.Equal(PhxPolenv.enumImportAL3PolicyFileResults.ipfVerificationError, clsImport.Item1)
        ' Contains is used because the activity may log other descriptions besides this one.
        Assert.Contains(sError, Column("SELECT ErrorDescription FROM LOGPolicyActivity WHERE ActivityID = @A", "@A", clsImport.Item2).Cast(Of String)())
        ' The error copy is the file name with ".error" appended, and the original leaves the
        ' download folder.
        Assert.True(File.Exists(Folder(w, "Error", "download.al3.error")) AndAlso Not File.Exists(Folder(w, "download.al3")))
        ' No commission summary is kept for the activity, so nothing of a bad file is partly
        ' imported.
        Assert.Equal(0, Column("SELECT PolDBillSummaryID FROM PolDBillSummary WHERE ActivityID = @A", "@A", clsImport.Item2).Count)
    End Sub

    <Fact>
    Public Sub PolicySummaryIsWrittenForTheSavedPolicy()
        Dim w As CWorld = NewWorld()
        Dim iPolicyID As Integer = ImportedPolicy(w, w.Name & "-S")

        ' The policy and the branch go as longs in one bag, and the reply's bag yields the summary
        ' as a single string.
        Dim sSummary As String = ServerFixture.Bag(Result(Session(w), 12, 87, Bag(iPolicyID, w.BranchID))).GetString()

        ' The summary is HTML, with the policy number and the insured's name in table cells.
        Assert.Contains("<td>" & w.Name & "-S</td>", sSummary)
        Assert.Contains("<td>ANN LEE", sSummary)
        ' The returned text is exactly the one saved for the policy.
        Assert.Equal(sSummary, CStr(mclsServer.Scalar("SELECT SummaryData FROM PolicySummary WHERE PolicyID = @P", "@P", iPolicyID)))
    End Sub

    <Fact>
    Public Sub IDCardPrintedForAPolicyIsTheComposedFileOfItsForms()
        Dim w As CWorld = NewWorld()
        Dim iPolicyID As Integer = ImportedPolicy(w, w.Name & "-P")
        Dim iClientID As Integer = Session(w)
        ' The read policy's param holds the recordsets that Recordset picks by index.
        Dim clsRead As CPhxParam = Result(iClientID, 12, 31, iPolicyID, False)

        ' Passes recordset 0's mBinary bytes, 2, the list "1,2" and recordset 1. The list
        ' reappears as "Vehicles: 1,2" in the composed file.
        Dim bytaName() As Byte = CType(Result(iClientID, 12, 48, CType(Recordset(clsRead, 0).Fields("mBinary").Value, Byte()), 2, "1,2", Recordset(clsRead, 1)).DeSerializeParamData(), Byte())

        ' The stand-in's text form of the card, with its manifest's entry, composed into data\NAME.xepdf.
        Dim sFile As String = Text.Encoding.ASCII.GetString(bytaName)
        ' The reply's bytes are the ASCII name of the composed file.
        Assert.EndsWith(".xepdf", sFile)
        ' The named file lies in the agency's data folder.
        Dim sComposed As String = Text.Encoding.ASCII.GetString(File.ReadAllBytes(Path.Combine(mclsServer.AgencyFolder, "data", sFile)))
        Assert.StartsWith("XEPDF1", sComposed)
        Assert.Contains("IDCD      ", sComposed)
        Assert.Contains("Form: IDCARD" & vbCrLf & "LOB: IDCD" & vbCrLf & "State: VT", sComposed)
        Assert.Contains("PolicyNo: " & w.Name & "-P", sComposed)
        Assert.Contains("Vehicles: 1,2", sComposed)
        ' The print leaves in the temp folder neither its reserved name nor the composed file nor the manifest.
        Dim sTemp As String = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(sFile))
        ' All three temp paths are built from the file's base name.
        Assert.Equal({False, False, False}, {File.Exists(sTemp), File.Exists(sTemp & ".xepdf"), File.Exists(sTemp & ".manifest")})
    End Sub

    <Fact>
    Public Sub PrintConfigOfAPrimaryAndAssociatedFormLeavesOutAFormWithNoRowInIt()
        Const sLOB As String = "PRNT"
        ' The line's primary form in NY (FormType 3), and a form of every state (XX) that NY's print configuration has no row for.
        mclsServer.Execute("Agency", "INSERT INTO PolConfig (ProcessName, LOBCd, StateCd, AssociatedFileName, FormName, FormType, RowType) VALUES " & _
            "('ACORDPRINT', @L, 'NY', @NYFile, @NYForm, 3, 'P'), ('ACORDPRINT', @L, 'XX', @XXFile, @XXForm, 3, 'A')", _
            "@L", sLOB, "@NYFile", sLOB & "NY.PDF", "@NYForm", sLOB & "NY", "@XXFile", sLOB & "XX.PDF", "@XXForm", sLOB & "XX")
        ' An archive holding both PDFs, each document's contents being its own file name.
        Dim sArchive As String = Path.Combine(mclsServer.Root, sLOB & ".SDB")
        Dim clsArchive As BelnoBex.CSISDBArchive = BelnoBex.CSISDBArchive.CreateArchive(sArchive, 4)
        For Each sFile As String In {sLOB & "NY.PDF", sLOB & "XX.PDF"}
            clsArchive.AddDocument(New BelnoBex.CSISDBDocument With {.FileName = sFile, .Contents = Text.Encoding.ASCII.GetBytes(sFile)})
        Next
        Dim clsDatabase As New CDatabase("tests", "tests", mclsServer.DBServer, "Agency")
        ' The print configuration of NY for the PRNT line, which the policy configuration reads.
        Dim rsPrintConfig As ADODB.Recordset = clsDatabase.OpenADORecordset("EXEC sPol_GetPrintConfig 'NY', 'PRNT'", False)

        ' Forms are keyed by file name in the dictionary that comes back.
        Dim clsForms As Specialized.ListDictionary = New PHXPolicyCfg.CPolConfig("", sArchive, clsDatabase).getPrintConfig(rsPrintConfig, "")

        ' Only NY's primary form is kept. The XX associated form has no row in NY's configuration,
        ' so it is left out.
        Assert.Equal({sLOB & "NY.PDF"}, clsForms.Keys.Cast(Of String)())
    End Sub

    <Fact>
    Public Sub WebLinkFunctionOfAPolicyHasThePolicysMergeFieldsFilledIn()
        Dim w As CWorld = NewWorld()
        Dim iPolicyID As Integer = ImportedPolicy(w, w.Name & "-W")
        ' The link table takes the CompanyGroup key, found from the world's group profile.
        Dim iGroupID As Integer = CInt(mclsServer.Scalar("SELECT CompanyGroupID FROM CompanyGroup WHERE ProfileID = @G", "@G", w.GroupProfileID))
        ' An active link of the world's group and entity, with a function INQ added below.
        Dim iLinkID As Integer = mclsServer.NewID("INSERT INTO CompanyWebLink (CompanyGroupID, EntityID, URL, Active) VALUES (@G, @E, 'https://carrier.example/link', 1)", "@G", iGroupID, "@E", w.EntityID)
        ' Each token is filled from the policy: <<POL>> by its number, <<cnme>> by ANN LEE,
        ' <<PEDT>> by 3/1/2024, <<PST>> by VT, <<ANME>> by the agency name, and <<USR>> by the
        ' clerk.
        mclsServer.Execute("Agency", "INSERT INTO CompanyWebLinkFn (CompanyWebLinkID, FunctionKey, FunctionDesc, TransactionType, PassStr) VALUES (@L, 'INQ', 'Inquiry', 'IQ', @S)", _
            "@L", iLinkID, "@S", "pol=<<POL>>&client=<<cnme>>&eff=<<PEDT>>&state=<<PST>>&agency=<<ANME>>&user=<<USR>>")

        ' The policy and the function key go to the server, which returns the function as a nested
        ' property bag.
        Dim clsFunction As CRPCBag = ServerFixture.Bag(Result(Session(w), 28, 4, Bag(iPolicyID, "INQ"))).GetPropertyBag()

        ' The bag is read in order, so these leading values are read and dropped to reach the key
        ' and description.
        clsFunction.GetLong() : clsFunction.GetString() : clsFunction.GetByte() : clsFunction.GetBoolean() : clsFunction.GetByte() : clsFunction.GetString()
        Assert.Equal({"INQ", "Inquiry"}, {clsFunction.GetString(), clsFunction.GetString()})
        ' Three more values come before the pass string.
        clsFunction.GetString() : clsFunction.GetBoolean() : clsFunction.GetString()
        ' The file's effective date 20240301 appears as 3/1/2024, and the agency and user come
        ' from their profile names.
        Assert.Equal("pol=" & w.Name & "-W&client=ANN LEE&eff=3/1/2024&state=VT&agency=" & w.Name & " Agency&user=" & w.Name & " Clerk", clsFunction.GetString())
    End Sub

End Class
