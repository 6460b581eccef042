Imports MelviVan
Imports PhxLibS
Imports TalleVo

''' <summary>
''' The policy handler (object 12) over the started server: new policies saved, read back, locked,
''' copied, compared, listed, converted and deleted, on clients, companies and XSets the tests put in.
''' </summary>
<Collection("Server")>
Public Class PolicyTests

    ''' <summary>
    ''' The object number of the policy handler. Every call made through Result goes to this object,
    ''' while AddMedia and AddDocument address object 4 directly.
    ''' </summary>
    Private Const POLICY As Integer = 12
    ''' <summary>
    ''' This fixture is shared by every test in the "Server" collection, so all tests run against
    ''' one server and one set of databases. Each test therefore builds its own rows under names
    ''' from Unique and uses its own session ID, so that tests do not see each other's data.
    ''' </summary>
    Private ReadOnly mclsServer As ServerFixture
    ''' <summary>
    ''' This counter is Shared so that it carries over between tests; xUnit makes a new instance of
    ''' the class for each test. Only Interlocked.Increment changes it.
    ''' </summary>
    Private Shared miNext As Integer

    ''' <summary>
    ''' xUnit passes in the collection's fixture, which was started once for the whole collection.
    ''' </summary>
    Public Sub New(ByVal clsServer As ServerFixture)
        mclsServer = clsServer
    End Sub

