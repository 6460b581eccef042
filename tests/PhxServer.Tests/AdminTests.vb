Imports System.Threading
Imports FubarDev.FtpServer
Imports FubarDev.FtpServer.FileSystem.DotNet
Imports MelviVan
Imports Microsoft.Extensions.DependencyInjection
Imports PhxLibS

''' <summary>
''' The admin area through the started server: admin lists and settings (CAdmin, 20), system information
''' (CSystem, 38), the client cache database (CCacheDB, 10), table updates (CDBTableUpdates, 25), web links
''' (CWebLink, 28; CWebLinkSetup, 33), claims (CClaim, 35), the transformation station (36), the automatic
''' importer (23), process status (15) and the downloads. Each test works on rows of its own entity
''' (1500-1599); they share session 1500 (1599 is dropped by its test).
''' </summary>
<Collection("Server")>
Public Class AdminTests

    ''' <summary>
    ''' Shared fixture of the "Server" collection; every session, method call and direct database
    ''' statement in these tests goes through it.
    ''' </summary>
    Private ReadOnly mclsServer As ServerFixture
    ''' <summary>
    ''' Shared so the session is added only once for the class, even though xUnit builds a new
    ''' instance for each test; zero means no session has been added yet.
    ''' </summary>
    Private Shared miClientID As Integer

    ''' <summary>
    ''' xUnit passes in the collection's single fixture, so all classes in the "Server" collection
    ''' work against the same started server and databases.
    ''' </summary>
    Public Sub New(ByVal clsServer As ServerFixture)
        mclsServer = clsServer
    End Sub

#Region " Helpers "

    ''' <summary>The client ID of the tests' session (1500, employee 1), put in on first use.</summary>
    Private Function ClientID() As Integer
        ' Lazy: the first helper call in any test adds session 1500 for employee 1, and every
        ' later call reuses the stored client ID.
        If miClientID = 0 Then miClientID = mclsServer.AddSession(1500, 1, "ADMIN")
        Return miClientID
    End Function

    ''' <summary>Sends one method in the tests' session and returns the reply.</summary>
    Private Function Send(ByVal iObjType As Integer, ByVal iMethod As Integer, ByVal ParamArray oaValues() As Object) As ServerFixture.CReply
        ' Every helper goes through here, so all calls run in session 1500. The False argument is
        ' passed through to the fixture unchanged.
        Return mclsServer.Send(ClientID(), False, ServerFixture.Method(iObjType, iMethod, oaValues))
    End Function

    ''' <summary>The result of a method answered without error.</summary>
    Private Function Result(ByVal iObjType As Integer, ByVal iMethod As Integer, ByVal ParamArray oaValues() As Object) As Object
        Dim clsReply As ServerFixture.CReply = Send(iObjType, iMethod, oaValues)
        ' The param is chosen before the assertion so a failure can show the server's text. A
        ' reply of type 100 carries the result in Params(2); any other reply is read as an error
        ' with its text in Params(1).
        Dim clsParam As CPhxParam = clsReply.Methods(0).Params(If(clsReply.MessageType = 100, 2, 1))
        ' The failure message is built only when the type is not 100; on success it is empty.
        Assert.True(clsReply.MessageType = 100, If(clsReply.MessageType = 100, "", ServerFixture.ErrorText(clsParam)))
        ' Returned untyped; callers cast it with CStr, CInt, CBool or CDate as the method's result
        ' needs.
        Return clsParam.DeSerializeParamData()
    End Function

    ''' <summary>The error text of a method answered with an error.</summary>
    Private Function ErrorOf(ByVal iObjType As Integer, ByVal iMethod As Integer, ByVal ParamArray oaValues() As Object) As String
        ' Sent exactly as Result does; only the expected reply type differs.
        Dim clsReply As ServerFixture.CReply = Send(iObjType, iMethod, oaValues)
        ' 200 is the error reply type; a successful reply fails the test here before any text is
        ' read.
        Assert.Equal(200, clsReply.MessageType)
        ' Error replies keep their text in Params(1), the same slot Result reads for its failure
        ' message.
        Return ServerFixture.ErrorText(clsReply.Methods(0).Params(1))
    End Function

    ''' <summary>
    ''' Turns a method's recordset result into a list of rows keyed by column name.
    ''' </summary>
    Private Function Rows(ByVal iObjType As Integer, ByVal iMethod As Integer, ByVal ParamArray oaValues() As Object) As List(Of Dictionary(Of String, Object))
        ' CType throws InvalidCastException if the method's result is not a recordset, so only use
        ' this for methods that return one.
        Return ServerFixture.Rows(CType(Result(iObjType, iMethod, oaValues), ADODB.Recordset))
    End Function

    ''' <summary>An RPC bag of the values (Integer as long, String, Boolean).</summary>
    Private Shared Function Bag(ByVal ParamArray oaValues() As Object) As CRPCBag
        ' Packs values in the order given, which is the order the server reads them.
        Dim clsBag As New CRPCBag
        ' The type of each value picks the Add call; the test is made on the runtime type, so
        ' Nothing would fall through to CInt and be packed as 0.
        For Each oValue As Object In oaValues
            If TypeOf oValue Is String Then
                clsBag.AddString(CStr(oValue))
            ElseIf TypeOf oValue Is Boolean Then
                clsBag.AddBoolean(CBool(oValue))
            ElseIf TypeOf oValue Is CRPCBag Then
                ' A nested bag lets a call send a bag inside a bag, for example Bag(1, clsClaim,
                ' False) packs a long 1, the table bag and a boolean.
                clsBag.AddPropertyBag(CType(oValue, CRPCBag))
            Else
                ' Anything else goes through CInt, so a Long outside the Integer range overflows
                ' and a Double is rounded before it is packed as a long.
                clsBag.AddLong(CInt(oValue))
            End If
        Next
        Return clsBag
    End Function

#End Region

#Region " CAdmin (20): lists, codes and settings "

    <Fact>
    Public Sub EmployeeIsAddedListedChangedAndDeleted()
        ' Save string: "~" separates fields, and the first field is A (add), U (update) or D
        ' (delete), followed by the row ID (0 for a new row); method 3 takes entity, section, rows
        ' and a final empty string.
        Result(20, 3, 1501, "Employee", "A~0~jdoe1501~Jane~Doe~jd@agency~0~0~0", "")
        ' Method 2 lists the section's rows for the entity; the last argument is a filter
        ' expression (see the "Code = 'ACT'" call below), and empty means no filter.
        Dim clsRows As List(Of Dictionary(Of String, Object)) = Rows(20, 2, 1501, "Employee", "")
        Assert.Equal({"jdoe1501", "Jane Doe"}, {CStr(clsRows.Single()("UserName")), CStr(clsRows.Single()("FullName"))})
        ' The new ID is read back here because the update and delete rows below must name it.
        Dim iEmployeeID As Integer = CInt(clsRows.Single()("EmployeeID"))

        ' Same layout as the add, but now with the real ID and a changed last name.
        Result(20, 3, 1501, "Employee", "U~" & iEmployeeID & "~jdoe1501~Jane~Roe~jd@agency~0~0~0", "")
        ' Method 1 gives a short list whose Description is the full name, so the change shows up
        ' there as well.
        Assert.Equal("Jane Roe", CStr(Rows(20, 1, 1501, "Employee", "").Single()("Description")))

        ' A delete row needs only the flag and the ID.
        Result(20, 3, 1501, "Employee", "D~" & iEmployeeID, "")
        Assert.Empty(Rows(20, 2, 1501, "Employee", ""))
    End Sub

    <Fact>
    Public Sub CodesAreAddedChangedAndDeletedRowByRowInOneSave()
        ' Rows are joined by "~|~" into one save; the reply is a string of the new IDs.
        Dim sIDs As String = CStr(Result(20, 3, 1502, "StatusCodes", "A~0~ACT~Active~|~A~0~CAN~Cancelled", ""))
        Dim clsRows As List(Of Dictionary(Of String, Object)) = Rows(20, 2, 1502, "StatusCodes", "")
        ' The reply is the listed IDs joined with no separator, in list order; for example, IDs 41
        ' and 42 would come back as "4142".
        Assert.Equal(String.Join("", clsRows.Select(Function(r) CStr(r("ADMCodeID")))), sIDs)

        ' One save both updates and deletes. clsRows(0) is taken as the ACT row, the order the
        ' assertion above tied to the returned IDs.
        Result(20, 3, 1502, "StatusCodes", "U~" & CStr(clsRows(0)("ADMCodeID")) & "~ACT~In force~|~D~" & CStr(clsRows(1)("ADMCodeID")), "")
        ' The filter argument narrows the list to the ACT row.
        clsRows = Rows(20, 2, 1502, "StatusCodes", "Code = 'ACT'")
        Assert.Equal("In force", CStr(clsRows.Single()("Description")))
        ' Only one row is left after the delete in the same save.
        Assert.Single(Rows(20, 1, 1502, "StatusCodes", ""))
    End Sub

    <Fact>
    Public Sub IvansAccountsAreKeyedByTheEntityTheRowNames()
        ' The call passes entity 0; the row's own second field (1503) is the entity it is filed
        ' under, and the reply is the new row's ID.
        Dim sID As String = CStr(Result(20, 3, 0, "IVANSSettings", "A~1503~0~ACC1503~USR~secret", ""))
        ' Update and delete rows carry the entity before the ID, unlike the employee rows above.
        Result(20, 3, 0, "IVANSSettings", "U~1503~" & sID & "~ACC1503~USR2~secret", "")
        ' Listed under entity 1503 even though the saves passed 0, so the entity comes from inside
        ' the row.
        Assert.Equal("USR2", CStr(Rows(20, 2, 1503, "IVANSSettings", "").Single()("UserID")))
        Result(20, 3, 0, "IVANSSettings", "D~1503~" & sID, "")
        Assert.Empty(Rows(20, 2, 1503, "IVANSSettings", ""))
    End Sub

    <Fact>
    Public Sub SettingsOfAnEmployeeAreKeptAndRead()
        ' Method 17 stores the employee's last-accessed values. As the assertion below maps them,
        ' the 2nd, 3rd, 5th and 7th arguments become client, policy, claim and individual; the
        ' empty 4th and 6th are not checked.
        Result(20, 17, 1504, "C1;C2", "P1", "", "L9", "", "I4")
        ' Method 16 reads the stored values back as a single row for the employee.
        Dim clsRow As Dictionary(Of String, Object) = Rows(20, 16, 1504).Single()
        Assert.Equal({"C1;C2", "P1", "L9", "I4"}, {CStr(clsRow("ClientAccessed")), CStr(clsRow("PolicyAccessed")), _
            CStr(clsRow("ClaimAccessed")), CStr(clsRow("IndividualAccessed"))})

        ' The role row is written straight to the database, so method 19 is tested on its read
        ' only.
        mclsServer.Execute("Agency", "INSERT INTO EmployeeRole (EntityID, EmployeeID, OrdinalPos) VALUES (1504, 1504, 3)")
        ' Method 19 is true only for the ordinal position that has a role row (3) and false for 4,
        ' which has none.
        Assert.True(CBool(Result(20, 19, 1504, 1504, 3)))
        Assert.False(CBool(Result(20, 19, 1504, 1504, 4)))

        ' With feature 1504 enabled, method 15 returns 1; for 1505, which has no row, it returns
        ' 0.
        mclsServer.Execute("Agency", "INSERT INTO SYSFeature (FeatureIndex, Enabled) VALUES (1504, 1)")
        Assert.Equal(1, CInt(Result(20, 15, 0, 1504)))
        Assert.Equal(0, CInt(Result(20, 15, 0, 1505)))
    End Sub

    <Fact>
    Public Sub CompanyGroupAndWritingCompanyAreMadeFromProfiles()
        mclsServer.Execute("Agency", "INSERT INTO Profile (ProfileClassID, Code, Name) VALUES (6, 'G1506', 'Group 1506')")
        mclsServer.Execute("Agency", "INSERT INTO Profile (ProfileClassID, Code, Name) VALUES (13, '15060', 'Writer 1506')")
        ' The profile IDs are looked up by their unique codes because the inserts above do not
        ' return them.
        Dim iGroupProfileID As Integer = CInt(mclsServer.Scalar("SELECT ProfileID FROM Profile WHERE Code = 'G1506'"))
        Dim iNAICProfileID As Integer = CInt(mclsServer.Scalar("SELECT ProfileID FROM Profile WHERE Code = '15060'"))

        ' Method 9 makes the company group from the group profile.
        Dim iGroupID As Integer = CInt(Result(20, 9, 1506, "G", iGroupProfileID, 1))
        ' A second call with the same profile returns the same ID, so no second group is made.
        Assert.Equal(iGroupID, CInt(Result(20, 9, 1506, "G", iGroupProfileID, 1)))
        ' Method 10 makes the writing company from the writer profile and the group's profile.
        Dim iCompanyID As Integer = CInt(Result(20, 10, 1506, "W", iNAICProfileID, iGroupProfileID, 1))

        Dim clsRow As Dictionary(Of String, Object) = Rows(20, 2, 1506, "WritingCompany", "").Single()
        ' The WritingCompany list ties the new company, its group and the group's profile together
        ' in one row.
        Assert.Equal({iCompanyID, iGroupID, iGroupProfileID}, {CInt(clsRow("CompanyNAICID")), CInt(clsRow("CompanyGroupID")), CInt(clsRow("Group_ProfileID"))})
        ' The company's name is taken from the writer profile.
        Assert.Equal("Writer 1506", CStr(clsRow("Name")))
    End Sub

    <Fact>
    Public Sub AgencySessionsAreListedAndDropped()
        ' A second session (employee 7) with its own station name, so it can be picked out of
        ' every listed session and dropped without ending session 1500.
        Dim iClientID As Integer = mclsServer.AddSession(1599, 7, "ADMINSESSIONS")
        ' Sent in the new session itself; the reply type is not checked, and the recordset is read
        ' from Params(2).
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, ServerFixture.Method(20, 13))
        Dim clsRows As List(Of Dictionary(Of String, Object)) = ServerFixture.Rows(CType(clsReply.Methods(0).Params(2).DeSerializeParamData(), ADODB.Recordset))
        ' Single with a predicate throws if no session, or more than one, has this station name.
        Dim sKey As String = CStr(clsRows.Single(Function(r) CStr(r("StationName")) = "ADMINSESSIONS")("SessionKey"))

        ' The drop is sent from session 1500, naming the other session by its key.
        Result(20, 14, sKey)
        ' Row returns Nothing when the query finds no row, so the session row is gone.
        Assert.Null(mclsServer.Row("PHXSYS", "SELECT * FROM SESSession WHERE SESSessionID = 1599"))
    End Sub

    <Fact>
    Public Sub VendorCodesOfTheTransformationProductsComeAsXml()
        ' Three rows: product P1 with vendor codes V1 and V2, and P3 with V9.
        Result(20, 3, 1507, "TransformStation", "A~0~P1~V1~|~A~0~P1~V2~|~A~0~P3~V9", "")
        ' Method 7 answers only the products asked for ("P1|P2"), in that order. Codes are joined
        ' by ";", P2 has no codes so its VDC is empty, and P3, which was not asked for, is left
        ' out.
        Assert.Equal("<Products><Product><ProductID>P1</ProductID><Product></Product><VDC>V1;V2</VDC></Product>" & _
            "<Product><ProductID>P2</ProductID><Product></Product><VDC></VDC></Product></Products>", _
            CStr(Result(20, 7, 1507, "P1|P2")))
    End Sub

    <Fact>
    Public Sub UnknownSectionIsRefusedWithItsProcedureName()
        ' The section name is built into a procedure name of the form sADM_<section>_GET, and the
        ' error text carries that name.
        Assert.Contains("sADM_Nothing_GET", ErrorOf(20, 2, 1508, "Nothing", ""))
    End Sub

    <Fact>
    Public Sub CompanyGroupFlagsAndContractsAreRead()
        ' Filed under entity 1560 but listed below with entity 0 and a filter on the code.
        Result(20, 3, 1560, "CompanyGroup", "A~0~PG1560~Progressive 1560", "")
        Dim iProfileID As Integer = CInt(Rows(20, 2, 0, "CompanyGroup", "Code = 'PG1560'").Single()("Group_ProfileID"))
        ' Method 5 gives 0 while the group's flags are clear.
        Assert.Equal(0, CInt(Result(20, 5, 0, iProfileID)))
        ' The flags are set straight in the database, between the two reads.
        mclsServer.Execute("Agency", "UPDATE CompanyGroup SET ProgressiveInd = 1, SystemGroupInd = 1 WHERE ProfileID = @ID", "@ID", iProfileID)
        ' After the update it gives -1, which is what CInt yields for True.
        Assert.Equal(-1, CInt(Result(20, 5, 0, iProfileID)))
        ' Method 12 returns the group's row, keyed by its profile ID.
        Assert.True(CBool(Rows(20, 12, iProfileID).Single()("SystemGroupInd")))

        ' Two contracts for entity 1560, inserted with K2 first, and one for entity 1561 under the
        ' same group.
        mclsServer.Execute("Agency", "INSERT INTO CompanyContract (EntityID, Group_ProfileID, ContractNo) VALUES (1560, @ID, 'K2'), (1560, @ID, 'K1'), (1561, @ID, 'K3')", "@ID", iProfileID)
        ' The named list, given the group's profile ID as its last argument, returns only 1560's
        ' contracts, sorted K1 then K2 whatever the insert order.
        Assert.Equal({"K1", "K2"}, Rows(20, 1, 1560, "sqlCompanyContractNoID", CStr(iProfileID)).Select(Function(r) CStr(r("Description"))).ToArray())
        ' This list has its own column name, ContractNo, and shows only entity 1561's contract.
        Assert.Equal({"K3"}, Rows(20, 1, 1561, "sqlCompanyContracts", "").Select(Function(r) CStr(r("ContractNo"))).ToArray())
    End Sub

    <Fact>
    Public Sub UsersOfAnEntityAreGivenForSyncWithTheirProfilesAndCrmCount()
        Result(20, 3, 1562, "Employee", "A~0~sync1562~Sam~Ode~so@agency~0~0~0", "")
        Dim clsEmployee As Dictionary(Of String, Object) = Rows(20, 2, 1562, "Employee", "").Single()
        ' Method 6 gives the entity's users as XML; the employee ID is read from the list because
        ' it is assigned on save.
        Assert.Equal("<SyncUsers><User><EmployeeID>" & CStr(clsEmployee("EmployeeID")) & "</EmployeeID><UserName>sync1562</UserName>" & _
            "<FullName>Sam Ode</FullName><Email>so@agency</Email></User></SyncUsers>", Result(20, 6, 1562))
        ' Method 8 with True reads the last argument as an employee ID; with False, as a profile
        ' ID; both lead to the same profile.
        Assert.Equal(CInt(clsEmployee("ProfileID")), Result(20, 8, 0, True, CInt(clsEmployee("EmployeeID"))))
        Assert.Equal(CInt(clsEmployee("ProfileID")), Result(20, 8, 0, False, CInt(clsEmployee("ProfileID"))))
        ' An employee ID with no row gives 0.
        Assert.Equal(0, Result(20, 8, 0, True, 29999))

        ' More CRM users than the agency holds.
        Assert.True(CBool(Result(20, 18)))
        ' Marking one more employee as a CRM user turns method 18 from true to false.
        mclsServer.Execute("Agency", "UPDATE Employee SET CRMUserInd = 1 WHERE UserName = 'sync1562'")
        ' The Finally clears the flag even if the assertion fails, so later tests see the same
        ' user count.
        Try
            Assert.False(CBool(Result(20, 18)))
        Finally
            mclsServer.Execute("Agency", "UPDATE Employee SET CRMUserInd = 0 WHERE UserName = 'sync1562'")
        End Try
    End Sub

    <Fact>
    Public Sub ValidationFindsTheRowsThatAlreadyHoldAValue()
        ' Two codes saved in one call for entity 1563.
        Result(20, 3, 1563, "CauseOfLoss", "A~0~HAIL~Hail~|~A~0~FIRE~Fire", "")
        ' Method 4 returns the rows that already hold the filtered value.
        Assert.Equal("Hail", CStr(Rows(20, 4, 1563, "CauseOfLoss", "Code = 'HAIL'").Single()("Description")))
        ' A code nobody holds gives no rows.
        Assert.Empty(Rows(20, 4, 1563, "CauseOfLoss", "Code = 'WIND'"))
    End Sub

    <Fact>
    Public Sub LogoThatIsNoImageFileIsRefused()
        ' Makes sure the enterprise has a home folder before the logo is looked up.
        AgencyHome()
        ' No such file exists, and the error text names it.
        Assert.Contains("File 'none1564.png' does not appear to be a valid image file", ErrorOf(20, 3, 1564, "EntityAgencyLogo", "none1564.png", ""))
    End Sub

#End Region

#Region " CSystem (38): system information "

    <Fact>
    Public Sub EntityUserAndLookupInformationAreRead()
        ' The entity is saved under entity 0 and found by its code in the view, because the save's
        ' reply is not used.
        Result(20, 3, 0, "Entity", "A~0~E1510~Entity 1510", "")
        Dim iEntityID As Integer = CInt(mclsServer.Scalar("SELECT EntityID FROM vADM_Entity WHERE Code = 'E1510'"))
        ' Branch and employee are then filed under the new entity.
        Result(20, 3, iEntityID, "Branch", "A~0~B1~Main branch", "")
        Dim iBranchID As Integer = CInt(Rows(20, 2, iEntityID, "Branch", "").Single()("BranchID"))
        ' The sixth field (email) is left empty, and the seventh carries the branch ID that ties
        ' the employee to it.
        Result(20, 3, iEntityID, "Employee", "A~0~user1510~Ann~Lee~~" & iBranchID & "~0~0", "")

        ' Method 38,3 reads the entity by its ID.
        Assert.Equal("Entity 1510", CStr(Rows(38, 3, iEntityID).Single()("Name")))
        ' Method 38,2 finds the user by user name and joins in the entity and branch names.
        Dim clsUser As Dictionary(Of String, Object) = Rows(38, 2, "user1510").Single()
        Assert.Equal({"Ann Lee", "Entity 1510", "Main branch"}, {CStr(clsUser("FullName")), CStr(clsUser("EntityName")), CStr(clsUser("BranchName"))})
        ' Lookups by table name: Branches gives the branch as its Description.
        Assert.Equal("Main branch", CStr(Rows(38, 1, iEntityID, "Branches").Single()("Description")))
        ' The States table already holds VT, since this test adds no states.
        Assert.Equal("Vermont", CStr(Rows(38, 1, iEntityID, "States").Single(Function(r) CStr(r("StateCode")) = "VT")("StateName")))
    End Sub

    <Fact>
    Public Sub AcordFormsOfAGroupAreListedForAStateAndFilledFromAPolicy()
        ' The fifth field is the form's state; empty, as here, puts the form in every state's
        ' list. The reply is the new form's ID.
        Dim sFormA As String = CStr(Result(20, 3, 0, "Forms", "A~0~ACORD 25~Certificate~~acord25.tpl", ""))
        Dim sFormB As String = CStr(Result(20, 3, 0, "Forms", "A~0~ACORD 80~Homeowner~TX~acord80.tpl", ""))
        ' A form for OK that is left out of the group.
        Result(20, 3, 0, "Forms", "A~0~ACORD 90~Homeowner~OK~acord90.tpl", "")
        ' The group's forms go in the last argument as IDs joined by "~".
        Result(20, 3, 0, "FormGroup", "A~0~Group 1511", sFormA & "~" & sFormB)
        ' TX gets the form with no state and the TX form.
        Assert.Equal({"ACORD 25", "ACORD 80"}, Rows(38, 4, "TX", "Group 1511").Select(Function(r) CStr(r("FormName"))).ToArray())
        ' OK gets only the form with no state, because its own form is not in the group.
        Assert.Equal({"ACORD 25"}, Rows(38, 4, "OK", "Group 1511").Select(Function(r) CStr(r("FormName"))).ToArray())

        mclsServer.Execute("Agency", "INSERT INTO Profile (ProfileClassID, Name) VALUES (1, 'Client 1511')")
        ' The policy is tied to the client profile by selecting its ID by name.
        mclsServer.Execute("Agency", "INSERT INTO Policy (Client_ProfileID, PolicyNo) SELECT ProfileID, 'POL1511' FROM Profile WHERE Name = 'Client 1511'")
        Dim iPolicyID As Integer = CInt(mclsServer.Scalar("SELECT PolicyID FROM Policy WHERE PolicyNo = 'POL1511'"))
        ' Method 38,5 fills the template from the policy; the returned text holds the policy
        ' number and the insured's name as elements.
        Dim sInfo As String = CStr(Result(38, 5, iPolicyID, True, "acord25.tpl", False, 0, 0, "", "", 0))
        Assert.Contains("<PolicyNo>POL1511</PolicyNo>", sInfo)
        Assert.Contains("<Insured>Client 1511</Insured>", sInfo)
    End Sub

    <Fact>
    Public Sub LookupOfATableWithoutAListIsRefused()
        ' The error names the procedure built from the table name.
        Assert.Contains("sSYS_LookupTables_Nothing", ErrorOf(38, 1, 1, "Nothing"))
    End Sub

#End Region

#Region " CCacheDB (10): the client cache database "

    <Fact>
    Public Sub CachedItemsAreDefinedServedAndStamped()
        ' Two cache items in database C1512. Their sources take @EntityID and @EmployeeID, and the
        ' old timestamp lets the stamp below be seen.
        mclsServer.Execute("Agency", "INSERT INTO SYSCacheDBItem (DBName, ItemName, DataType, Source, LastUpdateTS) VALUES " & _
            "('C1512', 'States', 3, 'EXEC sSYS_LookupTables @EntityID, ''States''', '2001-01-01'), " & _
            "('C1512', 'Me', 3, 'EXEC sADM_LastAccessed_GET @EmployeeID', '2001-01-01')")
        ' Gives the "Me" item's procedure a row to return for employee 1512.
        mclsServer.Execute("Agency", "INSERT INTO EmployeeLastAccessed (EmployeeID, ClientAccessed) VALUES (1512, 'C7')")

        ' Method 10,4 lists one database's items sorted by name, so "Me" comes before "States".
        Assert.Equal({"Me", "States"}, Rows(10, 4, "C1512").Select(Function(r) CStr(r("ItemName"))).ToArray())
        ' Method 10,3 lists the items of every database, so C1512's item is among them.
        Assert.Contains(Rows(10, 3), Function(r) CStr(r("DBName")) = "C1512" AndAlso CStr(r("ItemName")) = "States")
        ' Method 10,1 serves "DB:Item". The first number reaches the item's @EntityID source here
        ' (1512), the second its @EmployeeID source in the next call (1512).
        Assert.Equal("Vermont", CStr(Rows(10, 1, 1512, 1, "C1512:States", "Agency").Single(Function(r) CStr(r("StateCode")) = "VT")("StateName")))
        ' "AGENCY" in capitals is accepted like "Agency" above.
        Assert.Equal("C7", CStr(Rows(10, 1, 1, 1512, "C1512:Me", "AGENCY").Single()("ClientAccessed")))

        ' Method 10,2 stamps the item and returns 1.
        Assert.Equal(1, CInt(Result(10, 2, "C1512:Me")))
        ' The stamp replaces the old timestamp set above.
        Assert.True(CDate(mclsServer.Scalar("SELECT LastUpdateTS FROM SYSCacheDBItem WHERE ItemName = 'Me'")).Year > 2001)
    End Sub

    <Theory>
    <InlineData("C1513:States", "Other", "CacheDB Call Routing Error: Expected Agency 'Other', got 'Agency'")>
    <InlineData("C1513:None", "Agency", "Not implemented MethodRef: 10001")>
    <InlineData("States", "Agency", "Method Failure: (Fetching CacheDB : States) CCacheDB: ")>
    Public Sub CacheItemOfAnotherAgencyOrUnknownIsRefused(ByVal sItem As String, ByVal sAgency As String, ByVal sError As String)
        ' Cases: an agency name other than the server's own, an item not defined, and a name
        ' without the "DB:" prefix.
        Assert.Contains(sError, ErrorOf(10, 1, 1513, 1, sItem, sAgency))
    End Sub

