Imports MelviVan
Imports PhxLibS

''' <summary>
''' The client (object 8), profile (7), reassign (27) and access list (26) handlers and the moves,
''' each job sent as a request packet of a session (IDs 1200-1299) to the started server, on rows
''' the test put in. Row data strings follow db/Agency.Clients.sql: rows split by "~|~", columns by
''' "~", the action first.
''' </summary>
<Collection("Server")>
Public Class ClientTests

    Private ReadOnly mclsServer As ServerFixture

    Public Sub New(ByVal clsServer As ServerFixture)
        mclsServer = clsServer
    End Sub

    <Fact>
    Public Sub ClientAddedWithItsAddressAndPhonesIsFoundByNameInTheClientList()
        Dim iClientID As Integer = mclsServer.AddSession(1200, 1200, "CLN-ADD")
        Dim sName As String = "Acme Widgets " & Guid.NewGuid().ToString("N")

        ' CClient SaveAddressBook: entity, profile (0, new), profile, address, phone and e-mail rows,
        ' return mask (1 profile, 2 addresses, 4 phones).
        Dim clsSets As List(Of ADODB.Recordset) = Recordsets(Answer(iClientID, 8, 4, 1, 0, ProfileRow("A", 0, 1, 0, sName), _
            "A~0~1~12 Main St~Suite 4~Springfield~IL~62701~Sangamon~Office", _
            "A~0~Phone~217-555-0100~12~Main~|~A~0~Fax~217-555-0101~~", "A~0~E-mail~sales@acme.test~~Sales", 7).Params(2))
        Dim iProfileID As Integer = CInt(ServerFixture.Rows(clsSets(0))(0)("ProfileID"))
        Assert.Equal({"Phone:217-555-0100", "Fax:217-555-0101", "E-mail:sales@acme.test"}, _
            ServerFixture.Rows(clsSets(2)).Select(Function(r) r("Type") & ":" & r("Value")).ToArray())

        ' CProfile GetAddressBook: entity, profile 0 (all of the class), class 1 (clients), profiles
        ' and addresses, no parent.
        clsSets = Recordsets(Answer(iClientID, 7, 4, 1, 0, 1, 3, 0).Params(2))
        Dim clsClient As Dictionary(Of String, Object) = ServerFixture.Rows(clsSets(0)).Single(Function(r) CStr(r("FullName")) = sName)
        Assert.Equal(iProfileID, CInt(clsClient("ProfileID")))
        Dim clsAddress As Dictionary(Of String, Object) = ServerFixture.Rows(clsSets(1)).Single(Function(r) CInt(r("ProfileID")) = iProfileID)
        Assert.Equal({"12 Main St", "Springfield", "IL", "62701"}, _
            {clsAddress("Addr1"), clsAddress("City"), clsAddress("State"), clsAddress("ZipCode")})
    End Sub

    <Fact>
    Public Sub ClientChangedWithItsIndividualsAndContactsIsReadBack()
        Dim iClientID As Integer = mclsServer.AddSession(1201, 1201, "CLN-READ")
        Dim clsSets As List(Of ADODB.Recordset) = Recordsets(Answer(iClientID, 8, 4, 1, 0, ProfileRow("A", 0, 1, 0, "Baker Bros"), _
            "A~0~1~1 Elm St~~Springfield~IL~62701~~", "A~0~Phone~217-555-0200~~~|~A~0~Fax~217-555-0201~~", "", 7).Params(2))
        Dim iProfileID As Integer = CInt(ServerFixture.Rows(clsSets(0))(0)("ProfileID"))
        Dim iAddressID As Integer = CInt(ServerFixture.Rows(clsSets(1))(0)("AddressID"))
        Dim iFaxID As Integer = CInt(ServerFixture.Rows(clsSets(2)).Single(Function(r) CStr(r("Type")) = "Fax")("RollodexID"))

        ' CProfile SaveAddressBook: entity, enterprise, profile (0, new), class, profile, address, phone,
        ' e-mail and unique data rows, return mask, link flag, parent. An individual of the client, and
        ' a contact linked with it.
        Answer(iClientID, 7, 3, 1, 0, 0, 9, ProfileRow("A", 0, 9, iProfileID, "Ann Baker"), "", "A~0~Cell~217-555-0299~~", "", "", 1, False, iProfileID)
        Answer(iClientID, 7, 3, 1, 0, 0, 2, ProfileRow("A", 0, 2, iProfileID, "Carl Agent"), "", "", "", "", 1, True, 0)

        Answer(iClientID, 8, 4, 1, iProfileID, ProfileRow("U", iProfileID, 1, 0, "Baker Brothers"), _
            "U~" & iAddressID & "~1~9 Oak Ave~~Shelbyville~IL~62565~~", "D~" & iFaxID & "~Fax~~~", "", 1)

        ' CClient FetchClient: the client, its account, notes, claims, policies, phones, individuals and
        ' cross references.
        clsSets = Recordsets(Answer(iClientID, 8, 1, 1, iProfileID).Params(2))
        Assert.Equal(8, clsSets.Count)
        Dim clsClient As Dictionary(Of String, Object) = ServerFixture.Rows(clsSets(0)).Single()
        Assert.Equal({"Baker Brothers", "9 Oak Ave", "Shelbyville", "217-555-0200"}, _
            {clsClient("FullName"), clsClient("Addr1"), clsClient("City"), clsClient("Phone")})
        Assert.True(IsDBNull(clsClient("Fax")))
        Assert.Equal({"Ann Baker"}, ServerFixture.Rows(clsSets(6)).Select(Function(r) CStr(r("FullName"))).ToArray())
        Assert.Equal({"Carl Agent"}, ServerFixture.Rows(clsSets(7)).Select(Function(r) CStr(r("ClientRefName"))).ToArray())
    End Sub

    <Fact>
    Public Sub ClientWithoutAttachmentsIsDeletedAndOneWithAPolicyHasAttachments()
        Dim iClientID As Integer = mclsServer.AddSession(1202, 1202, "CLN-DEL")
        Dim iKeptID As Integer = AddClient(iClientID, "Kept Client")
        Dim iGoneID As Integer = AddClient(iClientID, "Gone Client")
        mclsServer.Execute("Agency", "INSERT INTO Policy (Client_ProfileID, PolicyNo) VALUES (@ID, 'DEL-1')", "@ID", iKeptID)

        ' CClient HasAttachments: 1 when something hangs on the client.
        Assert.Equal(1, Answer(iClientID, 8, 18, iKeptID).Params(2).DeSerializeParamData())
        Assert.Equal(0, Answer(iClientID, 8, 18, iGoneID).Params(2).DeSerializeParamData())

        Assert.Equal(1, Answer(iClientID, 8, 20, iGoneID).Params(2).DeSerializeParamData())
        Assert.Empty(ServerFixture.Rows(Recordsets(Answer(iClientID, 8, 1, 1, iGoneID).Params(2))(0)))
        Assert.Equal("Client Gone Client deleted", mclsServer.Row("Agency", _
            "SELECT Description FROM History WHERE ProfileID = @ID AND EmployeeID = 1202", "@ID", iGoneID)("Description"))
    End Sub

    <Fact>
    Public Sub CertificateIsSavedListedAndRetiredFromTheHolderList()
        Dim iClientID As Integer = mclsServer.AddSession(1203, 1203, "CLN-CERT")
        Dim iInsuredID As Integer = AddClient(iClientID, "Insured Co")
        Dim iHolderID As Integer = AddClient(iClientID, "Holder Bank", 2)
        mclsServer.Execute("Agency", "INSERT INTO CertificateForm (FormName) VALUES ('ACORD 25 CLN')")
        Dim iFormID As Integer = CInt(mclsServer.Row("Agency", "SELECT MAX(CertificateFormID) AS ID FROM CertificateForm")("ID"))

        ' CClient SaveCertificate (params from 3): certificate (0, new), client, holder, policies,
        ' form, operations, issue date, cancellation days, additional insured, special fields,
        ' description, date added, added by, document, holder addresses, policy IDs, delete, contact,
        ' signature, signature document, contact employee, attention.
        Dim oaCertificate() As Object = {0, 0, iInsuredID, iHolderID, "PA-9", iFormID, "Hauling", "", 30, True, "", "Bank cert", _
            "2026-05-15", "clerk", 0, "Holder Bank", "Holder Bank, 1 Bank Plaza", "", False, "Pat", "", "", "", "Loans"}
        Dim iCertificateID As Integer = CInt(Answer(iClientID, 8, 30, oaCertificate).Params(2).DeSerializeParamData())

        Dim clsCertificate As Dictionary(Of String, Object) = ServerFixture.Rows(CType(Answer(iClientID, 8, 29, 0, iInsuredID).Params(2).DeSerializeParamData(), ADODB.Recordset)).Single()
        Assert.Equal({iCertificateID, iHolderID}, {CInt(clsCertificate("CertificateID")), CInt(clsCertificate("CertHolderID"))})
        Assert.Equal({"Holder Bank", "ACORD 25 CLN", "2026-05-15"}, {clsCertificate("CertHolderName"), clsCertificate("FormName"), _
                                                                   CDate(clsCertificate("DateAdded")).ToString("yyyy-MM-dd")})

        ' Retired (saved with delete set, an issue date and no date added), the holder leaves the list unless retired ones are asked for.
        oaCertificate(1) = iCertificateID
        oaCertificate(7) = "2026-06-01"
        oaCertificate(12) = ""
        oaCertificate(18) = True
        Answer(iClientID, 8, 30, oaCertificate)
        Assert.Empty(HolderList(iClientID, iInsuredID, iFormID, False))
        Assert.Equal({"Holder Bank"}, HolderList(iClientID, iInsuredID, iFormID, True))
    End Sub

    <Fact>
    Public Sub ClientMovedToAnotherClientTakesItsPoliciesAlong()
        Dim iClientID As Integer = mclsServer.AddSession(1204, 1204, "CLN-MOVE")
        Dim iSourceID As Integer = AddClient(iClientID, "Moving Source")
        Dim iTargetID As Integer = AddClient(iClientID, "Moving Target")
        mclsServer.Execute("Agency", "INSERT INTO Policy (Client_ProfileID, PolicyNo) VALUES (@ID, 'MOVE-1')", "@ID", iSourceID)

        ' CClient MoveClient: source, target, employee, comment flag.
        Assert.True(CBool(Answer(iClientID, 8, 21, iSourceID, iTargetID, 1204, 0).Params(2).DeSerializeParamData()))

        Assert.Equal({"MOVE-1"}, PolicyNumbers(iClientID, iTargetID))
        Assert.Empty(PolicyNumbers(iClientID, iSourceID))
        ' The source client is now an individual of the target.
        Assert.Equal({"Moving Source"}, ServerFixture.Rows(Recordsets(Answer(iClientID, 8, 1, 1, iTargetID).Params(2))(6)) _
            .Select(Function(r) CStr(r("FullName"))).ToArray())
        ' Moving onto something that is no client fails.
        Assert.Contains("CClient: An error occurred while moving the client. (Source = " & iTargetID, CallError(iClientID, 8, 21, iTargetID, iSourceID, 1204, 0))
    End Sub

    <Fact>
    Public Sub PolicyMovedToAnotherClientIsListedThere()
        Dim iClientID As Integer = mclsServer.AddSession(1205, 1205, "CLN-MVPOL")
        Dim iFromID As Integer = AddClient(iClientID, "Policy Seller")
        Dim iToID As Integer = AddClient(iClientID, "Policy Buyer")
        mclsServer.Execute("Agency", "INSERT INTO Policy (Client_ProfileID, PolicyNo) VALUES (@ID, 'MVPOL-1')", "@ID", iFromID)
        Dim iPolicyID As Integer = CInt(mclsServer.Row("Agency", "SELECT PolicyID FROM Policy WHERE PolicyNo = 'MVPOL-1'")("PolicyID"))

        ' CPolicy MovePolicy: policy, client, employee.
        Answer(iClientID, 12, 68, iPolicyID, iToID, 1205)

        Assert.Equal({"MVPOL-1"}, PolicyNumbers(iClientID, iToID))
        Assert.Empty(PolicyNumbers(iClientID, iFromID))
    End Sub

    <Fact>
    Public Sub ClientReassignedToAnotherProducerIsListedUnderIt()
        Dim iClientID As Integer = mclsServer.AddSession(1206, 1206, "CLN-REAS")
        Dim iFromID As Integer = AddEmployee("cln-prod-from")
        Dim iToID As Integer = AddEmployee("cln-prod-to")
        Dim iProfileID As Integer = AddClient(iClientID, "Reassigned Client", 1, iFromID)
        mclsServer.Execute("Agency", "INSERT INTO Policy (Client_ProfileID, PolicyNo, Prod_EmployeeID) VALUES (@ID, 'REAS-1', @Prod)", _
            "@ID", iProfileID, "@Prod", iFromID)

        ' CReassign Reassignment: entity, from, to, type (2, client producer), scope (the client), list.
        Dim clsBag As CRPCBag = Reassign(iClientID, 1, 0, iFromID, iToID, 2, iProfileID, "")
        Assert.Equal({0, 1, 1}, {clsBag.GetLong(), clsBag.GetLong(), clsBag.GetLong()})

        ' CProfile GetClientSettings, and the client's policies.
        Dim clsSettings As Dictionary(Of String, Object) = ServerFixture.Rows(CType(Answer(iClientID, 7, 14, 1, iProfileID).Params(2).DeSerializeParamData(), ADODB.Recordset)).Single()
        Assert.Equal(iToID, CInt(clsSettings("Prod_EmployeeID")))
        Assert.Equal(iToID, CInt(ServerFixture.Rows(CType(Answer(iClientID, 8, 8, 1, iProfileID).Params(2).DeSerializeParamData(), ADODB.Recordset)).Single()("Prod_EmployeeID")))
    End Sub

    <Fact>
    Public Sub PoliciesAndNotesAreReassignedToAnotherEmployee()
        Dim iClientID As Integer = mclsServer.AddSession(1209, 1209, "CLN-REASPOL")
        Dim iFromID As Integer = AddEmployee("cln-csr-from")
        Dim iToID As Integer = AddEmployee("cln-csr-to")
        Dim iProfileID As Integer = AddClient(iClientID, "Policy Holder Reassigned")
        For Each sPolicyNo As String In {"REASPOL-1", "REASPOL-2"}
            mclsServer.Execute("Agency", "INSERT INTO Policy (Client_ProfileID, PolicyNo, CSR_EmployeeID) VALUES (@ID, @No, @CSR)", _
                "@ID", iProfileID, "@No", sPolicyNo, "@CSR", iFromID)
        Next
        Dim iPolicyID As Integer = CInt(mclsServer.Row("Agency", "SELECT PolicyID FROM Policy WHERE PolicyNo = 'REASPOL-1'")("PolicyID"))
        mclsServer.Execute("Agency", "INSERT INTO Note (OwnerID, NoteTypeID, SubTitle, AddedTS) VALUES (@ID, 1, 'Call back', GETUTCDATE())", "@ID", iProfileID)
        mclsServer.Execute("Agency", "INSERT INTO NoteAssignment (NoteID, Assigned_EmployeeID) SELECT NoteID, @E FROM Note WHERE OwnerID = @ID", _
            "@E", iFromID, "@ID", iProfileID)

        ' Type 5 (policy CSR) of the listed policies; type 1 (notes) of the employee.
        Dim clsBag As CRPCBag = Reassign(iClientID, 1, 0, iFromID, iToID, 5, 0, "'" & iPolicyID & "'")
        Assert.Equal({0, 1}, {clsBag.GetLong(), clsBag.GetLong()})
        clsBag = Reassign(iClientID, 1, 0, iFromID, iToID, 1, 0, "")
        Assert.Equal({0, 1}, {clsBag.GetLong(), clsBag.GetLong()})
        ' Type 4 (policy producer) with no list: all the employee's policies.
        mclsServer.Execute("Agency", "UPDATE Policy SET Prod_EmployeeID = @E WHERE Client_ProfileID = @ID", "@E", iFromID, "@ID", iProfileID)
        clsBag = Reassign(iClientID, 1, 0, iFromID, iToID, 4, 0, "")
        Assert.Equal({0, 2}, {clsBag.GetLong(), clsBag.GetLong()})

        Assert.Equal({"REASPOL-1:" & iToID, "REASPOL-2:" & iFromID}, _
            ServerFixture.Rows(CType(Answer(iClientID, 8, 8, 1, iProfileID).Params(2).DeSerializeParamData(), ADODB.Recordset)) _
            .Select(Function(r) r("PolicyNo") & ":" & r("CSR_EmployeeID")).OrderBy(Function(x) x).ToArray())
        Assert.Equal(iToID, CInt(mclsServer.Row("Agency", "SELECT A.Assigned_EmployeeID AS EmployeeID FROM NoteAssignment A JOIN Note N ON N.NoteID = A.NoteID " & _
            "WHERE N.OwnerID = @ID", "@ID", iProfileID)("EmployeeID")))
    End Sub

    <Fact>
    Public Sub ClientsReassignedByNameAreThoseOfTheLetterRange()
        Dim iClientID As Integer = mclsServer.AddSession(1207, 1207, "CLN-ALPHA")
        Dim iToID As Integer = AddEmployee("cln-csr-alpha")
        Dim iInRangeID As Integer = AddClient(iClientID, "Qxb Inside", 1, 0, iToID - 1)
        Dim iOutsideID As Integer = AddClient(iClientID, "Qxz Outside", 1, 0, iToID - 1)

        ' CReassign GetClientCount: from name, to name, type (7, CSR alpha): clients with a CSR.
        Dim clsBag As CRPCBag = Reassign(iClientID, 3, 0, "QXA", "QXM", 7)
        Assert.Equal({0, 1}, {clsBag.GetLong(), clsBag.GetLong()})
        ' ReassignmentByName: from name, to name, employee, type.
        clsBag = Reassign(iClientID, 2, 0, "QXA", "QXM", iToID, 7)
        Assert.Equal({0, 1}, {clsBag.GetLong(), clsBag.GetLong()})
        Assert.Equal(iToID, CInt(mclsServer.Row("Agency", "SELECT CSR_EmployeeID FROM Client WHERE ProfileID = @ID", "@ID", iInRangeID)("CSR_EmployeeID")))
        Assert.Equal(iToID - 1, CInt(mclsServer.Row("Agency", "SELECT CSR_EmployeeID FROM Client WHERE ProfileID = @ID", "@ID", iOutsideID)("CSR_EmployeeID")))

        ' A name with an apostrophe, as O'Brien, counts and reassigns the same.
        Dim iApostropheID As Integer = AddClient(iClientID, "O'Qxb Inside", 1, 0, iToID - 1)
        clsBag = Reassign(iClientID, 3, 0, "O'QXA", "O'QXM", 7)
        Assert.Equal({0, 1}, {clsBag.GetLong(), clsBag.GetLong()})
        clsBag = Reassign(iClientID, 2, 0, "O'QXA", "O'QXM", iToID, 7)
        Assert.Equal({0, 1}, {clsBag.GetLong(), clsBag.GetLong()})
        Assert.Equal(iToID, CInt(mclsServer.Row("Agency", "SELECT CSR_EmployeeID FROM Client WHERE ProfileID = @ID", "@ID", iApostropheID)("CSR_EmployeeID")))
    End Sub

    <Theory>
    <InlineData(2, "Employee 99999 does not exist.")>
    <InlineData(99, "System.")>
    Public Sub ReassignmentThatFailsAnswersTheError(ByVal iType As Integer, ByVal sMessage As String)
        Dim iClientID As Integer = mclsServer.AddSession(CShort(1211 + iType Mod 2), 1211, "CLN-REASERR")

        ' To an unknown employee the procedure answers its error; an unknown type has no SQL at all.
        Dim clsBag As CRPCBag = Reassign(iClientID, 1, 0, 1, 99999, iType, 0, "")
        Assert.Equal(1, clsBag.GetLong())
        clsBag.GetLong()
        Assert.StartsWith(sMessage, clsBag.GetString())
    End Sub

    <Fact>
    Public Sub AccessListAndDefaultBranchOfAnEmployeeAreRead()
        Dim iClientID As Integer = mclsServer.AddSession(1210, 1210, "CLN-ACL")
        mclsServer.Execute("Agency", "INSERT INTO Branch (EntityID) VALUES (1210)")
        Dim iBranchID As Integer = CInt(mclsServer.Row("Agency", "SELECT BranchID FROM Branch WHERE EntityID = 1210")("BranchID"))
        Dim iEmployeeID As Integer = AddEmployee("cln-acl")
        mclsServer.Execute("Agency", "INSERT INTO SecEmployeeBranch (EmployeeID, BranchID, ACList, RoleList) VALUES (@E, @B, 'encoded', 12)", _
            "@E", iEmployeeID, "@B", iBranchID)
        mclsServer.Execute("Agency", "INSERT INTO SecACLItem (OrdinalPos, Description) VALUES (1210, 'Clients: delete')")

        ' CACL GetACLs: branch, employee; the access list, the role bits, the permission items.
        Dim clsBag As CRPCBag = AclBag(iClientID, 1, iBranchID, iEmployeeID)
        Assert.Equal("encoded", clsBag.GetString())
        Assert.Equal(12S, clsBag.GetInteger())
        Assert.Contains(ServerFixture.Rows(CType(clsBag.GetRecordSet(), ADODB.Recordset)), Function(r) CStr(r("Description")) = "Clients: delete")

        ' Changed, the list reads changed; an employee without one gets an empty list.
        mclsServer.Execute("Agency", "UPDATE SecEmployeeBranch SET RoleList = 2 WHERE EmployeeID = @E", "@E", iEmployeeID)
        clsBag = AclBag(iClientID, 1, iBranchID, iEmployeeID)
        clsBag.GetString()
        Assert.Equal(2S, clsBag.GetInteger())
        clsBag = AclBag(iClientID, 1, iBranchID, iEmployeeID + 1)
        Assert.Equal({"", "0"}, {clsBag.GetString(), CStr(clsBag.GetInteger())})

        ' CACL GetDefaultBranchID: entity, employee. Of two entities made by the admin handler, each employee (of no
        ' branch) gets its own entity's branch there, and none in the other entity.
        Dim iaaEntities()() As Integer = mclsServer.NewEntities(iClientID, "CLN1210"), iaOne() As Integer = iaaEntities(0), iaTwo() As Integer = iaaEntities(1)
        Dim Branch = Function(iEntityID As Integer, iEmployee As Integer) CInt(AclBag(iClientID, 2, iEntityID, iEmployee).GetInteger())
        Assert.Equal({iaOne(1), 0, iaTwo(1), 0}, {Branch(iaOne(0), iaOne(2)), Branch(iaTwo(0), iaOne(2)), Branch(iaTwo(0), iaTwo(2)), Branch(iaOne(0), iaTwo(2))})
    End Sub

    <Fact>
    Public Sub ProfileCodeIsCreatedCheckedAndReadWithItsName()
        Dim iClientID As Integer = mclsServer.AddSession(1213, 1213, "CLN-CODE")
        ' CProfile CreateProfileID: entity, class (4, vendors).
        Dim sCode As String = CStr(Answer(iClientID, 7, 21, 1, 4).Params(2).DeSerializeParamData())
        Dim clsSets As List(Of ADODB.Recordset) = Recordsets(Answer(iClientID, 8, 4, 1, 0, _
            ProfileRow("A", 0, 4, 0, "Vendor With Code", sCode:=sCode), "", "", "", 1).Params(2))
        Dim iProfileID As Integer = CInt(ServerFixture.Rows(clsSets(0))(0)("ProfileID"))

        Assert.NotEqual(sCode, CStr(Answer(iClientID, 7, 21, 1, 4).Params(2).DeSerializeParamData()))
        ' IsProfileIDExists: profile, code, class: held by another profile (True, -1) or not.
        Assert.Equal(-1, Answer(iClientID, 7, 19, 1, 0, sCode, 4).Params(2).DeSerializeParamData())
        Assert.Equal(0, Answer(iClientID, 7, 19, 1, iProfileID, sCode, 4).Params(2).DeSerializeParamData())
        Assert.Equal(sCode, Answer(iClientID, 7, 25, 1, iProfileID).Params(2).DeSerializeParamData())
        Assert.Equal("Vendor With Code", ServerFixture.Rows(CType(Answer(iClientID, 7, 26, 1, iProfileID).Params(2).DeSerializeParamData(), _
            ADODB.Recordset)).Single()("FullName"))
    End Sub

    <Fact>
    Public Sub GroupProfileListsTheCompaniesUnderIt()
        Dim iClientID As Integer = mclsServer.AddSession(1214, 1214, "CLN-GROUP")
        Dim iGroupID As Integer = AddClient(iClientID, "Mutual Group", 6)
        For Each sCompany As String In {"Mutual Fire", "Mutual Life"}
            Answer(iClientID, 7, 3, 1, 0, 0, 13, ProfileRow("A", 0, 13, iGroupID, sCompany), "", "", "", "", 1, False, iGroupID)
        Next
        AddClient(iClientID, "Unrelated Company", 13)

        ' CProfile GetAddressBook of class 13 (company NAIC) under the group.
        Assert.Equal({"Mutual Fire", "Mutual Life"}, ServerFixture.Rows(Recordsets(Answer(iClientID, 7, 4, 1, 0, 13, 1, iGroupID).Params(2))(0)) _
            .Select(Function(r) CStr(r("FullName"))).ToArray())
    End Sub

    <Fact>
    Public Sub PasswordsAreSavedAsSaltedHashesAndValidated()
        Dim iClientID As Integer = mclsServer.AddSession(1215, 1215, "CLN-PWD")
        Dim iProfileID As Integer = AddClient(iClientID, "Employee With Password", 7)
        mclsServer.Execute("Agency", "INSERT INTO Employee (UserName, ProfileID) VALUES ('cln-pwd', @ID)", "@ID", iProfileID)

        ' CClient SavePassword: entity, profile, password, type (1 login): the hash takes the salt as it
        ' stands and the licence's agency ID (none here, unlicensed).
        Assert.Equal(1, Answer(iClientID, 8, 16, 1, iProfileID, "s3cret", 1).Params(2).DeSerializeParamData())
        Assert.Equal(New CEncoding().MD5HashString("s3cret" & "<PASSWORD_SALT>"), _
            mclsServer.Row("Agency", "SELECT Password FROM Employee WHERE ProfileID = @ID", "@ID", iProfileID)("Password"))
        Assert.Equal(1, Answer(iClientID, 8, 17, 1, iProfileID, "s3cret", 1).Params(2).DeSerializeParamData())
        Assert.Equal(0, Answer(iClientID, 8, 17, 1, iProfileID, "wrong", 1).Params(2).DeSerializeParamData())
        Assert.Equal(-1, Answer(iClientID, 8, 17, 1, iProfileID, "", 1).Params(2).DeSerializeParamData())

        ' CProfile's signature password (type 2), with its own salt.
        Assert.Equal(1, Answer(iClientID, 7, 1, 1, iProfileID, "sig", 2).Params(2).DeSerializeParamData())
        Assert.Equal(1, Answer(iClientID, 7, 2, 1, iProfileID, "sig", 2).Params(2).DeSerializeParamData())
        Assert.Equal(0, Answer(iClientID, 7, 2, 1, iProfileID, "s3cret", 1).Params(2).DeSerializeParamData())
    End Sub

    <Fact>
    Public Sub ProfileCommentAndUniqueDataAreSavedAndRead()
        Dim iClientID As Integer = mclsServer.AddSession(1216, 1216, "CLN-UNIQUE")
        Dim iProfileID As Integer = AddClient(iClientID, "Client With Extras")
        Dim iFieldID As Integer = CInt(Answer(iClientID, 20, 3, 1, "UniqueData", "A~0~FLEET~CLN Fleet size", "").Params(2).DeSerializeParamData())

        ' CProfile SaveComment: item, type, comment, auto open; GetComment: item, type.
        Assert.True(CBool(Answer(iClientID, 7, 5, 1, iProfileID, "C", "Pays late", 1).Params(2).DeSerializeParamData()))
        Assert.Equal("Pays late", ServerFixture.Rows(CType(Answer(iClientID, 7, 6, 1, iProfileID, "C").Params(2).DeSerializeParamData(), _
            ADODB.Recordset)).Single()("Comments"))

        ' CProfile SaveUniqueData: profile, unique data rows; answers the profile's unique data.
        Dim clsRow As Dictionary(Of String, Object) = ServerFixture.Rows(CType(Answer(iClientID, 7, 8, 1, iProfileID, _
            "A~0~" & iFieldID & "~12").Params(2).DeSerializeParamData(), ADODB.Recordset)).Single()
        Answer(iClientID, 7, 8, 1, iProfileID, "U~" & CInt(clsRow("UniqueDataID")) & "~" & iFieldID & "~14")
        clsRow = ServerFixture.Rows(CType(Answer(iClientID, 7, 9, 1, iProfileID).Params(2).DeSerializeParamData(), ADODB.Recordset)).Single()
        Assert.Equal({"CLN Fleet size", "14"}, {clsRow("Description"), clsRow("Value")})
    End Sub

    <Fact>
    Public Sub ClientSettingsSavedKeepTheProducerTheyDoNotCarry()
        Dim iClientID As Integer = mclsServer.AddSession(1217, 1217, "CLN-SETTINGS")
        Dim iProducerID As Integer = AddEmployee("cln-settings-prod")
        Dim iProfileID As Integer = AddClient(iClientID, "Client With Settings", 1, iProducerID)

        ' CProfile SaveClientSettings: profile, "U~~ClientTypeID~AccountNo~UseGLAcct~terms~message".
        Dim clsRow As Dictionary(Of String, Object) = ServerFixture.Rows(CType(Answer(iClientID, 7, 15, 1, iProfileID, _
            "U~~3~ACC-77~1~0~0").Params(2).DeSerializeParamData(), ADODB.Recordset)).Single()
        Assert.Equal({"3", "ACC-77", CStr(iProducerID)}, {CStr(clsRow("ClientTypeID")), CStr(clsRow("AccountNo")), CStr(clsRow("Prod_EmployeeID"))})
    End Sub

    <Fact>
    Public Sub ProfileWithAnIndividualOrALinkCannotBeDeletedUntilItIsAlone()
        Dim iClientID As Integer = mclsServer.AddSession(1218, 1218, "CLN-CANDEL")
        Dim iParentID As Integer = AddClient(iClientID, "Parent Of One")
        Dim iContactID As Integer = AddClient(iClientID, "Linked Contact", 2)
        Answer(iClientID, 7, 3, 1, 0, 0, 9, ProfileRow("A", 0, 9, iParentID, "Only Child"), "", "", "", "", 1, False, iParentID)

        ' CProfile CanDeleteProfile: profile, link only.
        Assert.Equal(0, Answer(iClientID, 7, 17, 1, iParentID, False).Params(2).DeSerializeParamData())
        Assert.Equal(1, Answer(iClientID, 7, 17, 1, iParentID, True).Params(2).DeSerializeParamData())
        ' LinkProfile: profile, link class, parent, employee; hasAttachedProfile; UnLinkProfile.
        Answer(iClientID, 7, 20, 1, iContactID, 2, iParentID, 1218)
        Assert.Equal(1, Answer(iClientID, 7, 10, 1, iContactID).Params(2).DeSerializeParamData())
        Assert.Equal(0, Answer(iClientID, 7, 17, 1, iContactID, False).Params(2).DeSerializeParamData())
        Answer(iClientID, 7, 18, 1, iContactID, 2, iParentID, 1218)
        Assert.Equal(0, Answer(iClientID, 7, 10, 1, iContactID).Params(2).DeSerializeParamData())
        Assert.Equal(1, Answer(iClientID, 7, 17, 1, iContactID, False).Params(2).DeSerializeParamData())

        ' DeleteProfile takes the individuals with it.
        Answer(iClientID, 7, 24, 1, iParentID)
        Assert.Null(mclsServer.Row("Agency", "SELECT ProfileID FROM Profile WHERE ProfileID = @ID OR ParentProfileID = @ID", "@ID", iParentID))
    End Sub

    <Fact>
    Public Sub ClientSummaryShowsTheClientItsPhonesAndPoliciesAsHTML()
        Dim iClientID As Integer = mclsServer.AddSession(1219, 1219, "CLN-SUMMARY")
        Dim iProfileID As Integer = CInt(ServerFixture.Rows(Recordsets(Answer(iClientID, 8, 4, 1, 0, ProfileRow("A", 0, 1, 0, "Summed Client"), _
            "A~0~1~5 Pine Rd~~Springfield~IL~62701~~", "A~0~Cell~217-555-0300~~Mobile", "", 1).Params(2))(0))(0)("ProfileID"))
        mclsServer.Execute("Agency", "INSERT INTO Policy (Client_ProfileID, PolicyNo, Status) VALUES (@ID, 'SUM-1', 'A')", "@ID", iProfileID)

        ' CClient ClientSummary: entity, profile, class in a bag; answers the HTML and the company icons.
        Dim sHTML As String = ServerFixture.Bag(Answer(iClientID, 8, 25, NewBag(1, iProfileID, "C")).Params(2)).GetString()
        Assert.Contains("<td>Summed Client</td>", sHTML)
        Assert.Contains("5 Pine Rd", sHTML)
        Assert.Contains("<td>Mobile</td>", sHTML)
        Assert.Contains("<td>SUM-1</td><td>A</td>", sHTML)
    End Sub

    <Fact>
    Public Sub ClientSnapshotShowsEachPolicyWithItsClaims()
        Dim iClientID As Integer = mclsServer.AddSession(1220, 1220, "CLN-SNAP")
        Dim iProfileID As Integer = AddClient(iClientID, "Snapshot Client")
        mclsServer.Execute("Agency", "INSERT INTO Policy (Client_ProfileID, PolicyNo) VALUES (@ID, 'SNAP-1')", "@ID", iProfileID)

        ' CClient ClientSnapShot: entity, profile, from date, policy filter.
        Dim sHTML As String = ServerFixture.Bag(Answer(iClientID, 8, 26, NewBag(1, iProfileID, "1/1/2000", "")).Params(2)).GetString()
        Assert.Contains("<td>SNAP-1</td>", sHTML)
        Assert.Contains("No Claim Data", sHTML)
    End Sub

    <Fact>
    Public Sub IndividualSummaryShowsTheIndividualsDetails()
        Dim iClientID As Integer = mclsServer.AddSession(1221, 1221, "CLN-INDSUM")
        Dim iParentID As Integer = AddClient(iClientID, "Individual Parent")
        Answer(iClientID, 7, 3, 1, 0, 0, 9, ProfileRow("A", 0, 9, iParentID, "Iris Summary"), "", "", "", "", 1, False, iParentID)
        Dim iProfileID As Integer = CInt(mclsServer.Scalar("SELECT ProfileID FROM Profile WHERE ParentProfileID = @ID", "@ID", iParentID))
        ' The clerk's permissions in the entity: none granted.
        mclsServer.Execute("Agency", "INSERT INTO SecEmployeeBranch (EmployeeID, BranchID, ACList, RoleList) VALUES (1221, 1, @ACList, 0)", _
            "@ACList", LibraryTests.EncodedACList(New String("@"c, 80)))

        ' CClient IndividualSummary: entity, profile, type, owner.
        Dim sHTML As String = CStr(Answer(iClientID, 8, 27, 1, iProfileID, "I", 0).Params(2).DeSerializeParamData())
        Assert.Contains("<td>Iris Summary</td>", sHTML)
        Assert.Contains("<td>Tax ID</td>", sHTML)
    End Sub

