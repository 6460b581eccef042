Imports System.Threading
Imports MelviVan
Imports PhxLibS

''' <summary>
''' Marketing (CMarketing, object 30), reports (CReport, 37), the desktop (CDeskTop, 29) and the
''' scheduler (CScheduler, 31), through the started server; the task managers as the server runs
''' them. Each test works in an entity (and enterprise) of its own, 1400 + its session number.
''' </summary>
<Collection("Server")>
Public Class MarketingTests

    ''' <summary>
    ''' The fixture shared by every test of the "Server" collection: it holds the started server and
    ''' the catalog helpers (Execute, Row, Scalar, AddSession, Send) that each test and helper below
    ''' goes through.
    ''' </summary>
    Private ReadOnly mclsServer As ServerFixture

    ''' <summary>
    ''' xUnit passes the collection's one fixture to each test class instance. Because all tests of
    ''' the "Server" collection share it, xUnit runs them one after another rather than in parallel.
    ''' </summary>
    Public Sub New(ByVal clsServer As ServerFixture)
        mclsServer = clsServer
    End Sub

#Region " Marketing "

    <Fact>
    Public Sub CampaignAddedWithCriteriaListsTheClientsThatMeetThem()
        ' AddSession takes the entity, the employee and a session name, and returns the client ID
        ' that Send needs. The employee argument is the one later found on queued requests and
        ' added notes (42 for session 1402, 64 for session 1423).
        Dim iClient As Integer = mclsServer.AddSession(1401, 41, "MKT1")
        ' Two Springfield clients and one in Dover, so the city criteria below select exactly two
        ' of the three.
        AddClient(1401, "Alpha", "Springfield", "alpha@x.com")
        AddClient(1401, "Beta", "Springfield", "beta@x.com")
        AddClient(1401, "Gamma", "Dover", "gamma@x.com")

        ' Method 2 answers the entity's profiles that meet the criteria text. Assert.Equal on
        ' sequences checks order, so the rows must come back as Alpha then Beta.
        Dim clsSelected = Rows(Call30(iClient, 2, 1401, "City = 'Springfield'", "C"))
        Assert.Equal({"Alpha", "Beta"}, clsSelected.Select(Function(r) CStr(r("Name"))))
        ' The selected profile IDs, joined with commas, become the campaign's client list in the
        ' add that follows.
        Dim sItems As String = String.Join(",", clsSelected.Select(Function(r) CStr(r("ProfileID"))))
        ' Method 5 in mode "A" with ID 0 adds a campaign. It takes a pipe-separated header, the
        ' comma-joined clients, and "~"-separated steps whose first pipe field is the step type.
        ' The one "E" step is dated 2099, so it never comes due during the test.
        Assert.True(Bag(Call30(iClient, 5, 1401, "Spring sale|Ten off|1|||C|City = 'Springfield'", sItems, "", _
            "E|2099-01-01|Sale|0|Spring sale|Ten percent off", "", "A", 0)).GetBoolean())

        ' Method 31 finds campaigns by the text given. Single requires exactly one match in entity
        ' 1401, and ClientCount must agree with the two clients passed.
        Dim clsCampaign = Rows(Call30(iClient, 31, 1401, "Spring")).Single()
        Assert.Equal({"Spring sale", "2"}, {CStr(clsCampaign("Name")), CStr(clsCampaign("ClientCount"))})
        ' Method 1 given the campaign's MarketingListID lists its clients, the same two as the
        ' criteria chose.
        Assert.Equal({"Alpha", "Beta"}, Rows(Call30(iClient, 1, 1401, clsCampaign("MarketingListID"))).Select(Function(r) CStr(r("Name"))))
    End Sub

    <Fact>
    Public Sub EmailStepThatComesDueIsQueuedForItsClientsAndTheTextMessageStepWaits()
        ' The email step is dated yesterday, so the task managers find it due at once. The "T"
        ' step is dated 2099 and stays pending.
        Dim iClient As Integer = mclsServer.AddSession(1402, 42, "MKT2")
        Dim iAlpha As Integer = AddClient(1402, "Alpha", "Salem", "alpha@x.com")
        Dim iBeta As Integer = AddClient(1402, "Beta", "Salem", "beta@x.com")
        Assert.True(Bag(Call30(iClient, 5, 1402, "Renewals||1||||", iAlpha & "," & iBeta, "", _
            "E|" & Date.Today.AddDays(-1).ToString("yyyy-MM-dd") & "|Renewal|0|Your renewal|Time to renew~T|2099-01-01|Reminder||", _
            "", "A", 0)).GetBoolean())
        ' The list ID is read back by name, since the add answers only a boolean.
        Dim iListID As Integer = CInt(Rows(Call30(iClient, 31, 1402, "Renewals")).Single()("MarketingListID"))

        ' The MktTask row is written by the running task managers, not by the call above.
        ' WaitForRow therefore polls for it instead of reading once.
        Dim clsTask As Dictionary(Of String, Object) = WaitForRow("Agency", "SELECT * FROM MktTask WHERE MarketingListID = @ID AND Status = 1", iListID)
        ' OwnerIDList joins "ID~Name~C" per client with "|", and RolodexValueList joins their
        ' emails with ";". Both keep client order, so Alpha comes before Beta.
        Assert.Equal({"E", iAlpha & "~Alpha~C|" & iBeta & "~Beta~C", "alpha@x.com;beta@x.com"}, {clsTask("TaskType"), clsTask("OwnerIDList"), clsTask("RolodexValueList")})
        ' The email send is also queued as a PMRequest in the system catalog under the session's
        ' employee, 42.
        Assert.NotNull(mclsServer.Row("PHXSYS", "SELECT * FROM PMRequest WHERE FunctionName = 'SELRENORTasks.CSendEmailTask' AND EmployeeID = 42"))
        ' The campaign's reminders are its tasks not yet run.
        Assert.Equal({"T"}, Rows(Call30(iClient, 30, 1402, iListID)).Select(Function(r) CStr(r("TaskType"))))
    End Sub

    <Fact>
    Public Sub CampaignChangeReplacesItsClientsAndDeleteRemovesIt()
        ' This campaign has no steps, so its clients need no email addresses.
        Dim iClient As Integer = mclsServer.AddSession(1403, 43, "MKT3")
        Dim iAlpha As Integer = AddClient(1403, "Alpha", "Troy", Nothing)
        Dim iBeta As Integer = AddClient(1403, "Beta", "Troy", Nothing)
        ' An add with empty header fields and empty steps still succeeds and lists both clients.
        Assert.True(Bag(Call30(iClient, 5, 1403, "Fall||1||||", iAlpha & "," & iBeta, "", "", "", "A", 0)).GetBoolean())
        Dim iListID As Integer = CInt(Rows(Call30(iClient, 31, 1403, "Fall")).Single()("MarketingListID"))

        ' Mode "U" with the list ID replaces the client list: only Beta is sent, so Alpha must no
        ' longer be a member.
        Assert.True(Bag(Call30(iClient, 5, 1403, "Fall||1||||", CStr(iBeta), "", "", "", "U", iListID)).GetBoolean())
        ' Method 7 with item ID 0 lists all of the campaign's items. Single proves that the change
        ' left exactly one, Beta.
        Dim clsItem = Rows(Call30(iClient, 7, 1403, iListID, 0)).Single()
        Assert.Equal("Beta", clsItem("Name"))
        ' A to-do step's note is recorded on the campaign's client; an unknown client changes nothing.
        Assert.True(Bag(Call30(iClient, 6, 1403, clsItem("MarketingListItemID"), 77)).GetBoolean())
        ' Item ID 0 matches no campaign client, so method 6 answers False and records nothing.
        Assert.False(Bag(Call30(iClient, 6, 1403, 0, 77)).GetBoolean())
        ' Method 7 with a specific item ID returns that item alone, now carrying the note ID 77
        ' set just above.
        Assert.Equal(77, CInt(Rows(Call30(iClient, 7, 1403, iListID, clsItem("MarketingListItemID"))).Single()("NoteID")))

        ' The first "D" deletes the campaign. The repeat answers False because nothing is left to
        ' delete, and the name search then finds nothing.
        Assert.True(Bag(Call30(iClient, 5, 1403, "", "", "", "", "", "D", iListID)).GetBoolean())
        Assert.False(Bag(Call30(iClient, 5, 1403, "", "", "", "", "", "D", iListID)).GetBoolean())
        Assert.Empty(Rows(Call30(iClient, 31, 1403, "Fall")))
    End Sub

    <Fact>
    Public Sub ImportMakesAProfileOfEachRowAndIsUndoneByItsHistory()
        Dim iClient As Integer = mclsServer.AddSession(1404, 44, "MKT4")
        ' The type and status are given names unique to this entity. That lets Single pick them
        ' out of lookup lists that other tests share.
        mclsServer.Execute("Agency", "INSERT INTO ProfileType (ProfileClassID, Description) VALUES (1, 'Prospect1404')")
        mclsServer.Execute("Agency", "INSERT INTO ProfileStatus (Description) VALUES ('Lead1404')")
        ' Method 19 with class 1 lists profile types, and method 18 lists profile statuses. The
        ' new rows' IDs are taken from those lists, not from the inserts.
        Dim iTypeID As Integer = CInt(Rows(Call30(iClient, 19, 1404, 1)).Single(Function(r) CStr(r("Description")) = "Prospect1404")("ProfileTypeID"))
        Dim iStatusID As Integer = CInt(Rows(Call30(iClient, 18, 1404)).Single(Function(r) CStr(r("Description")) = "Lead1404")("ProfileStatusID"))

        ' Method 24 saves field criteria for the import table, as comma-separated "source=field"
        ' pairs. The right-hand side is the profile field, and the import table is then filled
        ' under those field names (FName, LName, City).
        Assert.True(Bag(Call30(iClient, 24, 1404, "MktImp1404", "First=FName,Last=LName,Town=City")).GetBoolean())
        ' Method 25 runs its two arguments as one insert and answers the rows affected. That gives
        ' 2, one of them Bob with a NULL city.
        Assert.Equal(2, Bag(Call30(iClient, 25, 1404, "INSERT INTO MktImp1404 (FName, LName, City)", _
            "VALUES ('Ann', 'Lee', 'Dover'), ('Bob', 'Ray', NULL)")).GetLong())
        ' Method 21 checks the import table before the import. The 1405 test shows it refusing
        ' rows that have no name.
        Assert.True(Bag(Call30(iClient, 21, 1404, "MktImp1404")).GetBoolean())
        ' Method 27 turns each import row into a profile of class 1 with the given type and
        ' status, recorded against one import history.
        Assert.True(Bag(Call30(iClient, 27, 1404, "MktImp1404", 1, iTypeID, iStatusID)).GetBoolean())

        ' Method 8 lists the import histories; the single one names the table and counts both
        ' rows.
        Dim clsHistory = Rows(Call30(iClient, 8, 1404)).Single()
        Assert.Equal({"MktImp1404", "2"}, {CStr(clsHistory("TableName")), CStr(clsHistory("RecordCount"))})
        ' The imported profiles are found by their MktImportHistoryID and joined to their address
        ' for the city.
        Dim clsAnn As Dictionary(Of String, Object) = mclsServer.Row("Agency", "SELECT P.*, A.City FROM Profile P " & _
            "JOIN Address A ON A.ProfileID = P.ProfileID WHERE P.MktImportHistoryID = @ID", "@ID", clsHistory("MktImportHistoryID"))
        ' The profile name is the first and last name joined by a space ("Ann" and "Lee" give "Ann
        ' Lee"), and the type and status are those passed to the import.
        Assert.Equal({"Ann Lee", "Dover", CStr(iTypeID), CStr(iStatusID)}, _
            {CStr(clsAnn("Name")), CStr(clsAnn("City")), CStr(clsAnn("ProfileTypeID")), CStr(clsAnn("ProfileStatusID"))})

        ' Method 9 counts the history's profiles still present: 2 before the undo and 0 after it.
        Assert.Equal(2, Bag(Call30(iClient, 9, 1404, clsHistory("MktImportHistoryID"))).GetLong())
        ' Method 10 undoes the import, deleting its profiles and reporting the DeletedCount, 2.
        Assert.Equal(2, CInt(Rows(Call30(iClient, 10, 1404, clsHistory("MktImportHistoryID"))).Single()("DeletedCount")))
        Assert.Equal(0, Bag(Call30(iClient, 9, 1404, clsHistory("MktImportHistoryID"))).GetLong())
        ' Method 23 removes the table's criteria, as the empty MktImportCriteria lookup that
        ' follows confirms.
        Assert.True(Bag(Call30(iClient, 23, 1404, "MktImp1404")).GetBoolean())
        Assert.Null(mclsServer.Row("Agency", "SELECT * FROM MktImportCriteria WHERE TableName = 'MktImp1404'"))
    End Sub

    <Fact>
    Public Sub ImportOfARowWithoutANameIsRefused()
        Dim iClient As Integer = mclsServer.AddSession(1405, 45, "MKT5")
        ' Only LName carries a name here, so the second row, whose LName is NULL, has no name at
        ' all.
        Call30(iClient, 24, 1405, "MktImp1405", "Surname=LName,Town=City")
        Call30(iClient, 25, 1405, "INSERT INTO MktImp1405 (LName, City)", "VALUES ('Lee', 'Dover'), (NULL, 'Troy')")

        ' The refusal counts the nameless rows: of the two rows, only (NULL, 'Troy') lacks one,
        ' giving "1 row(s)".
        Assert.Contains("1 row(s) of the import table have no name.", ServerFixture.ErrorText(Call30(iClient, 21, 1405, "MktImp1405")))
        ' "Town" is not an accepted profile field on the right-hand side, so method 24 refuses the
        ' criteria.
        Assert.Contains("must be among the fields", ServerFixture.ErrorText(Call30(iClient, 24, 1405, "MktImp1405b", "Town=Town")))
    End Sub

    <Fact>
    Public Sub ImportCriteriaSavedUnderATakenNameOverwritesItsNamesake()
        Dim iClient As Integer = mclsServer.AddSession(1406, 46, "MKT6")
        ' Two criteria are saved without a name, so both appear in the unnamed listing below.
        Call30(iClient, 24, 1406, "MktImp1406a", "First=FName,Last=LName")
        Call30(iClient, 24, 1406, "MktImp1406b", "Name,Town=City,EMail=Email")
        ' Method 11 with argument 1 lists both criteria here. After the overwrite it lists only
        ' one.
        Dim clsUnsaved = Rows(Call30(iClient, 11, 1406, 1))
        Dim iFirst As Integer = CInt(clsUnsaved.Single(Function(r) CStr(r("TableName")) = "MktImp1406a")("MktImportCriteriaID"))
        Dim iSecond As Integer = CInt(clsUnsaved.Single(Function(r) CStr(r("TableName")) = "MktImp1406b")("MktImportCriteriaID"))
        ' Method 15 lists a criteria's pairs in the order given, and the bare "Name" is stored as
        ' Name=Name.
        Assert.Equal({"Name=Name", "Town=City", "EMail=Email"}, _
            Rows(Call30(iClient, 15, 1406, iSecond)).Select(Function(r) r("ImportFieldName") & "=" & r("FieldName")))

        ' Method 13 gives the first criteria the name "Layout", so the second is about to be saved
        ' under a taken name.
        Assert.True(Bag(Call30(iClient, 13, 1406, iFirst, "Layout")).GetBoolean())
        ' Method 26 reports, for the name and the second criteria, one criteria already under
        ' "Layout" (NameCount 1) and the second criteria's three fields (FieldCount 3).
        Dim clsCounts = Rows(Call30(iClient, 26, 1406, "Layout", iSecond)).Single()
        Assert.Equal({1, 3}, {CInt(clsCounts("NameCount")), CInt(clsCounts("FieldCount"))})
        ' Method 22 saves the second criteria under "Layout" even though the first already holds
        ' that name.
        Assert.True(Bag(Call30(iClient, 22, 1406, iSecond, "Layout")).GetBoolean())
        ' After method 14, the listing holds only the second criteria under "Layout"; its
        ' namesake, the first, no longer appears.
        Assert.True(Bag(Call30(iClient, 14, 1406)).GetBoolean())

        Dim clsSaved = Rows(Call30(iClient, 11, 1406, 1)).Single()
        Assert.Equal({CStr(iSecond), "Layout"}, {CStr(clsSaved("MktImportCriteriaID")), CStr(clsSaved("CriteriaName"))})
        ' Method 20 reads the saved criteria's map; City still comes from the source label Town.
        Assert.Equal("Town", Rows(Call30(iClient, 20, 1406, iSecond)).Single(Function(r) CStr(r("FieldName")) = "City")("ImportFieldName"))
    End Sub

    <Fact>
    Public Sub CampaignAddOfTheRecordsetsAddsAnEmptyCampaignToTheEntity()
        Dim iClient As Integer = mclsServer.AddSession(1408, 48, "MKT8")
        ' The schedule recordset only supplies a recordset value. The same object fills all five
        ' recordset arguments of method 4.
        Dim rs As ADODB.Recordset = Schedule(1, 0, 0, 0, Date.Today, False)

        Assert.True(Bag(Call30(iClient, 4, 1408, rs, rs, rs, rs, rs)).GetBoolean())
        ' The add is checked straight in the catalog: entity 1408 holds exactly one campaign.
        Assert.Equal(1, CInt(mclsServer.Row("Agency", "SELECT COUNT(*) AS N FROM MarketingList WHERE EntityID = 1408")("N")))
    End Sub

    <Fact>
    Public Sub UnknownMarketingMethodIsRefused()
        Dim iClient As Integer = mclsServer.AddSession(1407, 47, "MKT7")
        ' The refusal names object times 1000 plus the method: 30 × 1000 + 99 = 30099.
        Assert.Contains("Not implemented MethodRef: 30099", ServerFixture.ErrorText(Call30(iClient, 99, 1407)))
    End Sub