#End Region

#Region " CDBTableUpdates (25) and CClaim (35): table updates and claims "

    ''' <summary>A recordset of the named fields (Integer values as adInteger, others as adVarChar) with one row each.</summary>
    Private Shared Function Table(ByVal saFields() As String, ByVal ParamArray oaRows()() As Object) As ADODB.Recordset
        ' Builds a disconnected recordset like the ones the client sends.
        Dim rs As New ADODB.Recordset
        For i As Integer = 0 To saFields.Length - 1
            ' Field types come from the first row only, so every row must give the same types in
            ' the same order; with no rows, oaRows(0) throws.
            If TypeOf oaRows(0)(i) Is Integer Then
                rs.Fields.Append(saFields(i), ADODB.DataTypeEnum.adInteger, 4, ADODB.FieldAttributeEnum.adFldIsNullable, Reflection.Missing.Value)
            Else
                rs.Fields.Append(saFields(i), ADODB.DataTypeEnum.adVarChar, 255, ADODB.FieldAttributeEnum.adFldIsNullable, Reflection.Missing.Value)
            End If
        Next
        ' Opened with no source or connection and with batch-optimistic locking, so rows can be
        ' added in memory.
        rs.Open(Reflection.Missing.Value, Reflection.Missing.Value, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockBatchOptimistic, -1)
        For Each oaRow As Object() In oaRows
            ' Each row is added with the field names and its values in matching order.
            rs.AddNew(saFields, oaRow)
        Next
        ' Moved back to the first row so a reader starts at the top.
        rs.MoveFirst()
        Return rs
    End Function

    ''' <summary>The bag of one table's update: name, key, foreign key, hard delete, its rows and its children.</summary>
    Private Shared Function TableUpdate(ByVal sName As String, ByVal sPK As String, ByVal sFK As String, ByVal rs As ADODB.Recordset, ByVal ParamArray clsaChildren() As CRPCBag) As CRPCBag
        ' Packed in the order the table-update method reads it.
        Dim clsBag As New CRPCBag
        clsBag.AddString(sName)
        clsBag.AddString(sPK)
        clsBag.AddString(sFK)
        ' The hard-delete flag is always True in these tests.
        clsBag.AddBoolean(True)
        clsBag.AddRecordSet(rs)
        ' Children go as a bag holding their count followed by each child bag; for example, one
        ' child becomes Bag(1, child).
        clsBag.AddPropertyBag(Bag(New Object() {clsaChildren.Length}.Concat(clsaChildren).ToArray()))
        Return clsBag
    End Function

    <Fact>
    Public Sub ClaimWithItsTrackingRowIsAddedThenChangedWithComments()
        ' A new claim (key -1, insert flag 1) and its tracking row, whose foreign key -1 names the new claim.
        Dim clsClaim As CRPCBag = TableUpdate("PolClaim", "PolClaimID", "", _
            Table({"PolClaimID", "PolTrackingID", "ClaimCode", "LossDesc", "COMMENTS", "SIS_MODFLAG"}, New Object() {-1, 1520, "CL1520", "Hail", "First notice", 1}), _
            TableUpdate("PolClaimTracking", "PolClaimTrackingID", "PolClaimID", _
                Table({"PolClaimTrackingID", "PolClaimID", "SIS_MODFLAG"}, New Object() {-1, -1, 1})))
        ' Without a transaction: the stand-in locks its whole database file in one, and the comment is filed on
        ' another connection.
        Dim clsReply As CRPCBag = ServerFixture.Bag(Send(25, 1, Bag(1, clsClaim, False)).Methods(0).Params(2))

        ' The join proves that the tracking row got the claim's new ID in place of -1.
        Dim clsRow As Dictionary(Of String, Object) = mclsServer.Row("Agency", "SELECT C.PolClaimID, T.PolClaimTrackingID FROM PolClaim C " & _
            "INNER JOIN PolClaimTracking T ON T.PolClaimID = C.PolClaimID WHERE C.ClaimCode = 'CL1520'")
        Dim iClaimID As Integer = CInt(clsRow("PolClaimID"))
        ' The COMMENTS field is filed in the Comment table under item type 'L' and the claim's ID.
        Assert.Equal("First notice", mclsServer.Scalar("SELECT Comments FROM Comment WHERE ItemType = 'L' AND ItemID = @ID", "@ID", iClaimID))

        ' The reply names the new keys: PolClaim -1 became the claim's ID.
        Assert.Equal(1, clsReply.GetLong())
        ' The reply mirrors the request: a count, then one bag for each table.
        clsReply = clsReply.GetPropertyBag()
        Assert.Equal({"PolClaim", "PolClaimID"}, {clsReply.GetString(), clsReply.GetString()})
        ' The foreign key, the boolean and the bag that follows are read only to move past them.
        clsReply.GetString() : clsReply.GetBoolean() : clsReply.GetPropertyBag()
        ' The key map: a count, then bags pairing each temporary key with the real one.
        Dim clsKeys As CRPCBag = clsReply.GetPropertyBag()
        Assert.Equal(1, clsKeys.GetLong())
        clsKeys = clsKeys.GetPropertyBag()
        ' The pair maps -1 to the new claim ID; the child's keys are not checked.
        Assert.Equal({-1, iClaimID}, {clsKeys.GetLong(), clsKeys.GetLong()})

        ' Changed (flag 0) with another comment.
        clsClaim = TableUpdate("PolClaim", "PolClaimID", "", Table({"PolClaimID", "LossDesc", "COMMENTS", "SIS_MODFLAG"}, New Object() {iClaimID, "Hail and wind", "Adjuster called", 0}))
        Send(25, 1, Bag(1, clsClaim, False))
        Assert.Equal("Hail and wind", mclsServer.Scalar("SELECT LossDesc FROM PolClaim WHERE PolClaimID = @ID", "@ID", iClaimID))
        ' The comment query now gives the second comment.
        Assert.Equal("Adjuster called", mclsServer.Scalar("SELECT Comments FROM Comment WHERE ItemType = 'L' AND ItemID = @ID", "@ID", iClaimID))
    End Sub

    <Fact>
    Public Sub UpdateOfAMissingRowFailsTheWholeTransaction()
        Dim clsClaim As CRPCBag = TableUpdate("PolClaim", "PolClaimID", "", _
            Table({"PolClaimID", "PolTrackingID", "ClaimCode", "SIS_MODFLAG"}, New Object() {-1, 1521, "CL1521", 1}, New Object() {-99, 1521, "CL1521B", 0}))
        ' True asks for one transaction over the whole save.
        Dim clsReply As ServerFixture.CReply = Send(25, 1, Bag(1, clsClaim, True))
        Assert.Equal(200, clsReply.MessageType)
        Assert.Contains("Update failed on PK=-99", ServerFixture.ErrorText(clsReply.Methods(0).Params(1)))
        ' The insert was rolled back along with the failed update, so no claim has the code;
        ' Scalar gives Nothing.
        Assert.Null(mclsServer.Scalar("SELECT PolClaimID FROM PolClaim WHERE ClaimCode = 'CL1521'"))
    End Sub

    <Fact>
    Public Sub ChildRowIsSavedOnceWhenItsParentTableDeletesTwoRows()
        ' Three claims are inserted straight into the database, and their IDs are kept in order.
        Dim iaClaims() As Integer = {"CL1522A", "CL1522B", "CL1522C"}.Select(Function(s) _
            mclsServer.NewID("INSERT INTO PolClaim (PolTrackingID, ClaimCode) VALUES (1522, @Code)", "@Code", s)).ToArray()
        ' Two claims deleted (flag 2), and a tracking row added (flag 1) for the third.
        Dim clsClaim As CRPCBag = TableUpdate("PolClaim", "PolClaimID", "", _
            Table({"PolClaimID", "ClaimCode", "SIS_MODFLAG"}, New Object() {iaClaims(0), "CL1522A", 2}, New Object() {iaClaims(1), "CL1522B", 2}), _
            TableUpdate("PolClaimTracking", "PolClaimTrackingID", "PolClaimID", _
                Table({"PolClaimTrackingID", "PolClaimID", "SIS_MODFLAG"}, New Object() {-1, iaClaims(2), 1})))
        ' Result asserts a reply of type 100, so the save must succeed as a whole.
        Result(25, 1, Bag(1, clsClaim, True))

        ' The child insert ran once, not once per deleted parent row.
        Assert.Equal(1, CInt(mclsServer.Scalar("SELECT COUNT(*) FROM PolClaimTracking WHERE PolClaimID = @ID", "@ID", iaClaims(2))))
        ' Both parent rows flagged 2 are gone.
        Assert.Equal(0, CInt(mclsServer.Scalar("SELECT COUNT(*) FROM PolClaim WHERE ClaimCode IN ('CL1522A', 'CL1522B')")))
    End Sub