#Region " Helpers "

    ''' <summary>Sends one method of the session and returns the answered method (it must succeed).</summary>
    Private Function Answer(ByVal iClientID As Integer, ByVal iObjType As Integer, ByVal iMethodType As Integer, _
            ByVal ParamArray oaValues() As Object) As CPhxMethod
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, ServerFixture.Method(iObjType, iMethodType, oaValues))
        If clsReply.MessageType <> 100 Then Throw New Exception(ServerFixture.ErrorText(clsReply.Methods(0).Params(1)))
        Return clsReply.Methods(0)
    End Function

    ''' <summary>The error text of one method of the session that must fail.</summary>
    Private Function CallError(ByVal iClientID As Integer, ByVal iObjType As Integer, ByVal iMethodType As Integer, _
            ByVal ParamArray oaValues() As Object) As String
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, ServerFixture.Method(iObjType, iMethodType, oaValues))
        Assert.Equal(200, clsReply.MessageType)
        Return ServerFixture.ErrorText(clsReply.Methods(0).Params(1))
    End Function

    ''' <summary>Adds a client (or a profile of another class) by CClient SaveAddressBook and returns its ID.</summary>
    Private Function AddClient(ByVal iClientID As Integer, ByVal sName As String, Optional ByVal iClassID As Integer = 1, _
            Optional ByVal iProducerID As Integer = 0, Optional ByVal iCSRID As Integer = 0) As Integer
        Dim clsSets As List(Of ADODB.Recordset) = Recordsets(Answer(iClientID, 8, 4, 1, 0, _
            ProfileRow("A", 0, iClassID, 0, sName, iProducerID, iCSRID), "", "", "", 1).Params(2))
        Return CInt(ServerFixture.Rows(clsSets(0))(0)("ProfileID"))
    End Function

    ''' <summary>The policy numbers of a client by CClient GetPolicyList.</summary>
    Private Function PolicyNumbers(ByVal iClientID As Integer, ByVal iProfileID As Integer) As String()
        Return ServerFixture.Rows(CType(Answer(iClientID, 8, 8, 1, iProfileID).Params(2).DeSerializeParamData(), ADODB.Recordset)) _
            .Select(Function(r) CStr(r("PolicyNo"))).ToArray()
    End Function

    ''' <summary>The certificate holder names of a client on a form by CClient GetCertHolderList.</summary>
    Private Function HolderList(ByVal iClientID As Integer, ByVal iProfileID As Integer, ByVal iFormID As Integer, _
            ByVal bIncludeRetired As Boolean) As String()
        Return ServerFixture.Rows(CType(Answer(iClientID, 8, 52, 1, CStr(iFormID), iProfileID, bIncludeRetired).Params(2).DeSerializeParamData(), ADODB.Recordset)) _
            .Select(Function(r) CStr(r("CertHolderName"))).ToArray()
    End Function

    ''' <summary>Puts in an employee and returns its ID.</summary>
    Private Function AddEmployee(ByVal sUserName As String) As Integer
        mclsServer.Execute("Agency", "INSERT INTO Employee (UserName) VALUES (@Name)", "@Name", sUserName)
        Return CInt(mclsServer.Row("Agency", "SELECT EmployeeID FROM Employee WHERE UserName = @Name", "@Name", sUserName)("EmployeeID"))
    End Function

    ''' <summary>Sends a CReassign method with the entity and values in its bag and returns the answered bag.</summary>
    Private Function Reassign(ByVal iClientID As Integer, ByVal iMethodType As Integer, ByVal iEntityID As Integer, _
            ByVal ParamArray oaValues() As Object) As CRPCBag
        Dim clsBag As New CRPCBag
        clsBag.AddLong(iEntityID)
        For Each oValue As Object In oaValues
            If TypeOf oValue Is String Then clsBag.AddString(CStr(oValue)) Else clsBag.AddLong(CInt(oValue))
        Next
        Return ServerFixture.Bag(Answer(iClientID, 27, iMethodType, clsBag).Params(2))
    End Function

    ''' <summary>A bag of longs and strings.</summary>
    Private Shared Function NewBag(ByVal ParamArray oaValues() As Object) As CRPCBag
        Dim clsBag As New CRPCBag
        For Each oValue As Object In oaValues
            If TypeOf oValue Is String Then clsBag.AddString(CStr(oValue)) Else clsBag.AddLong(CInt(oValue))
        Next
        Return clsBag
    End Function

    ''' <summary>Sends a CACL method with two longs in its bag and returns the answered bag.</summary>
    Private Function AclBag(ByVal iClientID As Integer, ByVal iMethodType As Integer, ByVal iFirst As Integer, ByVal iSecond As Integer) As CRPCBag
        Dim clsBag As New CRPCBag
        clsBag.AddLong(iFirst)
        clsBag.AddLong(iSecond)
        Return ServerFixture.Bag(Answer(iClientID, 26, iMethodType, clsBag).Params(2))
    End Function

    ''' <summary>The recordsets of a multiple-recordset param, in order.</summary>
    Private Shared Function Recordsets(ByVal clsParam As CPhxParam) As List(Of ADODB.Recordset)
        Dim bytaParam() As Byte = clsParam.Param
        Dim clsSets As New List(Of ADODB.Recordset)
        Dim iOffset As Integer = 6
        Do While iOffset < clsParam.PLength
            Dim iLength As Integer = CPhxCommUtil.BytesToNumber(bytaParam, iOffset, 4)
            Dim bytaSet(iLength - 1) As Byte
            Array.Copy(bytaParam, iOffset + 4, bytaSet, 0, iLength)
            clsSets.Add(CADOConverter.AdtgBytesToRecordset(bytaSet))
            iOffset += 4 + iLength
        Loop
        Return clsSets
    End Function

    ''' <summary>A profile row: action, ID, class, parent, name, then the client's producer and CSR.</summary>
    Private Shared Function ProfileRow(ByVal sAction As String, ByVal iProfileID As Integer, ByVal iClassID As Integer, _
            ByVal iParentID As Integer, ByVal sName As String, Optional ByVal iProducerID As Integer = 0, _
            Optional ByVal iCSRID As Integer = 0, Optional ByVal sCode As String = "") As String
        Return String.Join("~", sAction, iProfileID, iClassID, "", iParentID, sCode, sName, "", "", "", "", "", "", "", "", "", "", "", _
            "", "", iProducerID, iCSRID, "")
    End Function

#End Region

End Class