#End Region

#Region " Reports "

    <Fact>
    Public Sub ShippedClientListIsListedAndRunOverTheEntitysClients()
        Dim iClient As Integer = mclsServer.AddSession(1410, 50, "RPT1")
        ' Iota is in Salem too but belongs to entity 1411. The report therefore has to limit
        ' itself to the session's entity as well as to the city.
        AddClient(1410, "Zeta", "Salem", Nothing)
        AddClient(1410, "Eta", "Salem", Nothing)
        AddClient(1411, "Iota", "Salem", Nothing)
        ' Method 13 lists the report categories; "Clients" is found by its description.
        Dim iCategoryID As Integer = CInt(Rows(Send(iClient, 37, 13, 1410)).Single(Function(r) CStr(r("Description")) = "Clients")("RptCategoryID"))
        ' Method 14 lists a category's reports; the first one is run below.
        Dim iReportID As Integer = CInt(Rows(Send(iClient, 37, 14, 1410, iCategoryID)).First()("RptReportListID"))

        ' Method 22 runs a report from a long positional argument list, mostly empty here. The
        ' criteria text is the second value after the report ID, and the result is a collection of
        ' recordsets.
        Dim clsReports As Collection = Bag(Send(iClient, 37, 22, 1410, iReportID, "City = 'Salem'", "", "", "", Nothing, Nothing, _
            Nothing, Nothing, Nothing, 0, 0, Nothing, Nothing, 0S, 0, 0, 0, False, "", "", "", "", 0, 0, 0, 0, "")).GetRSCollection()

        ' The rows come back as Eta then Zeta, sorted by name rather than in the order the clients
        ' were added.
        Assert.Equal({"Eta", "Zeta"}, ServerFixture.Rows(CType(clsReports(1), ADODB.Recordset)).Select(Function(r) CStr(r("Name"))))
    End Sub

    <Fact>
    Public Sub ReportFiltersOnTheCompanyStatusTransactionAndLOBListsAndTheChanges()
        Dim iClient As Integer = mclsServer.AddSession(1416, 57, "RPT7")
        ' The select renames Policy columns to the names the report's filters work on. Premium
        ' feeds both DollarChange and PercentChangeNetPrem.
        Dim iReportID As Integer = AddReport("Changes 1416", "SELECT * FROM (SELECT PolicyNo, CompanyNAICID AS Group_ProfileID, " & _
            "Status AS StatusCode, Comments AS Description, LOBSubCode AS LOBCode, Premium AS DollarChange, " & _
            "Premium AS PercentChangeNetPrem FROM Policy WHERE EntityID = @EntityID) P")
        ' A and H meet every filter; each of the others fails one.
        For Each oaPolicy As Object() In {New Object() {"A", 7, "A", "Insured's request", "AUTOP", 150}, New Object() {"B", 9, "A", "Renewal", "AUTOP", 150}, _
                New Object() {"C", 8, "C", "Renewal", "AUTOP", 150}, New Object() {"D", 8, "A", "Rewrite", "AUTOP", 150}, _
                New Object() {"E", 7, "A", "Renewal", "HOME", 150}, New Object() {"F", 8, "A", "Renewal", "AUTOP", 50}, _
                New Object() {"G", 8, "A", "Renewal", "AUTOP", 600}, New Object() {"H", 8, "A", "Renewal", "AUTOP", 200}}
            ' Each policy gets a number unique to this test ("CHG1416" plus its letter) and no
            ' client (ID 0).
            mclsServer.Execute("Agency", "INSERT INTO Policy (Client_ProfileID, EntityID, PolicyNo, CompanyNAICID, Status, Comments, LOBSubCode, Premium) " & _
                "VALUES (0, 1416, @No, @Company, @Status, @Description, @LOB, @Premium)", "@No", "CHG1416" & CStr(oaPolicy(0)), _
                "@Company", oaPolicy(1), "@Status", oaPolicy(2), "@Description", oaPolicy(3), "@LOB", oaPolicy(4), "@Premium", oaPolicy(5))
        Next

        ' The filters are company in (7, 8), status 'A', the two descriptions, LOB 'AUTOP', and
        ' the two "$$" conditions. Both premium aliases hold Premium, so together they require 100
        ' ≤ premium < 500. B fails on company 9, C on its status, D on "Rewrite", E on HOME, F on
        ' 50 and G on 600.
        Dim clsReports As Collection = Bag(Send(iClient, 37, 22, 1416, iReportID, "", "", "(7, 8)", "('A')", Nothing, Nothing, _
            Nothing, Nothing, Nothing, 0, 0, Nothing, Nothing, 0S, 0, 0, 0, False, "('Insured''s request', 'Renewal')", "('AUTOP')", _
            "$$ >= 100", "$$ < 500", 0, 0, 0, 0, "")).GetRSCollection()

        ' Only A and H remain, in PolicyNo order, since AddReport gives every report 'ORDER BY 1'
        ' and PolicyNo is the first column.
        Assert.Equal({"CHG1416A", "CHG1416H"}, ServerFixture.Rows(CType(clsReports(1), ADODB.Recordset)).Select(Function(r) CStr(r("PolicyNo"))))
    End Sub

    <Fact>
    Public Sub CriteriaSavedUnderANameMakeASavedReportOfTheCategory()
        Dim iClient As Integer = mclsServer.AddSession(1411, 51, "RPT2")
        ' The shipped "Client list" report is read straight from the catalog, with its category.
        Dim clsReport = mclsServer.Row("Agency", "SELECT RptReportListID, RptCategoryID FROM RptReportList WHERE ReportName = 'Client list'")
        Dim iReportID As Integer = CInt(clsReport("RptReportListID")), iCategoryID As Integer = CInt(clsReport("RptCategoryID"))
        ' Method 3 lists the report's filters; the City filter's ID is used to save criteria
        ' below.
        Dim iFilterID As Integer = CInt(Rows(Send(iClient, 37, 3, 1411, iReportID)).Single(Function(r) CStr(r("FieldName")) = "City")("RptReportFilterID"))
        ' The '=' operator's ID comes from RptOperatorList, so the saved criteria name a real
        ' operator.
        Dim iEqualID As Integer = CInt(mclsServer.Scalar("SELECT RptOperatorListID FROM RptOperatorList WHERE Operator = '='"))

        ' Method 5 saves the criteria under "Salem clients" and answers the new saved report's
        ' row. Its filter, operator and value are passed by position.
        Dim iSavedID As Integer = CInt(Rows(Send(iClient, 37, 5, 1411, iReportID, "City = 'Salem'", "Salem clients", "", 0S, iFilterID, iEqualID, _
            "Salem", "", "", "", "")).Single()("RptReportListID"))
        ' The category now lists both reports: the shipped one first, then the saved one.
        Assert.Equal({"Client list", "Salem clients"}, Rows(Send(iClient, 37, 14, 1411, iCategoryID)).Select(Function(r) CStr(r("ReportName"))))
        ' Method 4 reads the saved report's criteria back, with its field, operator, value and
        ' criteria text.
        Dim clsCriteria = Rows(Send(iClient, 37, 4, 1411, iSavedID)).Single()
        Assert.Equal({"City", "=", "Salem", "City = 'Salem'"}, {clsCriteria("FieldName"), clsCriteria("Operator"), clsCriteria("Value1"), clsCriteria("ReportCriteria")})
        ' A saved report is filtered on its parent's fields.
        Assert.Contains(Rows(Send(iClient, 37, 3, 1411, iSavedID)), Function(r) CInt(r("RptReportFilterID")) = iFilterID)

        ' Method 6 deletes the saved report, and the category is back to the shipped report alone.
        Assert.True(Bag(Send(iClient, 37, 6, 1411, iSavedID)).GetBoolean())
        Assert.Equal({"Client list"}, Rows(Send(iClient, 37, 14, 1411, iCategoryID)).Select(Function(r) CStr(r("ReportName"))))
    End Sub

    <Fact>
    Public Sub ReportSettingsFollowTheirIndicatorsAndTheEmployeesPrintSettings()
        Dim iClient As Integer = mclsServer.AddSession(1412, 52, "RPT3")
        Dim iReportID As Integer = AddReport("Settings 1412", "SELECT 1 AS One")
        ' The RPX name lets method 12 find this report's settings by name rather than by ID.
        mclsServer.Execute("Agency", "UPDATE RptReportList SET RPXName = 'rpt1412' WHERE RptReportListID = @ID", "@ID", iReportID)
        ' There are three print settings: one with no employee, and one each for employees 52 and
        ' 53.
        mclsServer.Execute("Agency", "INSERT INTO RptPrintSetting (RptReportListID, EmployeeID, PrinterName) VALUES (@ID, NULL, 'Default'), " & _
            "(@ID, 52, 'Mine'), (@ID, 53, 'Theirs')", "@ID", iReportID)

        ' Method 17 sets MonthEndInd from the text "True", and method 18 sets HideDetailsInd from
        ' "1". IncludeYEEntriesInd is left untouched and reads False.
        Assert.True(Bag(Send(iClient, 37, 17, 1412, iReportID, "True")).GetBoolean())
        Assert.True(Bag(Send(iClient, 37, 18, 1412, iReportID, "1")).GetBoolean())
        Dim clsSettings = Rows(Send(iClient, 37, 12, 1412, "rpt1412")).Single()
        Assert.Equal({True, True, False}, {CBool(clsSettings("MonthEndInd")), CBool(clsSettings("HideDetailsInd")), CBool(clsSettings("IncludeYEEntriesInd"))})
        ' The text "False" clears MonthEndInd again, as method 10's read of the report shows.
        Send(iClient, 37, 17, 1412, iReportID, "False")
        Assert.False(CBool(Rows(Send(iClient, 37, 10, 1412, iReportID)).Single()("MonthEndInd")))

        ' Method 1 answers the session employee's own setting: employee 52 gets "Mine".
        Assert.Equal("Mine", Rows(Send(iClient, 37, 1, 1412, iReportID, "")).Single()("PrinterName"))
        ' Employee 54 has no setting of its own for the report, so it gets the setting whose
        ' EmployeeID is NULL.
        Dim iOther As Integer = mclsServer.AddSession(1413, 54, "RPT4")
        Assert.Equal("Default", Rows(Send(iOther, 37, 1, 1412, iReportID, "")).Single()("PrinterName"))
    End Sub

    <Fact>
    Public Sub StatementOfAccountListsTheClientsItemsOfTheDatesAndReconciliationTotalsAProducer()
        Dim iClient As Integer = mclsServer.AddSession(1414, 55, "RPT5")
        Dim iProfileID As Integer = AddClient(1414, "Omega", "Salem", Nothing)
        ' Items of 100 (paid), 50 and 70, with the producer's commission on each posted in group 1414.
        For Each oaItem As Object() In {New Object() {#3/1/2024#, 100, 100}, New Object() {#3/15/2024#, 50, 0}, New Object() {#5/1/2024#, 70, 0}}
            ' Each item is an open AR row of the client, a payment applied against it, and a
            ' commission for producer 55 posted in group 1414 on the item's date.
            mclsServer.Execute("Agency", "INSERT INTO ActAROpen (EntityID, ClientID, TypeRef, TrnDt, Amount, EnteredDt) " & _
                "VALUES (1414, @ID, 'IN', @TrnDt, @Amount, @TrnDt); " & _
                "INSERT INTO ActARApply (EntityID, ActAROpenID, Amount, ApplyDt) VALUES (1414, SCOPE_IDENTITY(), @Paid, @TrnDt); " & _
                "INSERT INTO ActProducerComm (EntityID, ProducerID, ActARSaleID, Amount, PostGrp, PostDt) VALUES (1414, 55, 0, @Amount, 1414, @TrnDt)", _
                "@ID", iProfileID, "@TrnDt", oaItem(0), "@Amount", oaItem(1), "@Paid", oaItem(2))
        Next

        ' Method 2 with March dates and False lists both March items (100 and 50). The May item of
        ' 70 falls outside the range.
        Dim clsAll = Rows(Send(iClient, 37, 2, 1414, #3/1/2024#, #3/31/2024#, iProfileID, False, 0))
        Assert.Equal({100D, 50D}, clsAll.Select(Function(r) CDec(r("Amount"))))
        ' With True, the 100 item, fully paid, drops out and leaves only the 50 still owed.
        Assert.Equal({50D}, Rows(Send(iClient, 37, 2, 1414, #3/1/2024#, #3/31/2024#, iProfileID, True, 0)).Select(Function(r) CDec(r("Amount"))))

        ' Method 11 for group 1414 up to April 30 counts the commissions posted by then: 100 + 50
        ' = 150 over 2 items. The 70 posted on May 1 is left out.
        Dim clsProducer = Rows(Send(iClient, 37, 11, 1414, 1414, #4/30/2024#)).Single()
        Assert.Equal({"2", "150"}, {CStr(clsProducer("ItemCount")), CDec(clsProducer("Amount")).ToString("0")})
    End Sub

    <Fact>
    Public Sub ReportFailuresAnswerTheirMessage()
        Dim iClient As Integer = mclsServer.AddSession(1415, 56, "RPT6")

        ' "BOM" resolves to the first of the current month: on the 17th, AddDays(-17 + 1) steps
        ' back 16 days to the 1st.
        Assert.Equal(Date.Today.AddDays(-Date.Today.Day + 1), CDate(Rows(Send(iClient, 37, 8, 1415, "BOM")).Single()("ResolvedDt")))
        ' Text that no date rule resolves gives this error, not a date.
        Assert.StartsWith("Failed to Resolve the Date Text.", ServerFixture.ErrorText(Send(iClient, 37, 8, 1415, "someday")))
        ' A report whose select names NoSuchColumn fails when it is run, and the error starts with
        ' the run-failure message.
        Assert.StartsWith("Failed to Run the Report.", ServerFixture.ErrorText(Send(iClient, 37, 22, 1415, _
            AddReport("Broken 1415", "SELECT NoSuchColumn FROM Profile"), "", "", "", "", Nothing, Nothing, Nothing, Nothing, Nothing, 0, 0, _
            Nothing, Nothing, 0S, 0, 0, 0, False, "", "", "", "", 0, 0, 0, 0, "")))
        ' Object 37 is refused in the same way: 37 × 1000 + 99 = 37099.
        Assert.Equal("Not implemented MethodRef: 37099", ServerFixture.ErrorText(Send(iClient, 37, 99, 1415)))
    End Sub

#End Region

#Region " Desktop "

    <Fact>
    Public Sub DesktopAnswersTheEmployeesPanelsThenItsPreferences()
        Dim iClient As Integer = mclsServer.AddSession(1420, 60, "DSK1")
        ' Employee 61's panel must not appear, and employee 60's panels are out of insertion order
        ' so the sort can be checked.
        mclsServer.Execute("Agency", "INSERT INTO DSKPanel (EmployeeID, PanelName, SortOrder) VALUES (60, 'Calendar', 2), (60, 'To-Do', 1), (61, 'Other', 1)")
        mclsServer.Execute("Agency", "INSERT INTO DSKUserPreference (EmployeeID, PreferenceName, PreferenceValue) VALUES (60, 'Theme', 'Dark')")

        ' Method 7 answers two recordsets: the employee's panels first, then its preferences.
        Dim clsSets As Collection = Bag(Send(iClient, 29, 7, 1420)).GetRSCollection()
        ' The panels come back by SortOrder, To-Do (1) before Calendar (2).
        Assert.Equal({"To-Do", "Calendar"}, ServerFixture.Rows(CType(clsSets(1), ADODB.Recordset)).Select(Function(r) CStr(r("PanelName"))))
        Assert.Equal("Dark", ServerFixture.Rows(CType(clsSets(2), ADODB.Recordset)).Single()("PreferenceValue"))
    End Sub

    <Fact>
    Public Sub ListQuerySavedAndSharedReachesTheOtherEmployee()
        Dim iClient As Integer = mclsServer.AddSession(1421, 62, "DSK2")
        Dim iOther As Integer = mclsServer.AddSession(1422, 63, "DSK3")
        ' Method 25 saves a list query for the session's employee and answers its row. The ID is
        ' narrowed to Short because methods 26 and 27 take it as an integer.
        Dim iQueryID As Integer = CInt(Rows(Send(iClient, 29, 25, 1421, 0S, "Renewals due", 1S, "30", "C")).Single()("LSTQueryCustomerID"))
        ' Employee 63 saves a query of the same display name. Method 5 must still list just one
        ' for employee 62.
        Send(iOther, 29, 25, 1421, 0S, "Renewals due", 0S, "", "C")
        Assert.Equal({"Renewals due"}, Rows(Send(iClient, 29, 5, 1421)).Select(Function(r) CStr(r("DisplayName"))))

        ' Of the IDs "63,64", method 26 answers only 63, the employee that saved a query of the
        ' same display name just above.
        Assert.Equal({63}, Rows(Send(iClient, 29, 26, 1421, CShort(iQueryID), "63,64")).Select(Function(r) CInt(r("EmployeeID"))))
        ' Method 27 shares the query with the listed employees, in mode "S".
        Assert.True(Bag(Send(iClient, 29, 27, 1421, CShort(iQueryID), "63,64", "S")).GetBoolean())
        ' The other employee's method 29 listing now holds the shared query, with its value "30".
        Dim clsShared = Rows(Send(iOther, 29, 29, 1421, 0S)).Single()
        Assert.Equal({CStr(iQueryID), "30"}, {CStr(clsShared("LSTQueryCustomerID")), CStr(clsShared("Values"))})
    End Sub

    <Fact>
    Public Sub CompanyMessageConvertedToANoteOfTheClientThenCleared()
        Dim iClient As Integer = mclsServer.AddSession(1423, 64, "DSK4")
        ' The company message is a Note flagged CompanyMsgInd with one history row for its
        ' content.
        mclsServer.Execute("Agency", "INSERT INTO Note (EntityID, SubTitle, CompanyMsgInd, AddedTS) VALUES (1423, 'Closed Friday', 1, GETUTCDATE()); " & _
            "INSERT INTO NoteHistory (NoteID, Content, AddedTS) VALUES (SCOPE_IDENTITY(), 'Office closed', GETUTCDATE())")
        ' Method 30 finds company messages by text; "Closed" matches the subtitle.
        Dim iMessageID As Integer = CInt(Rows(Send(iClient, 29, 30, 1423, "Closed")).Single()("NoteID"))
        Dim iOwnerID As Integer = AddClient(1423, "Delta", "Salem", Nothing)

        ' Method 8 copies the message into a new note of the client and answers the new note's ID.
        Dim iNoteID As Integer = Bag(Send(iClient, 29, 8, 1423, iMessageID, iOwnerID, 0, 3)).GetLong()
        Dim clsNote = Rows(Send(iClient, 29, 22, 1423, iNoteID)).Single()
        ' The note takes the message's subtitle as its title, the client as owner, and the
        ' session's employee (64) as its adder.
        Assert.Equal({"Closed Friday", CStr(iOwnerID), "64"}, {CStr(clsNote("Title")), CStr(clsNote("OwnerID")), CStr(clsNote("Added_EmployeeID"))})
        ' The note's owner is what a search resolves it to.
        Assert.Equal(iOwnerID, CInt(Rows(Send(iClient, 29, 24, 1423, iNoteID, "NOTE")).Single()("OwnerID")))

        ' Method 9 clears the message, and the search with empty text then finds no company
        ' message left in the entity.
        Assert.True(Bag(Send(iClient, 29, 9, 1423, iMessageID)).GetBoolean())
        Assert.Empty(Rows(Send(iClient, 29, 30, 1423, "")))
    End Sub

    <Fact>
    Public Sub GenericFormWithoutACaptionIsFiledAsAnUnnamedFormOfTheClient()
        Dim iClient As Integer = mclsServer.AddSession(1429, 71, "DSK10")
        Dim iOwnerID As Integer = AddClient(1429, "Mu", "Salem", Nothing)
        ' Method 17 answers a new XSet for "AUTOP" as bytes, which are saved back below.
        Dim bytaXSet() As Byte = Bag(Send(iClient, 29, 17, 1429, "AUTOP")).GetByteArray()
        ' The document store's medium, as the library tests make it (4, 7).
        mclsServer.Send(iClient, False, ServerFixture.Method(4, 7, IO.Path.Combine(mclsServer.AgencyFolder, "media"), "Library", 1))

        ' The new XSet saved (method 21) with a form template of no Caption property, as a document of the client.
        Dim iXSetID As Integer = Bag(Send(iClient, 29, 21, 1429, bytaXSet, "<FORM/>", iOwnerID, "<FORM><PROPERTY name=""Width"" value=""10""></PROPERTY></FORM>", "", 0, False, 0)).GetLong()
        ' Without a Caption, the document's file name is "UNNAMED ACORD FORM" + the XSet ID +
        ' ".xst"; an ID of 12 would give "UNNAMED ACORD FORM12.xst".
        Assert.Equal("UNNAMED ACORD FORM" & iXSetID & ".xst", CStr(mclsServer.Scalar("SELECT FileName FROM TFDocument WHERE OwnerID = @ID", "@ID", iOwnerID)))
    End Sub

    <Fact>
    Public Sub ClientTreeAndQuickViewShowItsPeoplePoliciesAndClaims()
        Dim iClient As Integer = mclsServer.AddSession(1424, 65, "DSK5")
        Dim iOwnerID As Integer = AddClient(1424, "Kappa", "Salem", Nothing)
        ' A class 9 profile under the client, found in the tree's second recordset.
        mclsServer.Execute("Agency", "INSERT INTO Profile (ProfileClassID, ParentProfileID, Name) VALUES (9, @ID, 'Kim Kappa')", "@ID", iOwnerID)
        ' K-1 expires next year and K-0 expired last year, so the two views can be told apart by
        ' which policies they show.
        Dim iActive As Integer = AddPolicy(iOwnerID, "K-1", Date.Today.AddYears(1))
        AddPolicy(iOwnerID, "K-0", Date.Today.AddYears(-1))
        Dim iClaimID As Integer = AddClaim(iActive, "C-1424")

        ' Method 23 for a "C" owner answers four recordsets. The second holds the child profile,
        ' the third only the unexpired policy K-1, and the fourth the claim on it.
        Dim clsTree As Collection = Bag(Send(iClient, 29, 23, 1424, "C", iOwnerID)).GetRSCollection()
        Assert.Equal(4, clsTree.Count)
        Assert.Equal("Kim Kappa", ServerFixture.Rows(CType(clsTree(2), ADODB.Recordset)).Single()("Name"))
        Assert.Equal("K-1", ServerFixture.Rows(CType(clsTree(3), ADODB.Recordset)).Single()("PolicyNo"))
        Assert.Equal(iClaimID, CInt(ServerFixture.Rows(CType(clsTree(4), ADODB.Recordset)).Single()("PolClaimID")))

        ' Method 6 for "CLIENT" answers several recordsets. The second carries the address and the
        ' fourth both policies, K-1 first.
        Dim clsView As Collection = Bag(Send(iClient, 29, 6, 1424, iOwnerID, "CLIENT", 0)).GetRSCollection()
        Assert.Equal("Salem", ServerFixture.Rows(CType(clsView(2), ADODB.Recordset)).Single()("City"))
        Assert.Equal({"K-1", "K-0"}, ServerFixture.Rows(CType(clsView(4), ADODB.Recordset)).Select(Function(r) CStr(r("PolicyNo"))))
        ' A view type other than the known ones is refused with this message.
        Assert.Contains("Unknown view type.", ServerFixture.ErrorText(Send(iClient, 29, 6, 1424, iOwnerID, "PLANET", 0)))
    End Sub

    <Fact>
    Public Sub ClaimIsReadWithItsContactsAndPaymentsMarkedInWorkAndDeleted()
        Dim iClient As Integer = mclsServer.AddSession(1425, 66, "DSK6")
        ' The client and policy are made in one line; only the policy ID is kept.
        Dim iPolicyID As Integer = AddPolicy(AddClient(1425, "Lambda", "Salem", Nothing), "L-1", Date.Today.AddYears(1))
        Dim iClaimID As Integer = AddClaim(iPolicyID, "C-1425")
        mclsServer.Execute("Agency", "INSERT INTO PolClaimContact (PolClaimID, ContactName) VALUES (@ID, 'Adjuster')", "@ID", iClaimID)
        mclsServer.Execute("Agency", "INSERT INTO PolClaimPayment (PolClaimID, Payee, Amount) VALUES (@ID, 'Body shop', 900)", "@ID", iClaimID)
        Dim iPaymentID As Integer = CInt(mclsServer.Row("Agency", "SELECT PolClaimPaymentID FROM PolClaimPayment WHERE PolClaimID = @ID", "@ID", iClaimID)("PolClaimPaymentID"))
        ' Two detail lines, so method 14 has to pick by coverage; COLL is 800.
        mclsServer.Execute("Agency", "INSERT INTO PolClaimPaymentDetail (PolClaimPaymentID, Coverage, Amount) VALUES (@ID, 'COLL', 800), (@ID, 'RREIM', 100)", "@ID", iPaymentID)

        ' Methods 10 to 14 read in a chain: the policy, its claims, the claim's contacts, its
        ' payments, then one payment's detail by coverage.
        Assert.Equal("L-1", Rows(Send(iClient, 29, 10, 1425, iPolicyID)).Single()("PolicyNo"))
        Assert.Equal("C-1425", Rows(Send(iClient, 29, 11, 1425, 0, iPolicyID)).Single()("ClaimCode"))
        Assert.Equal("Adjuster", Rows(Send(iClient, 29, 12, 1425, 0, iClaimID)).Single()("ContactName"))
        Assert.Equal("Body shop", Rows(Send(iClient, 29, 13, 1425, 0, iClaimID)).Single()("Payee"))
        Assert.Equal(800D, CDec(Rows(Send(iClient, 29, 14, 1425, iPaymentID, "COLL")).Single()("Amount")))

        ' Method 33 marks the claim as in work, and WIPInd is then set in the catalog.
        Assert.True(Bag(Send(iClient, 29, 33, 1425, iClaimID)).GetBoolean())
        Assert.True(CBool(mclsServer.Row("Agency", "SELECT WIPInd FROM PolClaim WHERE PolClaimID = @ID", "@ID", iClaimID)("WIPInd")))
        ' Method 15 deletes the claim. The repeat answers False, and method 34 also answers False
        ' for the claim that is now gone.
        Assert.True(Bag(Send(iClient, 29, 15, 1425, iClaimID)).GetBoolean())
        Assert.False(Bag(Send(iClient, 29, 15, 1425, iClaimID)).GetBoolean())
        Assert.False(Bag(Send(iClient, 29, 34, 1425, iClaimID)).GetBoolean())
    End Sub

    <Fact>
    Public Sub EmployeesCampaignsAreThoseItAddedOrIsAssignedTo()
        Dim iClient As Integer = mclsServer.AddSession(1426, 67, "DSK7")
        ' The four lists differ in adder (67 or 68) and ActiveInd, so each is kept or dropped for
        ' one reason.
        For Each oaList As Object() In {New Object() {"Mine", 67, 1}, New Object() {"Others", 68, 1}, New Object() {"Old", 67, 0}, New Object() {"Assigned", 68, 1}}
            mclsServer.Execute("Agency", "INSERT INTO MarketingList (EntityID, Name, ActiveInd, Added_EmployeeID, AddedDt) VALUES (1426, @Name, @Active, @EmployeeID, GETDATE())", _
                "@Name", oaList(0), "@Active", oaList(2), "@EmployeeID", oaList(1))
        Next
        ' Employee 67 is assigned to "Assigned", which employee 68 added.
        mclsServer.Execute("Agency", "INSERT INTO MarketingListEmployee (MarketingListID, EmployeeID) SELECT MarketingListID, 67 FROM MarketingList " & _
            "WHERE EntityID = 1426 AND Name = 'Assigned'")

        ' With True, method 31 answers the active lists that employee 67 added or is assigned to.
        ' "Others", added by 68 and not assigned, is left out.
        Assert.Equal({"Assigned", "Mine"}, Rows(Send(iClient, 29, 31, 1426, True)).Select(Function(r) CStr(r("Name"))))
        ' With False it answers the inactive list, "Old".
        Assert.Equal({"Old"}, Rows(Send(iClient, 29, 31, 1426, False)).Select(Function(r) CStr(r("Name"))))
    End Sub

    <Fact>
    Public Sub DocumentPrintIsStampedAndLookupTableListsItsRows()
        Dim iClient As Integer = mclsServer.AddSession(1427, 68, "DSK8")
        ' The document row is made directly, with LastPrintedDt left empty.
        mclsServer.Execute("Agency", "INSERT INTO TFDocument (FileName, DocDesc, Ext, OwnerID, ObjectType, LastUpdatedDt) VALUES ('Print1427.pdf', '', 'pdf', 1427, 0, GETUTCDATE())")
        Dim iDocumentID As Integer = CInt(mclsServer.Row("Agency", "SELECT TFDocumentID FROM TFDocument WHERE FileName = 'Print1427.pdf'")("TFDocumentID"))

        ' Method 32 stamps the print. LastPrintedDt is waited for rather than read at once.
        Assert.True(Bag(Send(iClient, 29, 32, 1427, iDocumentID)).GetBoolean())
        Assert.IsType(Of Date)(WaitForRow("Agency", "SELECT LastPrintedDt FROM TFDocument WHERE TFDocumentID = @ID AND LastPrintedDt IS NOT NULL", iDocumentID)("LastPrintedDt"))
        ' Method 28 lists the rows of the named lookup table. Class 1, the class AddClient uses,
        ' is "Client".
        Assert.Equal("Client", Rows(Send(iClient, 29, 28, 1427, "ProfileClass")).Single(Function(r) CInt(r("ProfileClassID")) = 1)("Description"))
    End Sub

    <Fact>
    Public Sub DesktopSearchIsQueuedForTheProcessManager()
        Dim iClient As Integer = mclsServer.AddSession(1428, 69, "DSK9")

        ' Method 1 asks for a desktop search, which goes through the Process Manager. The test
        ' accepts either of the two outcomes below.
        Dim clsResult As CPhxParam = Send(iClient, 29, 1, 1428, "Name", 0, "Kappa", False)
        If clsResult.PType = MPhxDefs.enumcommParamType.paramError Then
            ' No Process Manager service is online: the request is refused rather than queued.
            Assert.Contains("No Process Manager Service is available", ServerFixture.ErrorText(clsResult))
            Assert.Null(mclsServer.Row("PHXSYS", "SELECT * FROM PMRequest WHERE FunctionName = 'SELRENORTasks.CDesktopSearchTask' AND EmployeeID = 69"))
        Else
            ' When queued, the bag's string is the PMRequest ID, and the request names the search
            ' task and the session's employee.
            Dim clsRequest = mclsServer.Row("PHXSYS", "SELECT * FROM PMRequest WHERE PMRequestID = @ID", "@ID", CInt(Bag(clsResult).GetString()))
            Assert.Equal({"SELRENORTasks.CDesktopSearchTask", "69"}, {CStr(clsRequest("FunctionName")), CStr(clsRequest("EmployeeID"))})
        End If
    End Sub

#End Region

#Region " Scheduler "

    <Fact>
    Public Sub TaskScheduledForNowIsFoundRunAndQueued()
        Dim iClient As Integer = mclsServer.AddSession(1430, 70, "SCH1")
        ' The process runs SELRENORTasks.CTestTask, the name the queued request must carry.
        Dim iProcessID As Integer = AddProcess("Agency", "Nightly1430")

        ' Method 2 saves a schedule due today at midnight. The reply is read in order as a
        ' boolean, a long and the saved rows.
        Dim clsReply As CRPCBag = Bag(Send(iClient, 31, 2, 1430, Schedule(1, DBNull.Value, iProcessID, 1430, Date.Today, False)))
        Assert.True(clsReply.GetBoolean())
        ' The long is 0, and the saved row returns the process ID.
        Assert.Equal(0, clsReply.GetLong())
        Assert.Equal(iProcessID, CInt(ServerFixture.Rows(CType(clsReply.GetRecordSet(), ADODB.Recordset)).Single()("SCHProcessesID")))

        ' The run is recorded by the scheduler as it runs, so the history row is polled for.
        Dim clsRun As Dictionary(Of String, Object) = WaitForRow("Agency", "SELECT * FROM SCHProcessHistory WHERE SCHProcessesID = @ID", iProcessID)
        Dim clsRequest = mclsServer.Row("PHXSYS", "SELECT * FROM PMRequest WHERE PMRequestID = @ID", "@ID", clsRun("PMRequestID"))
        ' A schedule of the agency catalog queues its request with AgencyID 1.
        Assert.Equal({"SELRENORTasks.CTestTask", "1"}, {CStr(clsRequest("FunctionName")), CStr(clsRequest("AgencyID"))})
        ' The run is recorded once: the task is not due again.
        Thread.Sleep(4500)
        ' After the wait, the history still holds one run: the one-off schedule did not fire
        ' again.
        Assert.Equal(1, CInt(mclsServer.Row("Agency", "SELECT COUNT(*) AS N FROM SCHProcessHistory WHERE SCHProcessesID = @ID", "@ID", iProcessID)("N")))
        ' Method 1 lists the schedules, now with a LastRunTime set by the run.
        clsReply = Bag(Send(iClient, 31, 1, 1430))
        Assert.Equal(0, clsReply.GetLong())
        Assert.IsType(Of Date)(ServerFixture.Rows(CType(clsReply.GetRecordSet(), ADODB.Recordset)).Single()("LastRunTime"))
    End Sub

    <Fact>
    Public Sub CentralScheduleRunsFromTheSystemDatabase()
        ' The process and schedule go straight into the system catalog, with EnterpriseID 0 and a
        ' start and end of today.
        Dim iProcessID As Integer = AddProcess("PHXSYS", "Central1431")
        mclsServer.Execute("PHXSYS", "INSERT INTO SCHSchedules (SCHProcessesID, EnterpriseID, EmployeeID, ProcessType, StartTime, RecurrenceIndicator, StartDt, EndDt) " & _
            "VALUES (@ID, 0, 0, 1, '1900-01-01', 0, @Today, @Today)", "@ID", iProcessID, "@Today", Date.Today)

        Dim clsRun As Dictionary(Of String, Object) = WaitForRow("PHXSYS", "SELECT * FROM SCHProcessHistory WHERE SCHProcessesID = @ID", iProcessID)
        ' A run from the system catalog queues its request with AgencyID 0, not an agency's.
        Assert.Equal(0, CInt(mclsServer.Row("PHXSYS", "SELECT AgencyID FROM PMRequest WHERE PMRequestID = @ID", "@ID", clsRun("PMRequestID"))("AgencyID")))
    End Sub

    <Fact>
    Public Sub ScheduleChangedToRepeatKeepsItsRecurrenceUntilItIsDeleted()
        Dim iClient As Integer = mclsServer.AddSession(1432, 72, "SCH3")
        Dim iProcessID As Integer = AddProcess("Agency", "Weekly1432")
        ' The start in 2099 keeps this schedule from coming due while the test runs.
        Dim clsReply As CRPCBag = Bag(Send(iClient, 31, 2, 1432, Schedule(1, DBNull.Value, iProcessID, 1432, #1/1/2099#, False)))
        ' The boolean and the long are read only to reach the recordset, since the bag is read in
        ' order.
        clsReply.GetBoolean()
        clsReply.GetLong()
        Dim rsSchedule As ADODB.Recordset = CType(clsReply.GetRecordSet(), ADODB.Recordset)

        ' The returned row keeps its SCHSchedulesID and is sent back with SIS_MODFLAG 0 and
        ' recurrence values.
        rsSchedule.Fields("SIS_MODFLAG").Value = 0
        rsSchedule.Fields("RecurrenceIndicator").Value = True
        rsSchedule.Fields("PatternCde").Value = 2
        rsSchedule.Fields("DayFlags").Value = 31
        rsSchedule.Fields("Every").Value = 1
        rsSchedule.Update()
        clsReply = Bag(Send(iClient, 31, 2, 1432, rsSchedule))
        Assert.True(clsReply.GetBoolean())
        clsReply.GetLong()
        Dim clsRow = ServerFixture.Rows(CType(clsReply.GetRecordSet(), ADODB.Recordset)).Single()
        ' The reply row shows the pattern, day flags and interval stored as sent.
        Assert.Equal({"2", "31", "1"}, {CStr(clsRow("PatternCde")), CStr(clsRow("DayFlags")), CStr(clsRow("Every"))})
        ' The recurrence row's ID is kept to check below that the delete removes it too.
        Dim iRecurrenceID As Integer = CInt(clsRow("SCHRecurrenceID"))

        ' SIS_MODFLAG 2 with the schedule's ID deletes it: the reply holds no rows, and the
        ' SCHRecurrence row is gone as well.
        clsReply = Bag(Send(iClient, 31, 2, 1432, Schedule(2, clsRow("SCHSchedulesID"), iProcessID, 1432, #1/1/2099#, True)))
        clsReply.GetLong()
        Assert.Empty(ServerFixture.Rows(CType(clsReply.GetRecordSet(), ADODB.Recordset)))
        Assert.Null(mclsServer.Row("Agency", "SELECT * FROM SCHRecurrence WHERE SCHRecurrenceID = @ID", "@ID", iRecurrenceID))
    End Sub

    <Fact>
    Public Sub UnknownSchedulerMethodIsRefused()
        Dim iClient As Integer = mclsServer.AddSession(1433, 73, "SCH4")
        ' Method 3 is refused for object 31: 31 × 1000 + 3 = 31003.
        Assert.Contains("Not implemented MethodRef: 31003", ServerFixture.ErrorText(Send(iClient, 31, 3, 1433)))
    End Sub

#End Region

#Region " Helpers "

    ''' <summary>
    ''' Sends one method whose bag holds the values (Integer as a long, Short as an integer, Nothing
    ''' as an empty date, Byte() as a byte array) and returns the handler's result, or the error param.
    ''' </summary>
    Private Function Send(ByVal iClientID As Integer, ByVal iObjType As Integer, ByVal iMethodType As Integer, _
            ByVal ParamArray oaValues() As Object) As CPhxParam
        ' Values are added to the bag in argument order, so each call's argument list must follow
        ' the handler's read order exactly.
        Dim clsBag As New CRPCBag
        For Each oValue As Object In oaValues
            ' Nothing is tested together with Date, so it never reaches CInt, and CDate(Nothing)
            ' gives the default date.
            If oValue Is Nothing OrElse TypeOf oValue Is Date Then
                clsBag.AddDate(CDate(oValue))
            ElseIf TypeOf oValue Is String Then
                clsBag.AddString(CStr(oValue))
            ElseIf TypeOf oValue Is Boolean Then
                clsBag.AddBoolean(CBool(oValue))
            ElseIf TypeOf oValue Is Short Then
                ' Short goes in as an integer, so tests pass 0S or CShort where the handler reads
                ' an integer.
                clsBag.AddInteger(CShort(oValue))
            ElseIf TypeOf oValue Is ADODB.Recordset Then
                clsBag.AddRecordSet(oValue)
            ElseIf TypeOf oValue Is Byte() Then
                clsBag.AddByteArray(CType(oValue, Byte()))
            Else
                ' Anything else, including values read from result rows, goes through CInt as a
                ' long; a value outside Integer range throws OverflowException.
                clsBag.AddLong(CInt(oValue))
            End If
        Next
        ' Each request carries one method, and the reply's first method is the one answered.
        Dim clsMethod As CPhxMethod = mclsServer.Send(iClientID, False, ServerFixture.Method(iObjType, iMethodType, clsBag)).Methods(0)
        ' Indexing by Count takes the reply's last parameter, which holds either the result bag or
        ' the error.
        Return clsMethod.Params(clsMethod.Params.Count)
    End Function

    ''' <summary>
    ''' Call30 fixes object 30 for the marketing tests.
    ''' </summary>
    Private Function Call30(ByVal iClientID As Integer, ByVal iMethodType As Integer, ByVal ParamArray oaValues() As Object) As CPhxParam
        Return Send(iClientID, 30, iMethodType, oaValues)
    End Function

    Private Shared Function Bag(ByVal clsParam As CPhxParam) As CRPCBag
        ' An error reply fails the test here with the error's type, instead of at a later read of
        ' the bag.
        Assert.NotEqual(MPhxDefs.enumcommParamType.paramError, clsParam.PType)
        Return ServerFixture.Bag(clsParam)
    End Function

    ''' <summary>The rows of the first recordset of a result bag.</summary>
    Private Shared Function Rows(ByVal clsParam As CPhxParam) As List(Of Dictionary(Of String, Object))
        ' Only the first recordset is read; results with several sets are read through
        ' GetRSCollection instead.
        Return ServerFixture.Rows(CType(Bag(clsParam).GetRecordSet(), ADODB.Recordset))
    End Function

    ''' <summary>The first row of a query on @ID, waiting up to 30 seconds for the task managers.</summary>
    Private Function WaitForRow(ByVal sCatalog As String, ByVal sSQL As String, ByVal oID As Object) As Dictionary(Of String, Object)
        ' The deadline is 30 seconds of UTC time and each poll waits 500 ms, so about 60 queries
        ' run before the assertion fails with the SQL.
        Dim dtEnd As Date = Date.UtcNow.AddSeconds(30)
        Do
            Dim clsRow As Dictionary(Of String, Object) = mclsServer.Row(sCatalog, sSQL, "@ID", oID)
            If clsRow IsNot Nothing Then Return clsRow
            Assert.True(Date.UtcNow < dtEnd, "no row: " & sSQL)
            Thread.Sleep(500)
        Loop
    End Function

    Private Function AddClient(ByVal iEntityID As Integer, ByVal sName As String, ByVal sCity As String, ByVal sEmail As String) As Integer
        ' Class 1 makes the profile a client; the email may be Nothing for clients that need none.
        mclsServer.Execute("Agency", "INSERT INTO Profile (ProfileClassID, EntityID, Name, Email) VALUES (1, @EntityID, @Name, @Email)", _
            "@EntityID", iEntityID, "@Name", sName, "@Email", sEmail)
        ' MAX(ProfileID) takes the newest profile of that name in the entity, so a repeated name
        ' resolves to the latest one.
        Dim iProfileID As Integer = CInt(mclsServer.Row("Agency", "SELECT MAX(ProfileID) AS ID FROM Profile WHERE EntityID = @EntityID AND Name = @Name", _
            "@EntityID", iEntityID, "@Name", sName)("ID"))
        ' Each client gets one address, carrying only the city.
        mclsServer.Execute("Agency", "INSERT INTO Address (ProfileID, City) VALUES (@ID, @City)", "@ID", iProfileID, "@City", sCity)
        Return iProfileID
    End Function

    Private Function AddPolicy(ByVal iClientID As Integer, ByVal sPolicyNo As String, ByVal dtExpDt As Date) As Integer
        ' The policy takes effect one year before it expires, and no entity is set on it.
        mclsServer.Execute("Agency", "INSERT INTO Policy (Client_ProfileID, PolicyNo, EffDt, ExpDt) VALUES (@ID, @No, @EffDt, @ExpDt)", _
            "@ID", iClientID, "@No", sPolicyNo, "@EffDt", dtExpDt.AddYears(-1), "@ExpDt", dtExpDt)
        ' The lookup is by policy number alone, so numbers must differ across all tests in the
        ' catalog.
        Return CInt(mclsServer.Row("Agency", "SELECT PolicyID FROM Policy WHERE PolicyNo = @No", "@No", sPolicyNo)("PolicyID"))
    End Function

    Private Function AddClaim(ByVal iPolicyID As Integer, ByVal sClaimNo As String) As Integer
        ' A claim hangs off a PolTracking row of the policy. MAX(PolTrackingID) takes the one just
        ' added.
        mclsServer.Execute("Agency", "INSERT INTO PolTracking (PolicyID, TrnTS) VALUES (@ID, GETDATE())", "@ID", iPolicyID)
        mclsServer.Execute("Agency", "INSERT INTO PolClaim (PolTrackingID, ClaimCode, LossDt) SELECT MAX(PolTrackingID), @No, GETDATE() FROM PolTracking " & _
            "WHERE PolicyID = @ID", "@ID", iPolicyID, "@No", sClaimNo)
        Return CInt(mclsServer.Row("Agency", "SELECT PolClaimID FROM PolClaim WHERE ClaimCode = @No", "@No", sClaimNo)("PolClaimID"))
    End Function

    ''' <summary>A report (in a category of its own) of the select statement; returns its RptReportListID.</summary>
    Private Function AddReport(ByVal sName As String, ByVal sSelect As String) As Integer
        ' Each report gets a category of its own name, so its category lists it alone.
        mclsServer.Execute("Agency", "INSERT INTO RptCategory (Description) VALUES (@Name)", "@Name", sName)
        ' 'ORDER BY 1' makes every such report sort on the select's first column.
        mclsServer.Execute("Agency", "INSERT INTO RptReportList (RptCategoryID, ReportName, DefaultSelectStatement, DefaultOrderByClause) " & _
            "SELECT MAX(RptCategoryID), @Name, @Select, 'ORDER BY 1' FROM RptCategory WHERE Description = @Name", "@Name", sName, "@Select", sSelect)
        Return CInt(mclsServer.Row("Agency", "SELECT RptReportListID FROM RptReportList WHERE ReportName = @Name", "@Name", sName)("RptReportListID"))
    End Function

    Private Function AddProcess(ByVal sCatalog As String, ByVal sName As String) As Integer
        ' Every process runs SELRENORTasks.CTestTask, the function name the tests expect on the
        ' queued request.
        mclsServer.Execute(sCatalog, "INSERT INTO SCHProcesses (ProcessName, ClassName, InitParameters) VALUES (@Name, 'SELRENORTasks.CTestTask', 'x')", "@Name", sName)
        Return CInt(mclsServer.Row(sCatalog, "SELECT SCHProcessesID FROM SCHProcesses WHERE ProcessName = @Name", "@Name", sName)("SCHProcessesID"))
    End Function

    ''' <summary>
    ''' A schedule row to save (CScheduler reads the enterprise ID, then these rows): a one-off run
    ''' at midnight of the start date.
    ''' </summary>
    Private Shared Function Schedule(ByVal iModFlag As Integer, ByVal oScheduleID As Object, ByVal iProcessID As Integer, _
            ByVal iEnterpriseID As Integer, ByVal dtStartDt As Date, ByVal bRecurring As Boolean) As ADODB.Recordset
        ' A disconnected recordset is built field by field, then opened with no source, so it
        ' lives only in memory.
        Dim rs As New ADODB.Recordset
        For Each sField As String In {"SIS_MODFLAG", "SCHSchedulesID", "SCHProcessesID", "EnterpriseID", "EmployeeID", "PatternCde", "DayFlags", _
                                      "IterationCde", "IntervalCde", "DayNo", "MonthNo", "Every", "SCHRecurrenceID"}
            ' The integer fields are nullable so that SCHSchedulesID and SCHRecurrenceID can hold
            ' DBNull for a new schedule.
            rs.Fields.Append(sField, ADODB.DataTypeEnum.adInteger, 4, ADODB.FieldAttributeEnum.adFldIsNullable)
        Next
        For Each sField As String In {"ProcessType", "RecurrenceIndicator"}
            rs.Fields.Append(sField, ADODB.DataTypeEnum.adBoolean, 1, ADODB.FieldAttributeEnum.adFldIsNullable)
        Next
        For Each sField As String In {"StartTime", "StartDt", "EndDt"}
            rs.Fields.Append(sField, ADODB.DataTypeEnum.adDate, 8, ADODB.FieldAttributeEnum.adFldIsNullable)
        Next
        rs.Open()
        rs.AddNew()
        ' StartTime of 1/1/1900 means midnight, StartDt equal to EndDt makes it a single run, and
        ' EmployeeID is always 70.
        For Each oaValue As Object() In {New Object() {"SIS_MODFLAG", iModFlag}, New Object() {"SCHSchedulesID", oScheduleID}, _
                New Object() {"SCHProcessesID", iProcessID}, New Object() {"EnterpriseID", iEnterpriseID}, New Object() {"EmployeeID", 70}, _
                New Object() {"ProcessType", True}, New Object() {"RecurrenceIndicator", bRecurring}, New Object() {"StartTime", #1/1/1900#}, _
                New Object() {"StartDt", dtStartDt}, New Object() {"EndDt", dtStartDt}, New Object() {"SCHRecurrenceID", DBNull.Value}}
            rs.Fields(CStr(oaValue(0))).Value = oaValue(1)
        Next
        ' The recurrence fields start at zero; callers set them on the returned row for a
        ' repeating schedule.
        For Each sField As String In {"PatternCde", "DayFlags", "IterationCde", "IntervalCde", "DayNo", "MonthNo", "Every"}
            rs.Fields(sField).Value = 0
        Next
        ' Update commits the added row, and MoveFirst leaves the recordset on it for the server to
        ' read.
        rs.Update()
        rs.MoveFirst()
        Return rs
    End Function

#End Region

End Class