#End Region

#Region " CWebLinkSetup (33) and CWebLink (28): web links "

    ''' <summary>A web-link function as CWebLinkFunction.RPCData packs it (new, with the given key, description, transaction type and line-ending flag).</summary>
    Private Shared Function WebLinkFunction(ByVal iID As Integer, ByVal sKey As String, ByVal sDescription As String, ByVal sTransactionType As String, Optional ByVal bCRLFFormat As Boolean = False) As CRPCBag
        ' Field order must match the layout the server reads; the readers below skip the same
        ' first six values (long, string, byte, boolean, byte, string) before the key.
        Dim clsBag As New CRPCBag
        clsBag.AddLong(iID) : clsBag.AddString("") : clsBag.AddByte(0) : clsBag.AddBoolean(False) : clsBag.AddByte(0) : clsBag.AddString("")
        clsBag.AddString(sKey) : clsBag.AddString(sDescription) : clsBag.AddString("") : clsBag.AddBoolean(True)
        ' The transaction type, then a URL template that names {PolicyNo}.
        clsBag.AddString(sTransactionType) : clsBag.AddString("policy={PolicyNo}") : clsBag.AddString("") : clsBag.AddBoolean(False)
        For i As Integer = 1 To 7 : clsBag.AddString("") : Next
        clsBag.AddByte(1) : clsBag.AddString("") : clsBag.AddString("") : clsBag.AddString("") : clsBag.AddByte(0)
        clsBag.AddString("") : clsBag.AddInteger(0) : clsBag.AddString("") : clsBag.AddString("") : clsBag.AddLong(0) : clsBag.AddString("")
        clsBag.AddLong(0) : clsBag.AddString("") : clsBag.AddString("") : clsBag.AddDate(Date.Today) : clsBag.AddDate(Date.Today)
        ' Status "new" and then the line-ending flag close the bag.
        clsBag.AddLong(enumFunctionStatusNew) : clsBag.AddBoolean(bCRLFFormat)
        Return clsBag
    End Function

    ''' <summary>
    ''' Status value that WebLinkFunction puts near the end of the bag.
    ''' </summary>
    Private Const enumFunctionStatusNew As Integer = 2

    <Fact>
    Public Sub WebLinkSetupIsSavedWithItsFunctionAndReadBack()
        Result(20, 3, 0, "CompanyGroup", "A~0~WL1530~Web group 1530", "")
        Dim clsGroup As Dictionary(Of String, Object) = Rows(20, 2, 0, "CompanyGroup", "Code = 'WL1530'").Single()
        ' The group's ID is needed for both the save and the read below.
        Dim iGroupID As Integer = CInt(clsGroup("CompanyGroupID"))

        ' The company's link: ID 0 (new), group, URL, settings and entity 1530, then a functions
        ' bag with a count of 1 and one function whose line-ending flag is set.
        Dim clsCompany As CRPCBag = Bag(0, iGroupID, "https://carrier.example/agents", 1, True, 0, "pw", True, 0, 1530, _
            Bag(1, WebLinkFunction(0, "QUOTE", "Quote", "RQ", True)))
        ' Method 33,2 saves; the first bag of the reply holds the saved link with its new ID
        ' first.
        Dim clsSaved As CRPCBag = ServerFixture.Bag(Send(33, 2, Bag(clsCompany)).Methods(0).Params(2)).GetPropertyBag()
        Dim iWebLinkID As Integer = clsSaved.GetLong()
        Assert.True(iWebLinkID > 0)
        ' The function's line-ending flag is stored on its row.
        Assert.True(CBool(mclsServer.Scalar("SELECT CRLFFormatInd FROM CompanyWebLinkFn WHERE CompanyWebLinkID = @ID", "@ID", iWebLinkID)))
        ' The group's configuration counts its one function.
        Assert.Equal(1, CInt(mclsServer.Scalar("SELECT Functions FROM WebLinkSysConfiguration WHERE Group_ProfileID = @ID", "@ID", clsGroup("Group_ProfileID"))))

        ' Method 33,1 reads the link back by group and entity.
        Dim clsRead As CRPCBag = ServerFixture.Bag(Send(33, 1, Bag(iGroupID, 1530)).Methods(0).Params(2)).GetPropertyBag()
        Assert.Equal({iWebLinkID, iGroupID}, {clsRead.GetLong(), clsRead.GetLong()})
        Assert.Equal("https://carrier.example/agents", clsRead.GetString())
        Assert.Equal(1, clsRead.GetLong())
        Assert.True(clsRead.GetBoolean())
        ' Three values are skipped to reach the ninth.
        clsRead.GetLong() : clsRead.GetString() : clsRead.GetBoolean()
        ' Where the save sent 0, the read gives the group's profile ID.
        Assert.Equal(CInt(clsGroup("Group_ProfileID")), clsRead.GetLong())
        ' Skips the next long so the functions bag is read next.
        clsRead.GetLong()
        Dim clsFunctions As CRPCBag = clsRead.GetPropertyBag()
        Assert.Equal(1, clsFunctions.GetLong())
        Dim clsFunction As CRPCBag = clsFunctions.GetPropertyBag()
        ' The function was given a real ID on save.
        Assert.True(clsFunction.GetLong() > 0)
        ' The same six values WebLinkFunction packs before the key.
        clsFunction.GetString() : clsFunction.GetByte() : clsFunction.GetBoolean() : clsFunction.GetByte() : clsFunction.GetString()
        Assert.Equal({"QUOTE", "Quote"}, {clsFunction.GetString(), clsFunction.GetString()})
    End Sub

    <Fact>
    Public Sub WebLinkOfAPolicyIsOfferedLaunchedAndLogged()
        mclsServer.Execute("Agency", "INSERT INTO Profile (ProfileClassID, Code, Name) VALUES (6, 'WL1531', 'Web group 1531')")
        ' The group and its link are made with SQL, with no save method, so only the link-reading
        ' methods are tested here.
        mclsServer.Execute("Agency", "INSERT INTO CompanyGroup (ProfileID, CSETName) SELECT ProfileID, Code FROM Profile WHERE Code = 'WL1531'")
        Dim clsGroup As Dictionary(Of String, Object) = mclsServer.Row("Agency", "SELECT CompanyGroupID, ProfileID FROM CompanyGroup WHERE CSETName = 'WL1531'")
        mclsServer.Execute("Agency", "INSERT INTO CompanyNAIC (CompanyGroupID, NAICCode) VALUES (@G, '15310')", "@G", clsGroup("CompanyGroupID"))
        Dim iNAICID As Integer = CInt(mclsServer.Scalar("SELECT CompanyNAICID FROM CompanyNAIC WHERE NAICCode = '15310'"))
        ' Two policies of the same company, for entities 1531 and 1532; only 1531 gets a link
        ' below.
        mclsServer.Execute("Agency", "INSERT INTO Policy (Client_ProfileID, EntityID, CompanyNAICID, PolicyNo) VALUES (0, 1531, @N, 'WL1531A'), (0, 1532, @N, 'WL1531B')", "@N", iNAICID)
        Dim iPolicyID As Integer = CInt(mclsServer.Scalar("SELECT PolicyID FROM Policy WHERE PolicyNo = 'WL1531A'"))
        Dim iOtherPolicyID As Integer = CInt(mclsServer.Scalar("SELECT PolicyID FROM Policy WHERE PolicyNo = 'WL1531B'"))
        mclsServer.Execute("Agency", "INSERT INTO CompanyWebLink (CompanyGroupID, EntityID, URL, Active) VALUES (@G, 1531, 'https://carrier.example/1531', 1)", "@G", clsGroup("CompanyGroupID"))
        mclsServer.Execute("Agency", "INSERT INTO CompanyWebLinkFn (CompanyWebLinkID, FunctionKey, FunctionDesc, TransactionType) " & _
            "SELECT CompanyWebLinkID, 'INQ', 'Inquiry', 'IQ' FROM CompanyWebLink WHERE URL = 'https://carrier.example/1531'")

        ' Method 28,2 is true only for the policy whose entity has an active link.
        Assert.True(ServerFixture.Bag(Send(28, 2, Bag(iPolicyID)).Methods(0).Params(2)).GetBoolean())
        Assert.False(ServerFixture.Bag(Send(28, 2, Bag(iOtherPolicyID)).Methods(0).Params(2)).GetBoolean())
        ' Method 28,1 is true for the company's NAIC ID with a transaction type that one of the
        ' functions holds.
        Assert.True(ServerFixture.Bag(Send(28, 1, Bag(iNAICID, "IQ")).Methods(0).Params(2)).GetBoolean())
        ' Method 28,8 gives the link's URL for the policy.
        Assert.Equal("https://carrier.example/1531", ServerFixture.Bag(Send(28, 8, Bag(iPolicyID)).Methods(0).Params(2)).GetString())

        ' Method 28,5 lists the functions for the policy: a count, then a bag for each.
        Dim clsList As CRPCBag = ServerFixture.Bag(Send(28, 5, Bag(iPolicyID)).Methods(0).Params(2)).GetPropertyBag()
        Assert.Equal(1, clsList.GetLong())
        Dim clsFunction As CRPCBag = clsList.GetPropertyBag()
        Dim iFunctionID As Integer = clsFunction.GetLong()
        ' Skips string, byte, boolean, byte, string; the sixth read (a string) takes the key
        ' "INQ", so the next string is the description.
        For i As Integer = 1 To 6 : If i = 2 OrElse i = 4 Then clsFunction.GetByte() Else If i = 3 Then clsFunction.GetBoolean() Else clsFunction.GetString()
        Next
        Assert.Equal("Inquiry", clsFunction.GetString())

        ' The employee's login on the group's site: saved, then read for the policy.
        Dim clsUser As New CRPCBag
        ' The login bag: new ID 0, the group's profile ID, the entity as an integer, then user
        ' name, password and a last empty string.
        clsUser.AddLong(0) : clsUser.AddLong(CInt(clsGroup("ProfileID"))) : clsUser.AddInteger(1531) : clsUser.AddString("agent1531")
        clsUser.AddString("pw") : clsUser.AddString("")
        ' Method 28,9 saves the login.
        Assert.True(ServerFixture.Bag(Send(28, 9, Bag(clsUser)).Methods(0).Params(2)).GetBoolean())
        Dim clsRequest As New CRPCBag
        ' The entity goes as an integer and the policy as a long; the types must match what the
        ' server reads.
        clsRequest.AddInteger(1531) : clsRequest.AddLong(iPolicyID)
        Dim clsRead As CRPCBag = ServerFixture.Bag(Send(28, 7, clsRequest).Methods(0).Params(2)).GetPropertyBag()
        ' Skips two longs and the integer to reach the user name.
        clsRead.GetLong() : clsRead.GetLong() : clsRead.GetInteger()
        Assert.Equal("agent1531", clsRead.GetString())

        ' Method 28,10 logs a launch of the function for the policy, with True for success.
        Assert.True(ServerFixture.Bag(Send(28, 10, Bag(iPolicyID, WebLinkFunction(iFunctionID, "INQ", "Inquiry", "IQ"), True)).Methods(0).Params(2)).GetBoolean())
        ' The log row keeps the function's description and the success flag.
        Assert.Equal("Inquiry", mclsServer.Scalar("SELECT Description FROM WebLinkLog WHERE PolicyID = @ID AND Success = 1", "@ID", iPolicyID))
    End Sub