#Region " Helpers "

    ''' <summary>A name unique to this run's tests.</summary>
    Private Shared Function Unique(ByVal sPrefix As String) As String
        ' Interlocked.Increment returns the value after the increment, so no two calls get the
        ' same suffix. For example, prefix "W" with the counter moving from 6 to 7 gives "W0007".
        ' The format "0000" only pads: past 9999 the suffix simply has more digits.
        Return sPrefix & Threading.Interlocked.Increment(miNext).ToString("0000")
    End Function

    ''' <summary>A profile of the class (1 client, 7 employee, 10 branch, 11 entity, 13 company, 6 group).</summary>
    Private Function NewProfile(ByVal iClass As Integer, ByVal sName As String, Optional ByVal iEntityID As Object = Nothing) As Integer
        ' The name is written as both Name and Code. Only the client profile gets an entity ID;
        ' the other classes pass the default Nothing for it.
        mclsServer.Execute("Agency", "INSERT INTO Profile (ProfileClassID, Name, Code, EntityID) VALUES (@Class, @Name, @Name, @EntityID)", _
            "@Class", iClass, "@Name", sName, "@EntityID", iEntityID)
        ' The new ID is found again by name rather than returned by the insert. This only picks
        ' the right row because Unique makes every name distinct within the run.
        Return CInt(mclsServer.Row("Agency", "SELECT ProfileID FROM Profile WHERE Name = @Name", "@Name", sName)("ProfileID"))
    End Function

    ''' <summary>An entity with a branch, a client of it, an employee with a session and a company.</summary>
    Private Class CWorld
        ''' <summary>
        ''' This entity is the one the branch, client, employee and company all point to. NewProfile
        ''' and NewWorld read it back for each of them.
        ''' </summary>
        Public EntityID As Integer
        Public BranchID As Integer
        Public ClientID As Integer
        ''' <summary>
        ''' The ID is kept as Short, as it is cast from NewID. Tests widen it with CInt before
        ''' comparing it with recordset fields or sending it in a message.
        ''' </summary>
        Public EmployeeID As Short
        ''' <summary>
        ''' This is the connection ID the session was opened under. Result and Send address calls by
        ''' this ID. It is not the same as ClientID, which is the client's profile.
        ''' </summary>
        Public ClientIDOfSession As Integer
        Public CompanyNAICID As Integer
        ''' <summary>
        ''' This is the group's profile ID, not the CompanyGroup row ID. The group methods (50–57)
        ''' take it, and the SQL finds the CompanyGroup row through its ProfileID.
        ''' </summary>
        Public GroupProfileID As Integer
    End Class

    ''' <summary>
    ''' Each test passes its own session ID, so sessions never collide on the shared server. The
    ''' rows are made in dependency order: the entity comes first because every later row refers to
    ''' it, and the group comes before the company because the company links to the group.
    ''' </summary>
    Private Function NewWorld(ByVal iSessionID As Short) As CWorld
        Dim w As New CWorld
        Dim sName As String = Unique("W")
        ' The entity's profile is made first; its ID goes into the Entity row, and the entity ID
        ' that NewID returns is kept.
        w.EntityID = mclsServer.NewID("INSERT INTO Entity (ProfileID) VALUES (@P)", "@P", NewProfile(11, sName & "Entity"))
        w.BranchID = mclsServer.NewID("INSERT INTO Branch (EntityID, ProfileID) VALUES (@E, @P)", "@E", w.EntityID, "@P", NewProfile(10, sName & "Branch"))
        ' The client exists only as a profile of class 1 under the entity. The producer test adds
        ' a Client row itself when it needs one.
        w.ClientID = NewProfile(1, sName & "Client", w.EntityID)
        w.EmployeeID = CShort(mclsServer.NewID("INSERT INTO Employee (UserName, ProfileID, EntityID) VALUES (@U, @P, @E)", _
            "@U", sName, "@P", NewProfile(7, sName & " Clerk"), "@E", w.EntityID))
        ' All of the world's policy calls go through this session. Locks, history rows and log
        ' entries are therefore recorded against this world's employee.
        w.ClientIDOfSession = mclsServer.AddSession(iSessionID, w.EmployeeID, sName)
        w.GroupProfileID = NewProfile(6, sName & "Group")
        ' The group row's ID is only needed to link the company below, so it is not kept in the
        ' world.
        Dim iGroupID As Integer = mclsServer.NewID("INSERT INTO CompanyGroup (ProfileID, CSETName) VALUES (@P, @C)", "@P", w.GroupProfileID, "@C", sName)
        ' The NAIC code is the world's unique name, so each world's company is distinct. The
        ' duplicate-number check in NewPolicyOfANumberTheCompanyHasForTheDateIsNotSavedAgain is
        ' made per company.
        w.CompanyNAICID = mclsServer.NewID("INSERT INTO CompanyNAIC (ProfileID, CompanyGroupID, NAICCode, EntityID) VALUES (@P, @G, @N, @E)", _
            "@P", NewProfile(13, sName & "Company"), "@G", iGroupID, "@N", sName, "@E", w.EntityID)
        Return w
    End Function

    ''' <summary>Sends one method of the session and returns its result param (an error fails the test).</summary>
    Private Function Result(ByVal iClientID As Integer, ByVal iMethod As Integer, ByVal ParamArray oaValues() As Object) As CPhxParam
        ' ServerFixture.Method builds one call of method iMethod on the policy object, with the
        ' values as its params.
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, ServerFixture.Method(POLICY, iMethod, oaValues))
        ' The method's result is its last param, picked by indexing at the param count.
        Dim clsParam As CPhxParam = clsReply.Methods(0).Params(clsReply.Methods(0).Params.Count)
        ' An error param becomes an exception that carries the server's text. This is what lets
        ' the ThrowsAny tests check the message.
        If clsParam.PType = MPhxDefs.enumcommParamType.paramError Then Throw New Exception(ServerFixture.ErrorText(clsParam))
        Return clsParam
    End Function

    ''' <summary>The recordsets of a collection param, in order.</summary>
    Private Shared Function Recordsets(ByVal clsParam As CPhxParam) As List(Of ADODB.Recordset)
        ' A collection param holds a 6-byte header, which is skipped. After it comes a series of
        ' items, each a 4-byte length in the byte order BitConverter reads, followed by that many
        ' ADTG bytes.
        Dim bytaParam() As Byte = clsParam.Param
        Dim clsList As New List(Of ADODB.Recordset)
        Dim iOffset As Integer = 6
        ' For example, with PLength 164 holding items of 100 and 50 bytes: the first length is
        ' read at offset 6 and its bytes are 10–109. The offset then moves to 110, and the second
        ' item's bytes are 114–163. The offset reaches 164 and the loop ends. A param with PLength
        ' 6 gives an empty list, and callers that take item (0) would then throw.
        Do While iOffset < clsParam.PLength
            Dim iLength As Integer = BitConverter.ToInt32(bytaParam, iOffset)
            Dim bytaAdtg(iLength - 1) As Byte
            Array.Copy(bytaParam, iOffset + 4, bytaAdtg, 0, iLength)
            clsList.Add(CADOConverter.AdtgBytesToRecordset(bytaAdtg))
            ' The offset moves past the length field and the data it describes, so it lands on the
            ' next item's length.
            iOffset += 4 + iLength
        Loop
        Return clsList
    End Function

    ''' <summary>The bytes packed in a recordset (CPolicyUtility.PackBytesInRecordset).</summary>
    Private Shared Function Unpack(ByVal rs As ADODB.Recordset) As Byte()
        ' This reads only the current row, which is the first row of a freshly read recordset.
        Return CType(rs.Fields("mBinary").Value, Byte())
    End Function

    ''' <summary>The XSet reader of the server's node definition (method 10).</summary>
    Private Function XDB(ByVal iClientID As Integer) As CXDB
        Dim clsXDB As New CXDB
        ' Method 10 returns the node definition as ADTG bytes inside a serialized param. Each call
        ' builds and initializes a new reader, and the assert fails the test if the definition
        ' does not load.
        Assert.True(clsXDB.Initialize(CADOConverter.AdtgBytesToRecordset(CType(Result(iClientID, 10).DeSerializeParamData(), Byte()))))
        Return clsXDB
    End Function

    ''' <summary>
    ''' A new personal auto policy of the world's client, saved: the header of a new policy
    ''' (method 6), the empty XSet of the line with its policy row filled (method 5), the save
    ''' (method 9), with the XSet and header filled further when asked. Returns the saved header.
    ''' </summary>
    Private Function SaveNewPolicy(ByVal w As CWorld, ByVal sPolicyNo As String, ByVal decPremium As Decimal, _
            Optional ByVal clsFill As Action(Of CXSet, ADODB.Recordset) = Nothing, Optional ByVal sLOBCd As String = "AUTOP") As ADODB.Recordset
        ' Method 6 is given the entity, the client and 0; its first recordset is the header of a
        ' new policy for that client.
        Dim rsHeader As ADODB.Recordset = Recordsets(Result(w.ClientIDOfSession, 6, w.EntityID, w.ClientID, 0))(0)
        ' Method 5 returns two recordsets: item 0 holds the packed empty XSet of the line, and
        ' item 1 is the header that is filled and saved below.
        Dim clsNew As List(Of ADODB.Recordset) = Recordsets(Result(w.ClientIDOfSession, 5, sLOBCd, rsHeader))
        Dim clsXDB As CXDB = XDB(w.ClientIDOfSession)
        Dim clsXSet As CXSet = clsXDB.BytesToXSet(Unpack(clsNew(0)))
        ' AddNew returns the new row. Its XSETID is the key that Field uses to reach that row.
        Dim sPolicy As String = clsXSet.AddNew("PolicyInfo")("XSETID").Value.ToString()
        clsXSet.Field(sPolicy, "PolicyNo").Value = sPolicyNo
        clsXSet.Field(sPolicy, "CurTermAmt").Value = decPremium
        ' From here on the header returned by method 5 replaces the one from method 6, and it is
        ' the one that gets saved.
        rsHeader = clsNew(1)
        rsHeader.Fields("PolicyNo").Value = sPolicyNo
        rsHeader.Fields("CompanyNAICID").Value = w.CompanyNAICID
        ' The line's ID is looked up by its code, so the header matches the line the XSet was
        ' built for. This holds for the PPKGE line as well.
        rsHeader.Fields("PolLOBID").Value = CInt(mclsServer.Row("Agency", "SELECT PolLOBID FROM PolLOB WHERE LOBCd = @L", "@L", sLOBCd)("PolLOBID"))
        ' The effective and expiry dates give a one-year term. CopyParameters starts the new term
        ' where this one ends.
        rsHeader.Fields("EffDt").Value = New Date(2024, 1, 1)
        rsHeader.Fields("ExpDt").Value = New Date(2025, 1, 1)
        ' The fill runs after the defaults, so it can overwrite them; for example, one test sets
        ' Status to "A". It runs before Update, so its header edits are part of the row that is
        ' sent.
        If clsFill IsNot Nothing Then clsFill(clsXSet, rsHeader)
        ' Update commits the pending edits to the header's current row before the recordset is
        ' packed into the save.
        rsHeader.Update()
        ' Method 9 is sent the packed XSet, the header and 0. Its first recordset holds the Result
        ' row and its second the saved header.
        Dim clsSaved As List(Of ADODB.Recordset) = Recordsets(Result(w.ClientIDOfSession, 9, clsXDB.XSetToBytes(clsXSet), rsHeader, 0))
        ' A Result of 1 marks a saved policy. The duplicate-number test gets 2 instead, and in
        ' that case no header comes back.
        Assert.Equal(1, CInt(clsSaved(0).Fields("Result").Value))
        Return clsSaved(1)
    End Function

    ''' <summary>The recordset of an XML recordset param (CADOConverter.DataReaderToRecordsetXml).</summary>
    Private Shared Function XmlRecordset(ByVal clsParam As CPhxParam) As ADODB.Recordset
        ' An XML recordset param is the same 6-byte header followed by ASCII XML. That is why the
        ' text starts at offset 6 and runs for PLength - 6 bytes.
        Return CADOConverter.XmlToRecordset(Text.Encoding.ASCII.GetString(clsParam.Param, 6, clsParam.PLength - 6))
    End Function

    ''' <summary>A bag of the values (Integer as Long, Short as Integer, String, Boolean, Date).</summary>
    Private Shared Function NewBag(ByVal ParamArray oaValues() As Object) As CRPCBag
        ' The order of the checks decides the wire type. Integers fall through to AddLong via
        ' CInt, Shorts go to AddInteger, and any other type is also forced through CInt. The
        ' reader must take the values back in the same order with the matching Get calls; for
        ' example, NewBag(iID, "NBS") is read with GetLong and then GetString.
        Dim clsBag As New CRPCBag
        For Each oValue As Object In oaValues
            If TypeOf oValue Is String Then
                clsBag.AddString(CStr(oValue))
            ElseIf TypeOf oValue Is Boolean Then
                clsBag.AddBoolean(CBool(oValue))
            ElseIf TypeOf oValue Is Short Then
                clsBag.AddInteger(CShort(oValue))
            ElseIf TypeOf oValue Is Date Then
                clsBag.AddDate(CDate(oValue))
            Else
                clsBag.AddLong(CInt(oValue))
            End If
        Next
        Return clsBag
    End Function

    ''' <summary>
    ''' The policy (method 31, locked for the session when asked): its XSet's policy row changed by
    ''' the action, then saved again (method 9). Returns the save's result row and the saved header.
    ''' </summary>
    Private Function SaveChanged(ByVal iClientID As Integer, ByVal iPolicyID As Integer, ByVal clsChange As Action(Of CXSet, String), _
            Optional ByVal bLock As Boolean = True) As List(Of ADODB.Recordset)
        ' Method 31 takes the policy ID and the lock flag. Its first recordset is the packed XSet
        ' and its second is the header. With bLock False the read takes no lock, which is how the
        ' refusal tests reach the save without holding one.
        Dim clsRead As List(Of ADODB.Recordset) = Recordsets(Result(iClientID, 31, iPolicyID, bLock))
        Dim clsXDB As CXDB = XDB(iClientID)
        Dim clsXSet As CXSet = clsXDB.BytesToXSet(Unpack(clsRead(0)))
        ' Node("PolicyInfo", "") gives the policy row. Its XSETID lets the change address that row
        ' through Field.
        clsChange(clsXSet, clsXSet.Node("PolicyInfo", "").Fields("XSETID").Value.ToString())
        ' The header goes back exactly as it was read, so the XSet edit is the only change between
        ' the stored version and the one saved.
        Return Recordsets(Result(iClientID, 9, clsXDB.XSetToBytes(clsXSet), clsRead(1), 0))
    End Function

    ''' <summary>The document store's medium (object 4, method 7), where the policies' documents are filed.</summary>
    Private Sub AddMedia(ByVal iClientID As Integer)
        ' The reply's message type must be 100. AddDocument calls this first, and so does the AL3
        ' image test, because both file documents in the store.
        Assert.Equal(100, mclsServer.Send(iClientID, False, ServerFixture.Method(4, 7, Path.Combine(mclsServer.AgencyFolder, "media"), "Library", 1)).MessageType)
    End Sub

    ''' <summary>Files a document of the policy in today's folder of the store (object 4, method 1).</summary>
    Private Sub AddDocument(ByVal w As CWorld, ByVal iPolicyID As Integer, ByVal sFileName As String)
        ' Both dates are sent as the 6-byte form that DateToBytes writes at offset 0.
        Dim bytaToday(5) As Byte, bytaNever(5) As Byte
        CPhxCommUtil.DateToBytes(Date.Today, bytaToday, 0)
        CPhxCommUtil.DateToBytes(#1/1/1900#, bytaNever, 0)
        AddMedia(w.ClientIDOfSession)
        ' The 12 here equals POLICY and is followed by the policy ID. It files the document under
        ' the policy, which is where the document list (method 36) finds it.
        Assert.Equal(100, mclsServer.Send(w.ClientIDOfSession, False, ServerFixture.Method(4, 1, sFileName, "pdf", "Declarations", 0, w.ClientID, 12, _
            iPolicyID, 0, CInt(w.EmployeeID), 0, bytaToday, True, New Byte() {1, 2, 3}, bytaNever, "", 0)).MessageType)
    End Sub

    ''' <summary>
    ''' This is the ID of the policy's current version. The history test shows that it changes when
    ''' the policy is saved again, so a test reads it before a later save to keep the first
    ''' version's ID.
    ''' </summary>
    Private Function PolTrackingID(ByVal iPolicyID As Integer) As Integer
        Return CInt(mclsServer.Row("Agency", "SELECT PolTrackingID FROM Policy WHERE PolicyID = @P", "@P", iPolicyID)("PolTrackingID"))
    End Function