#End Region

#Region " CTransformationStation (36) "

    <Fact>
    Public Sub TransformationStationKeepsTheVendorIDAndLogsItsRequests()
        ' Method 36,4 stores the vendor ID.
        Assert.True(ServerFixture.Bag(Send(36, 4, Bag("VENDOR1535")).Methods(0).Params(2)).GetBoolean())
        ' Method 36,3 reads it back; the 0 it is given is not checked.
        Assert.Equal("VENDOR1535", ServerFixture.Bag(Send(36, 3, Bag(0)).Methods(0).Params(2)).GetString())

        ' Method 36,1 logs a request for policy 1535 with a description and False for success.
        Assert.True(ServerFixture.Bag(Send(36, 1, Bag(1535, "Quote request", False)).Methods(0).Params(2)).GetBoolean())
        Dim clsRow As Dictionary(Of String, Object) = mclsServer.Row("Agency", "SELECT * FROM TSLog WHERE PolicyID = 1535")
        ' The log keeps success False and employee 1, the employee of the tests' session.
        Assert.Equal({"Quote request", "False", "1"}, {CStr(clsRow("Description")), CStr(CBool(clsRow("Success"))), CStr(clsRow("EmployeeID"))})
    End Sub

#End Region

#Region " CProcessStatus (15) and CAutomaticImporter (23): requests of the Process Manager "

    ''' <summary>Queues a request in PHXSYS as 003's CProcessManager does, without releasing the queue, so the service leaves it waiting.</summary>
    Private Function Queue(ByVal clsRequest As ObvaNex.CRequest, ByVal sResults As String) As Integer
        ' The manager works on the fixture's PHXSYS database and root folder.
        Dim clsManager As New ObvaNex.CProcessManager(New CDatabase("sa", "test", mclsServer.DBServer, "PHXSYS"), mclsServer.Root)
        ' The results text is set before the request is added, so the status methods can hand it
        ' back.
        clsRequest.Results.AddString(sResults)
        ' Returns the new request's ID; tests pass it as text or as a number.
        Return clsManager.AddRequest(clsRequest, True, True)
    End Function

    ''' <summary>A method whose state (its first param) is the text given.</summary>
    Private Function SendWithState(ByVal sState As String, ByVal iObjType As Integer, ByVal iMethod As Integer, ByVal ParamArray oaValues() As Object) As ServerFixture.CReply
        ' The method is built as usual, and then its first param is overwritten.
        Dim clsMethod As CPhxMethod = ServerFixture.Method(iObjType, iMethod, oaValues)
        ' Params(1) carries the state text, the request ID in these tests.
        clsMethod.Params(1).SerializeStringParam(sState)
        ' Sent in the tests' session, like Send.
        Return mclsServer.Send(ClientID(), False, clsMethod)
    End Function

    <Fact>
    Public Sub ProcessStatusReportsAbortsRequeuesAndGivesResults()
        ' Queued with a results text and left waiting.
        Dim sID As String = CStr(Queue(ObvaNex.CRequestBuilder.CreateDesktopPMRequest(1, 1, 1540, "SELECT 1540"), "1540 done"))

        ' Method 15,1 replies "code,text"; a waiting request gives code 0 with no text.
        Assert.Equal("0,", Result(15, 1, sID))
        ' Method 15,3 aborts it and returns "1".
        Assert.Equal("1", Result(15, 3, sID))
        ' After the abort, the code is 4 and the text explains it.
        Assert.Equal("4,Request was aborted before it was started", Result(15, 1, sID))
        ' Method 15,2 gives back the results text stored with the request.
        Assert.Equal("1540 done", ServerFixture.Bag(Send(15, 2, sID).Methods(0).Params(2)).GetString())
        ' Method 15,4 requeues it and returns "1".
        Assert.Equal("1", Result(15, 4, sID))
        ' Requeued, the code is 0 again, but the abort text stays.
        Assert.Equal("0,Request was aborted before it was started", Result(15, 1, sID))
        ' A second requeue returns "0".
        Assert.Equal("0", Result(15, 4, sID))
    End Sub

    <Fact>
    Public Sub ProcessStatusOfANonNumericRequestIsNone()
        ' A request ID that is not a number gives code -1.
        Assert.Equal("-1,", Result(15, 1, "x"))
        ' Aborting such an ID returns "0".
        Assert.Equal("0", Result(15, 3, "x"))
        ' Its results bag is empty.
        Assert.Equal(0, ServerFixture.Bag(Send(15, 2, "x").Methods(0).Params(2)).DataLength)
    End Sub

    <Fact>
    Public Sub PendingDownloadIsReportedListedCancelledAndBlocksAnother()
        ' A download request queued with two file names as its results.
        Dim iID As Integer = Queue(ObvaNex.CRequestBuilder.CreateDownloadRequest(1, 0, 1541), "A1541.al3;B1541.al3")
        Try
            ' While it is pending, method 23,2 refuses another download.
            Assert.Contains("A download is already pending", ErrorOf(23, 2, 1541))
            ' Method 23,3 reports the request's status first in its bag.
            Dim clsStatus As CRPCBag = ServerFixture.Bag(Send(23, 3, Bag(iID)).Methods(0).Params(2))
            Assert.Equal(CInt(ObvaNex.enumRequestStatus.Waiting), clsStatus.GetLong())
            ' Method 23,4 takes the request ID as its state and returns the stored results.
            Assert.Equal("A1541.al3;B1541.al3", SendWithState(CStr(iID), 23, 4).Methods(0).Params(2).DeSerializeParamData())
        Finally
            ' Cancelled in Finally, so a failed assertion still leaves no pending download to
            ' block other tests; method 23,5 returns 1.
            Assert.Equal(1, SendWithState(CStr(iID), 23, 5).Methods(0).Params(2).DeSerializeParamData())
        End Try
        ' Once cancelled, the request's status is Aborted.
        Assert.Equal(CInt(ObvaNex.enumRequestStatus.Aborted), ServerFixture.Bag(Send(23, 3, Bag(iID)).Methods(0).Params(2)).GetLong())
    End Sub

    <Fact>
    Public Sub UploadedFileIsMovedIntoTheWorkingFolderUnderATimeStamp()
        Dim sHome As String = AgencyHome()
        ' The upload sits in a folder under the agency's home folder.
        Directory.CreateDirectory(Path.Combine(sHome, "Upload1542"))
        File.WriteAllText(Path.Combine(sHome, "Upload1542", "policy.al3"), "1MHG upload")

        ' Method 23,1 takes the path relative to the home folder and returns -1.
        Assert.Equal(-1, Result(23, 1, "Upload1542\policy.al3"))
        ' The file moves into a Working subfolder, under a name that ends in "_policy.al3" after a
        ' time-stamp prefix.
        Assert.Equal("1MHG upload", File.ReadAllText(Directory.GetFiles(Path.Combine(sHome, "Upload1542", "Working"), "*_policy.al3").Single()))
        ' Moved, not copied: the original is gone.
        Assert.False(File.Exists(Path.Combine(sHome, "Upload1542", "policy.al3")))
    End Sub

#End Region

#Region " Downloads: AL3 and message files over FTP, IVANS through the Transfer Manager "

    ''' <summary>Receives the download's status texts.</summary>
    Private Class CStatusNotify
        Implements ITaskStatusNotify
        ''' <summary>
        ''' Collects every status text the download reports.
        ''' </summary>
        Public ReadOnly Texts As New List(Of String)
        Public ReadOnly Property AbortRequests As Integer Implements ITaskStatusNotify.AbortRequests
            Get
                ' Always 0, so the download is never asked to abort.
                Return 0
            End Get
        End Property
        Public Sub UpdateStatus(ByVal sStatus As String) Implements ITaskStatusNotify.UpdateStatus
            Texts.Add(sStatus)
        End Sub
    End Class

    ''' <summary>The agency's home folder (set when the agency has none yet).</summary>
    Private Function AgencyHome() As String
        ' Set only while the path is NULL, so the first test's path stays for all later tests.
        mclsServer.Execute("Agency", "UPDATE Enterprise SET DefaultHomePath = @Path WHERE DefaultHomePath IS NULL", "@Path", Path.Combine(mclsServer.Root, "home"))
        ' Returns whatever path is stored.
        Return CStr(mclsServer.Scalar("SELECT DefaultHomePath FROM Enterprise"))
    End Function

    <Fact>
    Public Sub TwoAL3FilesOfACompanyAreDownloadedFromItsFtpServerIntoTheDownloadFolder()
        Dim sHome As String = AgencyHome()
        Dim sFtpRoot As String = Path.Combine(mclsServer.Root, "ftp1550")
        Directory.CreateDirectory(Path.Combine(sFtpRoot, "al3"))
        File.WriteAllText(Path.Combine(sFtpRoot, "al3", "A1550.al3"), "1MHG first")
        File.WriteAllText(Path.Combine(sFtpRoot, "al3", "B1550.al3"), "1MHG second")
        Result(20, 3, 1550, "CompanyGroup", "A~0~FT1550~FTP group 1550", "")
        ' The group's profile ID is needed for the FTP settings row.
        Dim iGroupProfileID As Integer = CInt(Rows(20, 2, 0, "CompanyGroup", "Code = 'FT1550'").Single()("Group_ProfileID"))

        Dim iPort As Integer
        ' StartFtpServer serves sFtpRoot on a port it returns through iPort; disposing the
        ' provider at End Using stops the server.
        Using clsFtp As ServiceProvider = ServerFixture.StartFtpServer(sFtpRoot, iPort)
            ' Settings row: group profile, protocol, local address and port, anonymous login, and
            ' the remote folder "al3".
            Result(20, 3, 1550, "FTPSettings", "A~0~" & iGroupProfileID & "~FTP~127.0.0.1:" & iPort & "~anonymous~test@agency.example~al3", "")
            Try
                ' The download runs on the fixture's agency, with a status sink that never aborts.
                Assert.Equal(PhxCompS.enumDownloadResult.eDownloadSuccess, New PhxCompS.CDownloadManager().Download(mclsServer.Agency(), Nothing, 0, New CStatusNotify))
            Finally
                ' Deleted in Finally so later downloads do not try a server that is stopped.
                mclsServer.Execute("Agency", "DELETE FROM FTPSetting WHERE EntityID = 1550")
            End Try
        End Using

        ' Files land under Download\<group code>, here FT1550.
        Dim sCompany As String = Path.Combine(sHome, "Download", "FT1550")
        Assert.Equal({"A1550.al3", "B1550.al3"}, Directory.GetFiles(Path.Combine(sCompany, "Working")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        ' Each file is also archived under today's date as yyyyMMdd.
        Assert.Equal("1MHG second", File.ReadAllText(Path.Combine(sCompany, "Archive", Date.Today.ToString("yyyyMMdd"), "B1550.al3")))
        ' The files are removed from the FTP server after download.
        Assert.Empty(Directory.GetFiles(Path.Combine(sFtpRoot, "al3")))
    End Sub

    <Fact>
    Public Sub MessageFilesAreDownloadedFromTheVendorsFtpServer()
        Dim sHome As String = AgencyHome()
        Dim sFtpRoot As String = Path.Combine(mclsServer.Root, "ftp1551")
        Directory.CreateDirectory(Path.Combine(sFtpRoot, "SISTSK"))
        File.WriteAllText(Path.Combine(sFtpRoot, "SISTSK", "M1551.msg"), "message")
        ' A file that is not a message, to show that only .msg files are taken.
        File.WriteAllText(Path.Combine(sFtpRoot, "SISTSK", "readme.txt"), "not a message")

        Dim iPort As Integer
        Using clsFtp As ServiceProvider = ServerFixture.StartFtpServer(sFtpRoot, iPort)
            ' The registry maps this host name to the local server's address and port.
            Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\SISFTP\Hosts", "ftp.vendor.example", "127.0.0.1:" & iPort)
            ' The enterprise's FTP login is set only for this download.
            mclsServer.Execute("Agency", "UPDATE Enterprise SET FTP_UID = 'anonymous', FTP_PWD = 'test@agency.example'")
            Try
                Assert.Equal(PhxCompS.enumDownloadResult.eDownloadSuccess, New PhxCompS.CMsgDownloadManager().Download(mclsServer.Agency(), Nothing))
            Finally
                ' Cleared in Finally so later tests see no login.
                mclsServer.Execute("Agency", "UPDATE Enterprise SET FTP_UID = NULL, FTP_PWD = NULL")
            End Try
        End Using

        ' The message lands in Download\Messages\Working.
        Assert.Equal({"M1551.msg"}, Directory.GetFiles(Path.Combine(sHome, "Download", "Messages", "Working")).Select(Function(f) Path.GetFileName(f)).ToArray())
        ' The non-message file is left on the server.
        Assert.Equal({"readme.txt"}, Directory.GetFiles(Path.Combine(sFtpRoot, "SISTSK")).Select(Function(f) Path.GetFileName(f)).ToArray())
    End Sub

    <Fact>
    Public Sub IvansMailboxFilesAreReceivedAndSortedIntoCompanyFolders()
        Dim sHome As String = AgencyHome()
        ' The Transfer Manager where the build puts it: the server's folder.
        Dim sTM As String = AppDomain.CurrentDomain.BaseDirectory
        ' Mailbox layout: Data\Mailbox\<account>.<user>\AIDOWN\<company code>.
        Dim sInbox As String = Path.Combine(sTM, "Data", "Mailbox", "ACC1552.U1552", "AIDOWN", "IV1552")
        Directory.CreateDirectory(sInbox)
        File.WriteAllText(Path.Combine(sInbox, "P1.txt"), "1MHG ivans")
        ' A file of no company code (no dot in its name) in the download folder is left there.
        Directory.CreateDirectory(Path.Combine(sHome, "Download"))
        ' A file whose name has no dot stays where it is.
        File.WriteAllText(Path.Combine(sHome, "Download", "NOCODE1552"), "left")
        ' The registry tells the download where the transfer program lives.
        Microsoft.Win32.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\IVANS\TM.NET", "Path", sTM)
        ' Two mailbox accounts for entity 1552; the second has an empty user ID.
        mclsServer.Execute("Agency", "INSERT INTO IVANSSetting (EntityID, Account, UserID, Password) VALUES (1552, 'ACC1552', 'U1552', 'pw'), (1552, 'ACC1553', '', 'pw')")
        Try
            Assert.Equal(PhxCompS.enumDownloadResult.eDownloadSuccess, New PhxCompS.CDownloadManager().Download(mclsServer.Agency(), Nothing, 0, New CStatusNotify))
        Finally
            ' Deleted in Finally so later downloads do not pick up these accounts.
            mclsServer.Execute("Agency", "DELETE FROM IVANSSetting WHERE EntityID = 1552")
        End Try

        ' The received file is renamed as code, dot, file name, then ".dat": P1.txt from IV1552
        ' becomes IV1552.P1.txt.dat in Download\IV1552\Working.
        Assert.Equal("1MHG ivans", File.ReadAllText(Path.Combine(sHome, "Download", "IV1552", "Working", "IV1552.P1.txt.dat")))
        Assert.Equal("left", File.ReadAllText(Path.Combine(sHome, "Download", "NOCODE1552")))
        ' Removed so later downloads do not find the file again.
        File.Delete(Path.Combine(sHome, "Download", "NOCODE1552"))
        ' Only the account with a whole login is configured.
        Dim sConfig As String = File.ReadAllText(Path.Combine(sTM, "Data", "Config", "PartnerXE.tmc"))
        ' The written config names the account that has both an account and a user ID.
        Assert.Contains("Account = ACC1552", sConfig)
        ' The account with an empty user ID is left out of the config.
        Assert.DoesNotContain("ACC1553", sConfig)
    End Sub

#End Region

End Class