#End Region

    <Fact>
    Public Sub NewPolicySavedIsReadBackWithItsPremium()
        Dim w As CWorld = NewWorld(1700)

        ' Only the XSet's CurTermAmt carries the premium; the header's Premium is never set. The
        ' Premium asserted below is therefore the value the save derived from the XSet.
        Dim rsSaved As ADODB.Recordset = SaveNewPolicy(w, "PA-100", 845.25D)

        Dim iPolicyID As Integer = CInt(rsSaved.Fields("PolicyID").Value)
        Assert.Equal(845.25D, CDec(rsSaved.Fields("Premium").Value))
        ' The policy is read with no lock, so that method 31 only reads the policy back.
        Dim clsRead As List(Of ADODB.Recordset) = Recordsets(Result(w.ClientIDOfSession, 31, iPolicyID, False))
        Dim clsXSet As CXSet = XDB(w.ClientIDOfSession).BytesToXSet(Unpack(clsRead(0)))
        Assert.Equal("PA-100", clsXSet.Node("PolicyInfo", "").Fields("PolicyNo").Value)
        Assert.Equal(845.25D, CDec(clsRead(1).Fields("Premium").Value))
        ' The client comes from the ClientID that method 6 was given when the header was made.
        Assert.Equal(w.ClientID, CInt(clsRead(1).Fields("Client_ProfileID").Value))
    End Sub

    <Fact>
    Public Sub PolicySavedAgainChangedHasTwoVersionsAndItsPriorOneIsReadBack()
        Dim w As CWorld = NewWorld(1701)
        Dim iPolicyID As Integer = CInt(SaveNewPolicy(w, "PA-110", 500D).Fields("PolicyID").Value)
        Dim iFirst As Integer = PolTrackingID(iPolicyID)

        ' This saves the policy again with the premium changed from 500 to 640, which makes a
        ' second version.
        Dim clsSaved As List(Of ADODB.Recordset) = SaveChanged(w.ClientIDOfSession, iPolicyID, Sub(x, id) x.Field(id, "CurTermAmt").Value = 640D)

        Assert.Equal(640D, CDec(clsSaved(1).Fields("Premium").Value))
        ' Method 33 lists the policy's versions newest first. The premiums therefore read 640 and
        ' then 500, and row 0 holds the new version's tracking ID.
        Dim clsHistory As List(Of Dictionary(Of String, Object)) = ServerFixture.Rows(Recordsets(Result(w.ClientIDOfSession, 33, iPolicyID))(0))
        Assert.Equal({640D, 500D}, clsHistory.Select(Function(r) CDec(r("Premium"))).ToArray())
        Dim iSecond As Integer = CInt(clsHistory(0)("PolTrackingID"))
        ' Method 61 is given the newer tracking ID and answers with the one before it, which is
        ' the first version.
        Assert.Equal(iFirst, ServerFixture.Bag(Result(w.ClientIDOfSession, 61, NewBag(iSecond))).GetLong())
        ' Method 3 reads one version by its tracking ID. The first version still holds the old
        ' premium and the policy number.
        Dim clsOld As List(Of ADODB.Recordset) = Recordsets(Result(w.ClientIDOfSession, 3, iFirst))
        Assert.Equal(500D, CDec(XDB(w.ClientIDOfSession).BytesToXSet(Unpack(clsOld(0))).Node("PolicyInfo", "").Fields("CurTermAmt").Value))
        Assert.Equal("PA-110", clsOld(1).Fields("PolicyNo").Value)
    End Sub

    <Fact>
    Public Sub VersionsComparedShowTheChangedPolicyNumber()
        Dim w As CWorld = NewWorld(1702)
        Dim iPolicyID As Integer = CInt(SaveNewPolicy(w, "PA-120", 300D).Fields("PolicyID").Value)
        Dim iFirst As Integer = PolTrackingID(iPolicyID)
        ' Only the policy number changes, from PA-120 to PA-121, so the compare has exactly that
        ' to report.
        SaveChanged(w.ClientIDOfSession, iPolicyID, Sub(x, id) x.Field(id, "PolicyNo").Value = "PA-121")

        ' Method 70 compares two tracking IDs, older then newer. False asks for text, and both the
        ' old number and the new one appear in it.
        Dim sCompare As String = CStr(Result(w.ClientIDOfSession, 70, iFirst, PolTrackingID(iPolicyID), False).DeSerializeParamData())

        Assert.Contains("PA-121", sCompare)
        Assert.Contains("PA-120", sCompare)
        ' The client's own XSet against the current version: the same number, no change.
        Dim bytaXSet As Byte() = Unpack(Recordsets(Result(w.ClientIDOfSession, 31, iPolicyID, False))(0))
        Assert.DoesNotContain("PA-121", CStr(Result(w.ClientIDOfSession, 4, bytaXSet, iPolicyID).DeSerializeParamData()))
        ' Asked for XML, the compare answers it.
        Assert.StartsWith("<AL3Compare>", CStr(Result(w.ClientIDOfSession, 4, bytaXSet, iPolicyID, True).DeSerializeParamData()))
    End Sub

    <Fact>
    Public Sub VersionsComparedAsXMLHoldTheChangedPolicyNumberAsText()
        Dim w As CWorld = NewWorld(1792)
        ' The XML compare in this test runs with ALTRECDEF.DAT present next to RECDEF.DAT in the
        ' run's config folder. The copy makes the two identical and overwrites any copy left by an
        ' earlier run.
        Dim sConfig As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Global", "Config")
        File.Copy(Path.Combine(sConfig, "RECDEF.DAT"), Path.Combine(sConfig, "ALTRECDEF.DAT"), True)
        ' The ampersand in the number tests the escaping. XDocument.Parse would throw on a bare
        ' "&", and the Value it gives back is unescaped, so the equality check holds only if the
        ' server escaped the text.
        Dim iPolicyID As Integer = CInt(SaveNewPolicy(w, "PA&1792", 300D).Fields("PolicyID").Value)
        Dim iFirst As Integer = PolTrackingID(iPolicyID)
        SaveChanged(w.ClientIDOfSession, iPolicyID, Sub(x, id) x.Field(id, "PolicyNo").Value = "PA&1793")

        Dim sCompare As String = CStr(Result(w.ClientIDOfSession, 70, iFirst, PolTrackingID(iPolicyID), True).DeSerializeParamData())

        Assert.Equal("PA&1793", XDocument.Parse(sCompare).Root.Element("ChangeGroup").Attribute("changeFor").Value)
    End Sub

    <Fact>
    Public Sub PolicyLockedByOneEmployeeIsRefusedToAnother()
        Dim w As CWorld = NewWorld(1703)
        ' The new policy is left locked by its saver: the second world's attempt below is refused
        ' with this world's employee as the holder.
        Dim iPolicyID As Integer = CInt(SaveNewPolicy(w, "PA-130", 100D).Fields("PolicyID").Value)
        Dim w2 As CWorld = NewWorld(1704)

        ' Method 25 tries to lock the policy for the calling session. LockFlag 0 is a refusal, and
        ' LockEmployeeID names the session that holds the lock.
        Dim rsRefused As ADODB.Recordset = Recordsets(Result(w2.ClientIDOfSession, 25, iPolicyID))(0)

        Assert.Equal(0, CInt(rsRefused.Fields("LockFlag").Value))
        Assert.Equal(CInt(w.EmployeeID), CInt(rsRefused.Fields("LockEmployeeID").Value))
        Dim sClerk As String = CStr(mclsServer.Row("Agency", "SELECT FullName FROM vSYS_Employee WHERE EmployeeID = @E", "@E", w.EmployeeID)("FullName"))
        ' Method 35 answers "1|" followed by the holder's full name while the policy is locked,
        ' and "0|Unknown" once it is free.
        Assert.Equal("1|" & sClerk, Result(w2.ClientIDOfSession, 35, iPolicyID).DeSerializeParamData())
        ' The second world reads the policy without a lock and then saves. The save is refused
        ' with the holder's name in the error.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() SaveChanged(w2.ClientIDOfSession, iPolicyID, Sub(x, id) x.Field(id, "CurTermAmt").Value = 1D, False))
        Assert.Contains("The policy is locked by " & sClerk, ex.Message)
    End Sub

    <Fact>
    Public Sub LockIsReleasedByItsHolderOrWhenOverriddenOrForced()
        Dim w As CWorld = NewWorld(1705)
        Dim iPolicyID As Integer = CInt(SaveNewPolicy(w, "PA-140", 100D).Fields("PolicyID").Value)
        Dim w2 As CWorld = NewWorld(1706)

        ' Method 32 releases a lock. Without the override flag a session that does not hold the
        ' lock gets Result 0, and the lock stays.
        Assert.Equal(0, CInt(Recordsets(Result(w2.ClientIDOfSession, 32, iPolicyID, False))(0).Fields("Result").Value))
        ' The holder's release gives Result 1, with the policy number in Message.
        Dim rsCancelled As ADODB.Recordset = Recordsets(Result(w.ClientIDOfSession, 32, iPolicyID, False))(0)
        Assert.Equal(1, CInt(rsCancelled.Fields("Result").Value))
        Assert.Equal("PA-140", rsCancelled.Fields("Message").Value)
        Assert.Equal("0|Unknown", Result(w2.ClientIDOfSession, 35, iPolicyID).DeSerializeParamData())

        Assert.Equal(1, CInt(Recordsets(Result(w.ClientIDOfSession, 25, iPolicyID))(0).Fields("LockFlag").Value))
        ' With the override flag True, the second world releases the first world's new lock and
        ' gets Result 1. Its own lock attempt then succeeds.
        Assert.Equal(1, CInt(Recordsets(Result(w2.ClientIDOfSession, 32, iPolicyID, True))(0).Fields("Result").Value))
        Assert.Equal(1, CInt(Recordsets(Result(w2.ClientIDOfSession, 25, iPolicyID))(0).Fields("LockFlag").Value))
        ' Method 77 releases the lock whoever holds it: the first world frees the second world's
        ' lock, and the policy reads as unlocked.
        Assert.True(CBool(Result(w.ClientIDOfSession, 77, iPolicyID).DeSerializeParamData()))
        Assert.Equal("0|Unknown", Result(w.ClientIDOfSession, 35, iPolicyID).DeSerializeParamData())
    End Sub

    <Fact>
    Public Sub SavingAPolicyNotLockedForTheSaveIsAnError()
        Dim w As CWorld = NewWorld(1707)
        Dim iPolicyID As Integer = CInt(SaveNewPolicy(w, "PA-150", 100D).Fields("PolicyID").Value)
        ' This releases the lock that the save left in place. The read below takes no lock, so the
        ' session reaches the save without one.
        Result(w.ClientIDOfSession, 77, iPolicyID)

        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() SaveChanged(w.ClientIDOfSession, iPolicyID, Sub(x, id) x.Field(id, "CurTermAmt").Value = 1D, False))

        Assert.Contains("The policy is not locked for the save.", ex.Message)
    End Sub

    <Fact>
    Public Sub NewPolicyOfANumberTheCompanyHasForTheDateIsNotSavedAgain()
        Dim w As CWorld = NewWorld(1708)
        SaveNewPolicy(w, "PA-160", 100D)

        ' The second policy has the same number and company as the saved one and the same
        ' effective date, which makes it a duplicate.
        Dim rsHeader As ADODB.Recordset = Recordsets(Result(w.ClientIDOfSession, 6, w.EntityID, w.ClientID, 0))(0)
        rsHeader.Fields("PolicyNo").Value = "PA-160"
        rsHeader.Fields("CompanyNAICID").Value = w.CompanyNAICID
        rsHeader.Fields("EffDt").Value = New Date(2024, 1, 1)
        rsHeader.Update()
        Dim clsNew As List(Of ADODB.Recordset) = Recordsets(Result(w.ClientIDOfSession, 5, "AUTOP", rsHeader))
        ' The unfilled XSet is sent as it is; only the header carries the number.
        Dim clsSaved As List(Of ADODB.Recordset) = Recordsets(Result(w.ClientIDOfSession, 9, Unpack(clsNew(0)), clsNew(1), 0))

        ' A duplicate returns one recordset holding Result 2 and no saved header. The count shows
        ' that no second Policy row was written.
        Assert.Equal(1, clsSaved.Count)
        Assert.Equal(2, CInt(clsSaved(0).Fields("Result").Value))
        Assert.Equal(1, CInt(mclsServer.Row("Agency", "SELECT COUNT(*) AS N FROM Policy WHERE PolicyNo = 'PA-160'")("N")))
    End Sub

    <Fact>
    Public Sub PolicyCopiedToANewTermIsANewPolicyOfTheClient()
        Dim w As CWorld = NewWorld(1709)
        Dim iPolicyID As Integer = CInt(SaveNewPolicy(w, "PA-170", 700D).Fields("PolicyID").Value)
        ' The document is filed for the source policy before the copy. The assert at the end finds
        ' it on the copy, so the copy carries the source's documents.
        AddDocument(w, iPolicyID, "dec1709.pdf")

        ' Method 30 takes one parameter row and returns the new policy's header as its first
        ' recordset.
        Dim rsCopy As ADODB.Recordset = Recordsets(Result(w.ClientIDOfSession, 30, CopyParameters(w, iPolicyID, "PA-170", "AUTOP", 760D)))(0)

        Assert.NotEqual(iPolicyID, CInt(rsCopy.Fields("PolicyID").Value))
        ' Term_PolicyID points back to the source, while the PolicyID is a new one.
        Assert.Equal(iPolicyID, CInt(rsCopy.Fields("Term_PolicyID").Value))
        Assert.Equal(w.ClientID, CInt(rsCopy.Fields("Client_ProfileID").Value))
        Assert.Equal(760D, CDec(rsCopy.Fields("Premium").Value))
        Assert.Equal("dec1709.pdf", Recordsets(Result(w.ClientIDOfSession, 36, CInt(rsCopy.Fields("PolicyID").Value)))(0).Fields("FileName").Value)
    End Sub

    <Fact>
    Public Sub PolicyCopiedOutOfAPackageIsAPolicyOfTheLineWithItsSliceOfThePackage()
        Dim w As CWorld = NewWorld(1755)
        ' A package line, stored in personal auto's structure.
        mclsServer.Execute("Agency", "INSERT INTO PolLOB (LOBCd, LOBDescription, BaseLOB) VALUES ('PPKGE', 'Personal Package', 'AUTOP')")
        ' The saved line is PPKGE. The fill adds a PackageInfo slice for AUTOP and a vehicle that
        ' points to that slice through PKGRefXSETID.
        Dim iPolicyID As Integer = CInt(SaveNewPolicy(w, "PK-1755", 900D, Sub(x, h)
                Dim sSlice As String = x.AddNew("PackageInfo")("XSETID").Value.ToString()
                x.Field(sSlice, "LOBCd").Value = "AUTOP"
                Dim sVehicle As String = x.AddNew("Vehicle")("XSETID").Value.ToString()
                x.Field(sVehicle, "VIN").Value = "VIN1755"
                x.Field(sVehicle, "PKGRefXSETID").Value = sSlice
            End Sub, "PPKGE").Fields("PolicyID").Value)

        ' The copy asks for the AUTOP line, so only the AUTOP slice of the package goes into it.
        Dim rsCopy As ADODB.Recordset = Recordsets(Result(w.ClientIDOfSession, 30, CopyParameters(w, iPolicyID, "PA-1755", "AUTOP", 450D)))(0)

        Dim clsXSet As CXSet = XDB(w.ClientIDOfSession).BytesToXSet(Unpack(Recordsets(Result(w.ClientIDOfSession, 31, CInt(rsCopy.Fields("PolicyID").Value), False))(0)))
        Assert.Equal("AUTOP", clsXSet.LOB)
        Assert.Equal("VIN1755", clsXSet.Node("Vehicle", "").Fields("VIN").Value)
        ' The slice is the new policy's one PackageInfo row.
        Dim rsSlices As ADODB.Recordset = clsXSet.Node("PackageInfo", "")
        ' Concatenating with "" turns a DBNull LOBCd into "", so a row with no code fails the
        ' comparison instead of throwing.
        Assert.Equal({"AUTOP"}, ServerFixture.Rows(rsSlices).Select(Function(r) r("LOBCd") & "").ToArray())
    End Sub

    ''' <summary>The parameter row of a copy (method 30) into a new term of the line.</summary>
    Private Shared Function CopyParameters(ByVal w As CWorld, ByVal iPolicyID As Integer, ByVal sNewPolicyNo As String, ByVal sNewLOBCd As String, _
            ByVal decNewPremium As Decimal) As ADODB.Recordset
        ' The parameter row is a fabricated recordset: fields are appended first, Open with no
        ' source makes it a recordset held in memory, and AddNew then writes its one row.
        Dim rsParams As New ADODB.Recordset
        For Each sField As String In {"PolicyID", "NewCompanyNAICID"}
            rsParams.Fields.Append(sField, ADODB.DataTypeEnum.adInteger)
        Next
        For Each sField As String In {"NewPolicyNo", "NewLOBCd"}
            ' The new number and line code are at most 25 characters long.
            rsParams.Fields.Append(sField, ADODB.DataTypeEnum.adVarChar, 25)
        Next
        rsParams.Fields.Append("NewEffDt", ADODB.DataTypeEnum.adDate)
        rsParams.Fields.Append("NewExpDt", ADODB.DataTypeEnum.adDate)
        rsParams.Fields.Append("NewCurTermAmt", ADODB.DataTypeEnum.adCurrency)
        rsParams.Open()
        ' The new term starts where SaveNewPolicy's term ends and runs one year. The company stays
        ' the world's company.
        rsParams.AddNew({"PolicyID", "NewCompanyNAICID", "NewPolicyNo", "NewLOBCd", "NewEffDt", "NewExpDt", "NewCurTermAmt"}, _
            {iPolicyID, w.CompanyNAICID, sNewPolicyNo, sNewLOBCd, New Date(2025, 1, 1), New Date(2026, 1, 1), decNewPremium})
        Return rsParams
    End Function

    <Fact>
    Public Sub LockingAPolicyThatIsNotThereIsAnError()
        Dim w As CWorld = NewWorld(1710)

        ' No test makes a policy with this ID, so the lock call meets a missing policy and reports
        ' the ID it was given.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Result(w.ClientIDOfSession, 25, 987654))

        Assert.Contains("Policy Id 987654 does not exist.", ex.Message)
    End Sub

    <Fact>
    Public Sub NewPolicyOfALineStartsWithItsStatesDefaultCoveragesAndSupplementalForms()
        Dim w As CWorld = NewWorld(1711)
        ' The coverage defaults are split between two states. The VT request must return only the
        ' VT default, and the suffix filter ignores any other rows in the shared database.
        mclsServer.Execute("Agency", "INSERT INTO CoverageDefault (LOBCd, StateProvCd, UsageType, CovCd, LimitAmt) VALUES ('AUTOP', 'VT', NULL, 'BI1711', 50000)")
        mclsServer.Execute("Agency", "INSERT INTO CoverageDefault (LOBCd, StateProvCd, UsageType, CovCd, LimitAmt) VALUES ('AUTOP', 'NH', NULL, 'PD1711', 25000)")
        ' The form has no state, so it applies to the line in every state, VT included.
        mclsServer.Execute("Agency", "INSERT INTO SupplementalForm (LOBCd, StateProvCd, FormName) VALUES ('AUTOP', NULL, 'SUP1711')")

        ' Method 21 takes the line, the state and 1; method 22 takes the line and the state.
        Dim clsCoverages As List(Of Dictionary(Of String, Object)) = ServerFixture.Rows(Recordsets(Result(w.ClientIDOfSession, 21, "AUTOP", "VT", 1))(0))
        Dim clsForms As List(Of Dictionary(Of String, Object)) = ServerFixture.Rows(Recordsets(Result(w.ClientIDOfSession, 22, "AUTOP", "VT"))(0))

        Assert.Equal({"BI1711"}, clsCoverages.Where(Function(r) CStr(r("CovCd")).EndsWith("1711")).Select(Function(r) CStr(r("CovCd"))).ToArray())
        Assert.Equal(50000D, CDec(clsCoverages.First(Function(r) CStr(r("CovCd")) = "BI1711")("LimitAmt")))
        Assert.Contains(clsForms, Function(r) CStr(r("FormName")) = "SUP1711")
    End Sub

    <Fact>
    Public Sub ListsOfAPolicysDriversVehiclesLocationsAndInterestsShowItsCurrentVersion()
        Dim w As CWorld = NewWorld(1712)
        ' The fill adds one row each of Driver, Vehicle, Location and AddlInterest. Each list
        ' method must then find its row in the saved version.
        Dim iPolicyID As Integer = CInt(SaveNewPolicy(w, "PA-180", 100D, Sub(x, h)
                x.Field(x.AddNew("Driver")("XSETID").Value.ToString(), "LName").Value = "Driver1712"
                x.Field(x.AddNew("Vehicle")("XSETID").Value.ToString(), "VIN").Value = "VIN1712"
                x.Field(x.AddNew("Location")("XSETID").Value.ToString(), "Addr1").Value = "1 Garage Rd"
                x.Field(x.AddNew("AddlInterest")("XSETID").Value.ToString(), "Name").Value = "First Bank"
            End Sub).Fields("PolicyID").Value)

        ' Each list method takes its own argument shape: methods 84 and 81 take the policy ID
        ' after two zeros, and methods 83 and 86 take it followed by "P".
        Assert.Equal("Driver1712", Recordsets(Result(w.ClientIDOfSession, 84, 0, 0, iPolicyID))(0).Fields("LName").Value)
        Assert.Equal("VIN1712", Recordsets(Result(w.ClientIDOfSession, 81, 0, 0, iPolicyID, 0, 0))(0).Fields("VIN").Value)
        Assert.Equal("1 Garage Rd", Recordsets(Result(w.ClientIDOfSession, 83, iPolicyID, "P"))(0).Fields("Addr1").Value)
        Assert.Equal("First Bank", Recordsets(Result(w.ClientIDOfSession, 86, iPolicyID, "P"))(0).Fields("Name").Value)
    End Sub

    <Fact>
    Public Sub ListsOfAClientsIndividualsAddressesAndOfContactsByName()
        Dim w As CWorld = NewWorld(1713)
        ' Class 3 is an individual whose parent is the client, and class 2 is a stand-alone
        ' contact. The client's lists and the name search must each find their own row.
        mclsServer.Execute("Agency", "INSERT INTO Profile (ProfileClassID, ParentProfileID, Name, FName, LName) VALUES (3, @P, 'Ann Lee', 'Ann', 'Lee')", "@P", w.ClientID)
        mclsServer.Execute("Agency", "INSERT INTO Address (ProfileID, Addr1, City) VALUES (@P, '5 Elm St', 'Barre')", "@P", w.ClientID)
        mclsServer.Execute("Agency", "INSERT INTO Profile (ProfileClassID, Name) VALUES (2, 'Contact1713 Inc')")

        Assert.Equal("Lee", Recordsets(Result(w.ClientIDOfSession, 15, w.ClientID))(0).Fields("LName").Value)
        Assert.Equal("5 Elm St", Recordsets(Result(w.ClientIDOfSession, 17, w.ClientID))(0).Fields("Addr1").Value)
        ' Method 14 searches by the name's start. Exactly one contact begins with "Contact1713",
        ' so the result holds only that one.
        Assert.Equal({"Contact1713 Inc"}, ServerFixture.Rows(Recordsets(Result(w.ClientIDOfSession, 14, "Contact1713"))(0)).Select(Function(r) CStr(r("Name"))).ToArray())
    End Sub

    <Fact>
    Public Sub ListsOfAClientsPoliciesTemporaryPoliciesAndAttachments()
        Dim w As CWorld = NewWorld(1714)
        Dim iPolicyID As Integer = CInt(SaveNewPolicy(w, "PA-190", 100D).Fields("PolicyID").Value)
        mclsServer.Execute("Agency", "INSERT INTO TmpPolicy (Client_ProfileID, LOBCd, PolicyNo) VALUES (@C, 'AUTOP', 'TMP-1714')", "@C", w.ClientID)
        ' The document is attached under ObjectType 12 with the policy ID, and the claim's
        ' document under 13 with the claim ID. Method 36 lists the first and method 45 the second.
        mclsServer.Execute("Agency", "INSERT INTO TFDocument (OwnerID, ObjectType, ObjectTypeID, FileName, DocDesc, Ext, LastUpdatedDt) VALUES (@C, 12, @P, 'dec1714.pdf', '', 'pdf', GETDATE())", _
            "@C", w.ClientID, "@P", iPolicyID)
        ' The claim hangs off the policy's current tracking ID, which is copied from the Policy
        ' row.
        Dim iClaimID As Integer = mclsServer.NewID("INSERT INTO PolClaim (PolTrackingID, ClaimCode) SELECT PolTrackingID, '1714' FROM Policy WHERE PolicyID = @P", "@P", iPolicyID)
        mclsServer.Execute("Agency", "INSERT INTO TFDocument (OwnerID, ObjectType, ObjectTypeID, FileName, DocDesc, Ext, LastUpdatedDt) VALUES (@C, 13, @K, 'loss1714.jpg', '', 'jpg', GETDATE())", _
            "@C", w.ClientID, "@K", iClaimID)

        ' Method 72 answers with an XML recordset; its first row is the client's only policy.
        Dim rsPolicies As ADODB.Recordset = XmlRecordset(Result(w.ClientIDOfSession, 72, w.ClientID))
        Assert.Equal({"PA-190", "AUTOP"}, {CStr(rsPolicies.Fields("PolicyNo").Value), CStr(rsPolicies.Fields("LOBCd").Value)})
        Assert.Contains(ServerFixture.Rows(Recordsets(Result(w.ClientIDOfSession, 24))(0)), Function(r) CStr(r("PolicyNo")) = "TMP-1714")
        Assert.Equal("dec1714.pdf", Recordsets(Result(w.ClientIDOfSession, 36, iPolicyID))(0).Fields("FileName").Value)
        Assert.Equal("loss1714.jpg", Recordsets(Result(w.ClientIDOfSession, 45, iClaimID))(0).Fields("FileName").Value)
    End Sub

    <Fact>
    Public Sub CodeListsOfALineAreReadFromTheCodeArchiveAndStateCodesFromTheStates()
        Dim w As CWorld = NewWorld(1715)
        ' The row names the list Status1715 and points to TFileId 1. The codes asserted below are
        ' not in the row, so they come from the archive the row points at.
        mclsServer.Execute("Agency", "INSERT INTO POLCodeList (LOBCd, SISCdName, SISAliasCdName, CodeType, TFileId) VALUES ('AUTOP', 'ST1715', 'Status1715', 'G', 1)")

        ' The last argument names the list. The reply's first recordset gives the list names, and
        ' the second gives that list's codes.
        Dim clsCodes As List(Of ADODB.Recordset) = Recordsets(Result(w.ClientIDOfSession, 7, "AUTOP", "", "", "", "", "Status1715"))

        Assert.Equal("Status1715", clsCodes(0).Fields("RecordsetName").Value)
        Assert.Equal({"N", "R"}, ServerFixture.Rows(clsCodes(1)).Select(Function(r) CStr(r("Code"))).ToArray())
        Assert.Contains(ServerFixture.Rows(Recordsets(Result(w.ClientIDOfSession, 19))(0)), Function(r) CStr(r("StateName")) = "Maine")
    End Sub

    <Fact>
    Public Sub CodeListsOfAStateAloneAreTheGeneralListsWithTheStatesOverridesInTheirPlace()
        Dim w As CWorld = NewWorld(1791)
        ' There are two general lists and a VT override of list A, marked with StateCd 'VT',
        ' CodeType 'S' and OverrideInd 'O'.
        mclsServer.Execute("Agency", "INSERT INTO POLCodeList (LOBCd, SISCdName, SISAliasCdName, StateCd, CodeType, OverrideInd, TFileId) VALUES " & _
            "('AUTOP', 'ST1791A', 'Status1791A', NULL, 'G', NULL, 1), ('AUTOP', 'ST1791B', 'Status1791B', NULL, 'G', NULL, 1), ('AUTOP', 'ST1791A', 'Status1791A', 'VT', 'S', 'O', 1)")

        ' Only the state is given. The expected answer is B followed by A: general list A is not
        ' returned on its own, and VT's override of A comes in its place after B.
        Dim clsCodes As List(Of ADODB.Recordset) = Recordsets(Result(w.ClientIDOfSession, 7, "", "", "VT", "", "", ""))

        Assert.Equal({"Status1791B", "Status1791A"}, ServerFixture.Rows(clsCodes(0)).Select(Function(r) CStr(r("RecordsetName"))).Where(Function(s) s.Contains("1791")).ToArray())
    End Sub

    <Fact>
    Public Sub FormsLinesAndAL3LayoutAreReadFromTheAgencysConfiguration()
        Dim w As CWorld = NewWorld(1716)

        ' Method 18 is given a form file name. It returns the name in its first recordset and the
        ' form's XML, packed, in its second.
        Dim clsForms As List(Of ADODB.Recordset) = Recordsets(Result(w.ClientIDOfSession, 18, "AUTOP.XFM"))
        ' Method 26 answers with a bag: a long, which is skipped below, and then four strings.
        Dim clsLine As CRPCBag = ServerFixture.Bag(Result(w.ClientIDOfSession, 26, NewBag(0, "AUTOP")))
        Dim rsLayout As ADODB.Recordset = Recordsets(Result(w.ClientIDOfSession, 39, "AUTOP"))(0)

        Assert.Equal("AUTOP.XFM", clsForms(0).Fields("RecordsetName").Value)
        ' The packed bytes are read as ASCII text to check the form's opening tag.
        Assert.StartsWith("<Form LOB=""AUTOP""", Text.Encoding.ASCII.GetString(Unpack(clsForms(1))))
        clsLine.GetLong()
        Assert.Equal({"AUTOP", "", "Personal Auto", "P"}, {clsLine.GetString(), clsLine.GetString(), clsLine.GetString(), clsLine.GetString()})
        Assert.Equal("5BPI", rsLayout.Fields("GroupID").Value)
    End Sub

    <Fact>
    Public Sub PolicyConvertedToAL3AndBackKeepsItsNumberAndStatus()
        Dim w As CWorld = NewWorld(1717)
        Dim iPolicyID As Integer = CInt(SaveNewPolicy(w, "PA-200", 100D, Sub(x, h)
                ' The fill sets the status code "N" and the line on the policy row. It then adds
                ' an Insured row with an Address row under it, keyed by the insured's XSETID plus
                ' ".Address", and sets that address's state.
                Dim sRow As String = x.Node("PolicyInfo", "").Fields("XSETID").Value.ToString()
                x.Field(sRow, "PolicyStatusCd").Value = "N"
                x.Field(sRow, "LOBCd").Value = "AUTOP"
                x.Field(x.AddNew(x.AddNew("Insured")("XSETID").Value.ToString() & ".Address")("XSETID").Value.ToString(), "StateCd").Value = "VT"
            End Sub).Fields("PolicyID").Value)
        Dim bytaXSet As Byte() = Unpack(Recordsets(Result(w.ClientIDOfSession, 31, iPolicyID, False))(0))

        ' Method 23 turns the packed XSet into AL3 text. Lines may end in CRLF or LF, so both are
        ' split on below.
        Dim sAL3 As String = CStr(Result(w.ClientIDOfSession, 23, bytaXSet).DeSerializeParamData())

        Dim sPolicy As String = sAL3.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).First(Function(l) l.StartsWith("5BPI"))
        ' In the 5BPI line the policy number fills 25 columns from position 30 and is padded,
        ' hence the Trim. The status takes the 3 columns after it, and the XSet's "N" appears
        ' there as "NBS".
        Assert.Equal("PA-200", sPolicy.Substring(30, 25).Trim())
        Assert.Equal("NBS", sPolicy.Substring(55, 3))
        ' Method 11 reads the AL3 text back into an XSet of the line, and "NBS" comes back as "N".
        Dim clsXSet As CXSet = XDB(w.ClientIDOfSession).BytesToXSet(CType(Result(w.ClientIDOfSession, 11, "AUTOP", sAL3).DeSerializeParamData(), Byte()))
        Assert.Equal({"PA-200", "N"}, {CStr(clsXSet.Node("PolicyInfo", "").Fields("PolicyNo").Value), CStr(clsXSet.Node("PolicyInfo", "").Fields("PolicyStatusCd").Value)})
        Assert.Equal("VT", clsXSet.SuperNode("Insured.Address").Fields("StateCd").Value)
    End Sub

    <Fact>
    Public Sub DeletedPolicyLeavesTheClientsListAndItsDeleteIsRecorded()
        Dim w As CWorld = NewWorld(1718)
        Dim iPolicyID As Integer = CInt(SaveNewPolicy(w, "PA-210", 100D).Fields("PolicyID").Value)

        ' Method 44 deletes the policy and answers 1. After that the client's policy list is
        ' empty, and a History row with this policy's ID records the employee who deleted it.
        Assert.Equal(1, CInt(Result(w.ClientIDOfSession, 44, iPolicyID).DeSerializeParamData()))

        Assert.Equal(0, XmlRecordset(Result(w.ClientIDOfSession, 72, w.ClientID)).RecordCount)
        Assert.Equal(CInt(w.EmployeeID), CInt(mclsServer.Row("Agency", "SELECT EmployeeID FROM History WHERE ObjectID = @P AND ObjectTypeID = 16 AND DestObjectID = 0", _
            "@P", iPolicyID)("EmployeeID")))
    End Sub

    <Fact>
    Public Sub ProducerCodesOfAGroupsContractsAndAProducersCommissionAreLookedUp()
        Dim w As CWorld = NewWorld(1719)
        ' The contract belongs to the world's group in its entity. PS1 names the world's employee
        ' as its producer, and the employee has a default commission plus one for RWL.
        Dim iContractID As Integer = mclsServer.NewID("INSERT INTO CompanyContractNo (CompanyGroupID, EntityID, ContractNo) SELECT CompanyGroupID, @E, 'K1719' FROM CompanyGroup WHERE ProfileID = @G", _
            "@E", w.EntityID, "@G", w.GroupProfileID)
        mclsServer.Execute("Agency", "INSERT INTO ContractProdCode (CompanyContractNoID, ProdSubCode, Prod_EmployeeID) VALUES (@K, 'PS1', @E)", "@K", iContractID, "@E", w.EmployeeID)
        mclsServer.Execute("Agency", "INSERT INTO EmployeeCommission (EmployeeID, CommissionPct) VALUES (@E, 10)", "@E", w.EmployeeID)
        mclsServer.Execute("Agency", "INSERT INTO EmployeeCommission (EmployeeID, TrnStatus, CommissionPct) VALUES (@E, 'RWL', 12.5)", "@E", w.EmployeeID)

        ' Method 55 takes the group's profile ID and answers with a bag holding the group's
        ' contract numbers and sub-codes as a recordset.
        Dim rsCodes As ADODB.Recordset = CType(ServerFixture.Bag(Result(w.ClientIDOfSession, 55, NewBag(w.GroupProfileID))).GetRecordSet(), ADODB.Recordset)
        ' Method 90 takes the entity, the employee, two zeros and a transaction status. NBS has no
        ' row of its own and gets the row without a status (10), while RWL gets its own row
        ' (12.5).
        Dim rsNew As ADODB.Recordset = CType(ServerFixture.Bag(Result(w.ClientIDOfSession, 90, NewBag(w.EntityID, CInt(w.EmployeeID), 0, 0, "NBS"))).GetRecordSet(), ADODB.Recordset)
        Dim rsRenewal As ADODB.Recordset = CType(ServerFixture.Bag(Result(w.ClientIDOfSession, 90, NewBag(w.EntityID, CInt(w.EmployeeID), 0, 0, "RWL"))).GetRecordSet(), ADODB.Recordset)

        Assert.Equal({"K1719", "PS1"}, {CStr(rsCodes.Fields("ContractNo").Value), CStr(rsCodes.Fields("ProdSubCode").Value)})
        Assert.Equal(10D, CDec(rsNew.Fields("CommissionPct").Value))
        Assert.Equal(12.5D, CDec(rsRenewal.Fields("CommissionPct").Value))
    End Sub

    <Fact>
    Public Sub PolicySummaryShowsThePolicyAndIsKeptForItsVersion()
        Dim w As CWorld = NewWorld(1720)
        ' The fill sets the header's Status to "A" before the save.
        Dim iPolicyID As Integer = CInt(SaveNewPolicy(w, "PA-220", 100D, Sub(x, h) h.Fields("Status").Value = "A").Fields("PolicyID").Value)
        ' The clerk's permissions in the policy's entity: none granted (the SSN and commission checks read them).
        mclsServer.Execute("Agency", "INSERT INTO SecEmployeeBranch (EmployeeID, BranchID, ACList, RoleList) VALUES (@E, @B, @ACList, 0)", _
            "@E", w.EmployeeID, "@B", w.EntityID, "@ACList", LibraryTests.EncodedACList(New String("@"c, 80)))
        ' The line's shipped page (PHXSYS) and its sections, as HTML.
        Dim sSummary As String = ServerFixture.Bag(Result(w.ClientIDOfSession, 87, NewBag(iPolicyID, w.BranchID))).GetString()

        Assert.Contains("<td>PA-220</td>", sSummary)
        ' The premium appears with four decimal places.
        Assert.Contains("<td>100.0000</td>", sSummary)
        ' The stored summary must equal the HTML that was returned, character for character.
        Assert.Equal(sSummary, CStr(mclsServer.Row("Agency", "SELECT SummaryData FROM PolicySummary WHERE PolicyID = @P", "@P", iPolicyID)("SummaryData")))
    End Sub

    <Fact>
    Public Sub PolicyReadAsAL3HasItsGroupsBetweenTheMessageHeaderAndTrailer()
        Dim w As CWorld = NewWorld(1721)
        Dim iPolicyID As Integer = CInt(SaveNewPolicy(w, "PA-230", 100D).Fields("PolicyID").Value)
        ' The store's medium must exist, because method 40 files the AL3 image it reads.
        AddMedia(w.ClientIDOfSession)

        ' Method 40 answers with the policy's AL3 text as a bag string. The text opens with 1MHG
        ' and contains 3MTG, with the policy number among them.
        Dim sAL3 As String = ServerFixture.Bag(Result(w.ClientIDOfSession, 40, NewBag(iPolicyID, "PCH"))).GetString()

        Assert.StartsWith("1MHG", sAL3)
        Assert.Contains("PA-230", sAL3)
        Assert.Contains("3MTG", sAL3)
        ' The image read is filed with the policy's documents.
        Assert.Equal("Full_Image_AL3_" & PolTrackingID(iPolicyID) & ".al3", Recordsets(Result(w.ClientIDOfSession, 36, iPolicyID))(0).Fields("FileName").Value)
    End Sub

    ''' <summary>
    ''' The parameters of the request that the Process Manager's queue holds under the ID, after its task
    ''' and employee are checked.
    ''' </summary>
    Private Function Queued(ByVal sRequestID As String, ByVal sTask As String, ByVal w As CWorld) As CRPCBag
        ' The request row lives in the PHXSYS database, under the numeric form of the ID the
        ' method returned.
        Dim clsRequest As Dictionary(Of String, Object) = mclsServer.Row("PHXSYS", "SELECT * FROM PMRequest WHERE PMRequestID = @R", "@R", CInt(sRequestID))
        ' The function name is "SELRENORTasks." followed by the task's name, and the employee must
        ' be the world's employee.
        Assert.Equal({"SELRENORTasks." & sTask, CStr(w.EmployeeID)}, {CStr(clsRequest("FunctionName")), CStr(clsRequest("EmployeeID"))})
        ' A bag past 4 KB lies in the Process Manager's data folder (Global\Data of the server's working folder).
        If CBool(clsRequest("ParametersInFile")) Then Return New CRPCBag(File.ReadAllBytes(Path.Combine("Global", "Data", "Request_" & sRequestID & "_Parameters.dat")))
        ' A bag stored in the row is rebuilt from its bytes. Either way, the caller reads the
        ' values in the order they were queued.
        Return New CRPCBag(CType(clsRequest("Parameters"), Byte()))
    End Function

    <Fact>
    Public Sub ClientAssignmentIsQueuedForTheProcessManagerWithItsRequestID()
        Dim w As CWorld = NewWorld(1722)
        Dim dtStamp As New Date(2024, 3, 4, 5, 6, 7)

        ' Method 50 answers with the new request's ID. The group, three longs, a flag and a
        ' timestamp are queued in that order.
        Dim sRequestID As String = ServerFixture.Bag(Result(w.ClientIDOfSession, 50, NewBag(w.GroupProfileID, 2, 3, 4, True, dtStamp))).GetString()

        Dim clsParams As CRPCBag = Queued(sRequestID, "CClientAssignmentTask", w)
        Assert.Equal({w.GroupProfileID, 2, 3, 4}, {clsParams.GetLong(), clsParams.GetLong(), clsParams.GetLong(), clsParams.GetLong()})
        Assert.True(clsParams.GetBoolean())
        ' The timestamp must come back equal to the second.
        Assert.Equal(dtStamp, clsParams.GetDate())
    End Sub

    <Fact>
    Public Sub CompanyDSPFileIsQueuedForTheProcessManager()
        Dim w As CWorld = NewWorld(1750)

        ' Method 51 queues the group and a flag, and the bag is read back in that order.
        Dim clsParams As CRPCBag = Queued(ServerFixture.Bag(Result(w.ClientIDOfSession, 51, NewBag(w.GroupProfileID, True))).GetString(), "CCreateDSPTask", w)

        Assert.Equal(w.GroupProfileID, clsParams.GetLong())
        Assert.True(clsParams.GetBoolean())
    End Sub

    <Fact>
    Public Sub BuildingTheIndividualsOfAGroupsPoliciesIsQueuedForTheProcessManager()
        Dim w As CWorld = NewWorld(1751)

        ' Method 52 queues only the group.
        Dim clsParams As CRPCBag = Queued(ServerFixture.Bag(Result(w.ClientIDOfSession, 52, NewBag(w.GroupProfileID))).GetString(), "CBuildIndividualsTask", w)

        Assert.Equal(w.GroupProfileID, clsParams.GetLong())
    End Sub

    <Fact>
    Public Sub CopyBegunIsQueuedForTheProcessManagerWithItsParameterRow()
        Dim w As CWorld = NewWorld(1752)
        Dim rsParams As New ADODB.Recordset
        rsParams.Fields.Append("PolicyID", ADODB.DataTypeEnum.adInteger)
        rsParams.Fields.Append("NewPolicyNo", ADODB.DataTypeEnum.adVarChar, 25)
        rsParams.Open()
        ' The parameter row is built by hand and never points to a saved policy. The request is
        ' only queued, so the ID does not need to exist.
        rsParams.AddNew({"PolicyID", "NewPolicyNo"}, {1752, "PA-1752"})

        ' Method 2 answers with the request ID as a serialized string. The queued bag holds the
        ' recordset and then the flag.
        Dim clsParams As CRPCBag = Queued(CStr(Result(w.ClientIDOfSession, 2, rsParams, True).DeSerializeParamData()), "CCopyPolicyTask", w)

        Dim rsQueued As ADODB.Recordset = CType(clsParams.GetRecordSet(), ADODB.Recordset)
        ' Both fields are compared through CStr, so the numeric type the ID takes after the round
        ' trip does not matter.
        Assert.Equal({"1752", "PA-1752"}, {CStr(rsQueued.Fields("PolicyID").Value), CStr(rsQueued.Fields("NewPolicyNo").Value)})
        Assert.True(clsParams.GetBoolean())
    End Sub

    <Fact>
    Public Sub SaveBegunIsQueuedForTheProcessManagerWithTheXSetHeaderAndFlags()
        Dim w As CWorld = NewWorld(1753)
        Dim rsHeader As ADODB.Recordset = Recordsets(Result(w.ClientIDOfSession, 6, w.EntityID, w.ClientID, 0))(0)
        Dim clsNew As List(Of ADODB.Recordset) = Recordsets(Result(w.ClientIDOfSession, 5, "AUTOP", rsHeader))
        Dim bytaXSet As Byte() = Unpack(clsNew(0))
        clsNew(1).Fields("PolicyNo").Value = "PA-1753"

        ' Method 8 takes the packed XSet, the header and 1. The queued bag holds these as a byte
        ' array, a recordset and a long, in that order.
        Dim clsParams As CRPCBag = Queued(CStr(Result(w.ClientIDOfSession, 8, bytaXSet, clsNew(1), 1).DeSerializeParamData()), "CSavePolicyTask", w)

        Assert.Equal(bytaXSet, clsParams.GetByteArray())
        Assert.Equal("PA-1753", CType(clsParams.GetRecordSet(), ADODB.Recordset).Fields("PolicyNo").Value)
        Assert.Equal(1, clsParams.GetLong())
    End Sub

    <Fact>
    Public Sub ProducerOfAContractsSubCodeIsAssignedToItsPoliciesAndClientsAndTheAssignmentLogged()
        Dim w As CWorld = NewWorld(1754)
        Dim iContractID As Integer = mclsServer.NewID("INSERT INTO CompanyContractNo (CompanyGroupID, EntityID, ContractNo) SELECT CompanyGroupID, @E, 'K1754' FROM CompanyGroup WHERE ProfileID = @G", _
            "@E", w.EntityID, "@G", w.GroupProfileID)
        ' A Client row is added here because NewWorld makes the client only as a profile. The
        ' assert below reads the producer from this row.
        mclsServer.Execute("Agency", "INSERT INTO Client (ProfileID) VALUES (@C)", "@C", w.ClientID)
        ' The policy is saved under the contract and sub-code PS1754, so the assignment below
        ' finds it.
        Dim iPolicyID As Integer = CInt(SaveNewPolicy(w, "PA-1754", 100D, Sub(x, h)
                h.Fields("ContractID").Value = iContractID
                h.Fields("ProdSubCode").Value = "PS1754"
            End Sub).Fields("PolicyID").Value)
        ' The producer is a second employee of the same entity. It is passed as a Short through
        ' CShort, so NewBag packs it with AddInteger.
        Dim iProducerID As Integer = mclsServer.NewID("INSERT INTO Employee (UserName, ProfileID, EntityID) VALUES ('prod1754', @P, @E)", "@P", NewProfile(7, "Producer 1754"), "@E", w.EntityID)

        ' Method 56 is given the group, the contract, the sub-code, the producer and False, and
        ' answers with a count of 1.
        Assert.Equal(1, ServerFixture.Bag(Result(w.ClientIDOfSession, 56, NewBag(w.GroupProfileID, iContractID, "PS1754", CShort(iProducerID), False))).GetLong())
        ' Method 57 makes the assignment. After it, the policy, the Client row and the contract's
        ' sub-code row all name the producer.
        ServerFixture.Bag(Result(w.ClientIDOfSession, 57, NewBag(w.GroupProfileID, iContractID, "PS1754", CShort(iProducerID))))

        Assert.Equal(iProducerID, CInt(mclsServer.Row("Agency", "SELECT Prod_EmployeeID FROM Policy WHERE PolicyID = @P", "@P", iPolicyID)("Prod_EmployeeID")))
        Assert.Equal(iProducerID, CInt(mclsServer.Row("Agency", "SELECT Prod_EmployeeID FROM Client WHERE ProfileID = @C", "@C", w.ClientID)("Prod_EmployeeID")))
        Assert.Equal(iProducerID, CInt(mclsServer.Row("Agency", "SELECT Prod_EmployeeID FROM ContractProdCode WHERE CompanyContractNoID = @K", "@K", iContractID)("Prod_EmployeeID")))
        ' Each of the two calls logs one activity for the calling employee, so two rows are
        ' expected.
        Assert.Equal(2, CInt(mclsServer.Row("Agency", "SELECT COUNT(*) AS N FROM LOGActivity WHERE UserID = @E AND Description = 'Initiated producer assignment.'", _
            "@E", w.EmployeeID)("N")))
    End Sub

    <Fact>
    Public Sub AcordXMLOfTwoPoliciesIsConvertedToAnXSetOfEach()
        Dim w As CWorld = NewWorld(1780)
        ' The XML holds two quote requests, each with its own policy number.
        Dim sXML As String = "<ACORD><InsuranceSvcRq>" & _
            "<PersAutoPolicyQuoteInqRq><PolicyInfo><PolicyNo>PA-1780</PolicyNo></PolicyInfo></PersAutoPolicyQuoteInqRq>" & _
            "<PersAutoPolicyQuoteInqRq><PolicyInfo><PolicyNo>PA-1781</PolicyNo></PolicyInfo></PersAutoPolicyQuoteInqRq></InsuranceSvcRq></ACORD>"

        ' Method 12 returns one packed XSet for each request, in the order the requests appear in
        ' the XML.
        Dim clsXSets As List(Of ADODB.Recordset) = Recordsets(Result(w.ClientIDOfSession, 12, "AUTOP", sXML))

        Dim clsXDB As CXDB = XDB(w.ClientIDOfSession)
        Assert.Equal({"PA-1780", "PA-1781"}, clsXSets.Select(Function(rs) CStr(clsXDB.BytesToXSet(Unpack(rs)).Node("PolicyInfo", "").Fields("PolicyNo").Value)).ToArray())
        ' XML with no request in it fails with its own message instead of returning an empty
        ' collection.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Result(w.ClientIDOfSession, 12, "AUTOP", "<ACORD><Note>PA-1782</Note></ACORD>"))
        Assert.Contains("The XML holds no policy.", ex.Message)
    End Sub

End Class
