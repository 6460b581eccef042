Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports FubarDev.FtpServer
Imports FubarDev.FtpServer.FileSystem.DotNet
Imports MelviVan
Imports Microsoft.Extensions.DependencyInjection
Imports PhxLibS
Imports TalleVo

''' <summary>
''' The Process Manager's tasks of the notes, the letters, the marketing messages, the desktop, the
''' policies, a company group's clients and the downloads, each from the packet or the server's task
''' manager step that queues it, with the service running, to its result, which the client reads
''' through CProcessStatus (object 15) or the handler that queued it. Each test works in an entity of
''' its own (2100 + its session number, or a new one); the e-mail and text message tests listen on
''' the SMTP port of the settings, the download tests start an FTP server of their own.
''' </summary>
<Collection("Server")>
Public Class TaskTests

    ''' <summary>
    ''' The server fixture is shared with ServerTests through the "Server" collection. Each test
    ''' keeps to its own entity and session number, so rows of other tests stay out of its queries.
    ''' </summary>
    Private ReadOnly mclsServer As ServerFixture

    Public Sub New(ByVal clsServer As ServerFixture)
        mclsServer = clsServer
    End Sub

#Region " Marketing tasks "

    <Fact>
    Public Sub NoteTaskAddsANoteOfEachOwnerWithTheEmployeesReminder()
        ' The employee has no e-mail address, and the note task runs without one.
        Dim iEmployee As Integer = NewEmployee(2101, "Nora Notes", Nothing)
        ' CShort narrows the employee ID for the session. An ID above 32767 would throw an
        ' OverflowException here.
        Dim iClientID As Integer = mclsServer.AddSession(2101, CShort(iEmployee), "TSK1")
        ' Alpha is a client and Beta is a prospect, which decides each note's type below.
        Dim iAlpha As Integer = NewClient(2101, "Alpha", False)
        Dim iBeta As Integer = NewClient(2101, "Beta", True)

        ' The OwnerIDList holds "ID~name~kind" per owner, joined by "|", with C for a client and P
        ' for a prospect. The remaining name and value pairs become MktTask columns.
        Dim iTaskID As Integer = NewMarketingTask(2101, "N", "SELRENORTasks.CCreateNotesTask", iEmployee, _
            "OwnerIDList", iAlpha & "~Alpha~C|" & iBeta & "~Beta~P", "Name", "Call", "CustomTitle", "Renewal call", _
            "CustomText", "Ask about the renewal", "StartDt", Date.Today.AddDays(1), "ReminderDesc", "Call them")

        ' The first value of the results bag is the number of notes made: one per owner.
        Assert.Equal(2, FollowMarketingTask(iClientID, iTaskID, "SELRENORTasks.CCreateNotesTask", iEmployee).GetLong())
        ' Each note is joined to its history row of action type 6, its assignment, and that
        ' assignment's appointment. This gives one row per note, in owner order.
        Dim clsNotes = Rows("SELECT N.OwnerID, T.NoteTypeDescription, N.SubTitle, H.Content, A.Assigned_EmployeeID, A.ReminderDesc, " & _
            "AP.StartDt FROM Note N JOIN NoteType T ON T.NoteTypeID = N.NoteTypeID " & _
            "JOIN NoteHistory H ON H.NoteID = N.NoteID AND H.NoteActionTypeID = 6 JOIN NoteAssignment A ON A.NoteID = N.NoteID " & _
            "JOIN CALAppointment AP ON AP.AppointmentID = A.AppointmentID WHERE N.EntityID = 2101 ORDER BY N.OwnerID")
        ' Alpha was inserted first, so its lower profile ID puts it first. The C owner's note is
        ' typed Client and the P owner's is typed Prospect.
        Assert.Equal({iAlpha & ":Client", iBeta & ":Prospect"}, clsNotes.Select(Function(r) r("OwnerID") & ":" & CStr(r("NoteTypeDescription"))))
        For Each clsNote In clsNotes
            Assert.Equal({"Renewal call", "Ask about the renewal", CStr(iEmployee), "Call them"}, _
                {CStr(clsNote("SubTitle")), CStr(clsNote("Content")), CStr(clsNote("Assigned_EmployeeID")), CStr(clsNote("ReminderDesc"))})
            ' The appointment start is stored in UTC, so the local start date given to the task is
            ' converted before comparing.
            Assert.Equal(Date.Today.AddDays(1).ToUniversalTime(), CDate(clsNote("StartDt")))
        Next
    End Sub

    <Fact>
    Public Sub ToDoListStepOfACampaignGivesEachClientTheTitlesStepsForTheCampaignsEmployees()
        ' The adder owns the session and the campaign; the steps go to the assigned employee.
        Dim iAdder As Integer = NewEmployee(2102, "Tom Todo", Nothing)
        Dim iAssigned As Integer = NewEmployee(2102, "Ann Assigned", Nothing)
        Dim iClientID As Integer = mclsServer.AddSession(2102, CShort(iAdder), "TSK2")
        Dim iAlpha As Integer = NewClient(2102, "Alpha", False)
        Dim iBeta As Integer = NewClient(2102, "Beta", False)
        ' This adds a note title of two steps, and its SCOPE_IDENTITY comes back in the same batch
        ' as the insert.
        Dim iTitleID As Integer = CInt(mclsServer.Row("Agency", "INSERT INTO NoteTitle (EntityID, Title, NoteSteps, Source) VALUES (2102, 'Renewal review', 2, 0); " & _
            "SELECT CAST(SCOPE_IDENTITY() AS int) AS ID")("ID"))
        ' Two step templates for that title, sorted 1 and 2, which each note should copy in that
        ' order.
        mclsServer.Execute("Agency", "INSERT INTO NoteStepTemplate (NoteTitleID, StepDescription, SortOrder) VALUES (@ID, 'Pull the policy', 1), " & _
            "(@ID, 'Call the client', 2)", "@ID", iTitleID)

        ' Object 30, method 5 saves a campaign from a bag of these values in this order, with
        ' integers sent as longs. The step line is dated yesterday and carries the title's ID, and
        ' the assigned employee goes as a string. The answer bag's Boolean is True once the
        ' campaign is saved.
        Assert.True(BagOf(Send(iClientID, 30, 5, 2102, "Review||1||||", iAlpha & "," & iBeta, "", _
            "D|" & Date.Today.AddDays(-1).ToString("yyyy-MM-dd") & "|Review|" & iTitleID & "|Review|Review the renewal", _
            CStr(iAssigned), "A", 0)).GetBoolean())
        ' The campaign's task is found through its marketing list, the only list of entity 2102.
        Dim iTaskID As Integer = CInt(mclsServer.Row("Agency", "SELECT T.MktTaskID FROM MktTask T JOIN MarketingList L ON L.MarketingListID = T.MarketingListID " & _
            "WHERE L.EntityID = 2102")("MktTaskID"))

        ' Two clients make two notes.
        Assert.Equal(2, FollowMarketingTask(iClientID, iTaskID, "SELRENORTasks.CCreateToDoListsTask", iAdder).GetLong())
        ' The query gives one row per step per note, ordered by owner and then by step order.
        Dim clsSteps = Rows("SELECT N.OwnerID, S.StepDescription, A.Assigned_EmployeeID FROM Note N JOIN NoteStep S ON S.NoteID = N.NoteID " & _
            "JOIN NoteAssignment A ON A.NoteID = N.NoteID WHERE N.EntityID = 2102 AND N.NoteTitleID = @ID ORDER BY N.OwnerID, S.SortOrder", "@ID", iTitleID)
        ' 2 clients × 2 steps give 4 rows. Each step is assigned to the campaign's employee, not
        ' to the adder.
        Assert.Equal({iAlpha & ":Pull the policy:" & iAssigned, iAlpha & ":Call the client:" & iAssigned, _
                      iBeta & ":Pull the policy:" & iAssigned, iBeta & ":Call the client:" & iAssigned}, _
            clsSteps.Select(Function(r) r("OwnerID") & ":" & CStr(r("StepDescription")) & ":" & r("Assigned_EmployeeID")))
    End Sub

    <Fact>
    Public Sub LetterTaskFillsTheTemplateInForEachOwnerIntoALetterFile()
        Dim iEmployee As Integer = NewEmployee(2103, "Lou Letters", Nothing)
        Dim iClientID As Integer = mclsServer.AddSession(2103, CShort(iEmployee), "TSK3")
        Dim iAlpha As Integer = NewClient(2103, "Alpha Bakery", False)
        Dim iBeta As Integer = NewClient(2103, "Beta Books", False)
        ' Six bytes (indexes 0 to 5), which DateToBytes fills from offset 0 with the template's
        ' added time.
        Dim bytaAdded(5) As Byte
        CPhxCommUtil.DateToBytes(Date.Now, bytaAdded, 0)
        ' The letter templates' archive in the configuration folder that an install has.
        Directory.CreateDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Global", "Config"))
        ' The archive path starts with a backslash and names a file in the folder made above.
        Const ARCHIVE As String = "\Global\Config\LETTMPL.SDB"
        ' Object 13, method 7 is called on the archive before method 4 puts a template into it.
        CallOK(iClientID, 13, 7, ARCHIVE)
        ' Method 4 answers the new template's ID. The text has two placeholders that a client's
        ' data fills, and one that no field matches.
        Dim iTemplateID As Integer = CInt(CallOK(iClientID, 13, 4, ARCHIVE, "Lou", bytaAdded, 1, "renewal.let", "", "Renewal letter", _
            Encoding.ASCII.GetBytes("Dear <<Name>> of <<City>>, your renewal is due. <<Unknown>>")).DeSerializeParamData())

        ' Task type "L" carries the template and the title; the owners are given as in the note
        ' test.
        Dim iTaskID As Integer = NewMarketingTask(2103, "L", "SELRENORTasks.CCreateLetterTask", iEmployee, _
            "OwnerIDList", iAlpha & "~Alpha Bakery~C|" & iBeta & "~Beta Books~C", "Title", "Renewal letter", "TemplateID", iTemplateID)

        ' The bag holds the count, then one path per owner in OwnerIDList order, which the loop
        ' reads in turn.
        Dim clsResults As CRPCBag = FollowMarketingTask(iClientID, iTaskID, "SELRENORTasks.CCreateLetterTask", iEmployee)
        Assert.Equal(2, clsResults.GetLong())
        For Each sName As String In {"Alpha Bakery", "Beta Books"}
            Dim sPath As String = clsResults.GetString()
            ' Each file is read back through object 3, method 2. Name and City come from the
            ' client's profile and address (NewClient gives every client the same city), and the
            ' unmatched placeholder stays as written.
            Assert.Equal("Dear " & sName & " of Salem, your renewal is due. <<Unknown>>", _
                Encoding.ASCII.GetString(CType(CallOK(iClientID, 3, 2, sPath).DeSerializeParamData(), Byte())))
        Next
    End Sub

    <Fact>
    Public Sub EmailTaskGoesOutThroughTheSmtpServerOfTheSettings()
        ' The employee's address becomes the sender of the message.
        Dim iEmployee As Integer = NewEmployee(2104, "Eve Email", "eve2104@agency.test")
        Dim iClientID As Integer = mclsServer.AddSession(2104, CShort(iEmployee), "TSK4")
        Dim iTaskID As Integer

        ' ReceiveMail listens before it runs the action, so the task cannot try to connect before
        ' a listener exists. The task is made inside that action.
        Dim clsMail As CMail = ReceiveMail(Sub() iTaskID = NewMarketingTask(2104, "E", "SELRENORTasks.CSendEmailTask", iEmployee, _
            "OwnerIDList", "", "Name", "Agency Marketing", "RolodexValueList", "alpha@client.test;beta@client.test", "CC", "boss@agency.test", _
            "Subject", "Renewal time", "CustomText", "Your policy renews next month.", "ReplyToAddress", "service@agency.test"))

        Assert.Equal("eve2104@agency.test", clsMail.From)
        ' Both Rolodex values and the CC each get a RCPT line. Sorting makes the check independent
        ' of the order they came in.
        Assert.Equal({"alpha@client.test", "beta@client.test", "boss@agency.test"}, clsMail.Recipients.OrderBy(Function(s) s))
        Assert.Contains("Subject: Renewal time", clsMail.Data)
        Assert.Contains("Reply-To: service@agency.test", clsMail.Data)
        Assert.Contains("Your policy renews next month.", clsMail.Data)
        ' The count is read after the mail session has ended, and it counts all three recipients.
        Assert.Equal(3, FollowMarketingTask(iClientID, iTaskID, "SELRENORTasks.CSendEmailTask", iEmployee).GetLong())
    End Sub

    <Fact>
    Public Sub TextMessageTaskGoesToEachNumberAtTheSmtpServer()
        Dim iEmployee As Integer = NewEmployee(2105, "Ted Texts", "ted2105@agency.test")
        Dim iClientID As Integer = mclsServer.AddSession(2105, CShort(iEmployee), "TSK5")
        Dim iTaskID As Integer

        ' The employee is also the source of the phone number column.
        Dim clsMail As CMail = ReceiveMail(Sub() iTaskID = NewMarketingTask(2105, "T", "SELRENORTasks.CSendTextMessageTask", iEmployee, _
            "OwnerIDList", "", "RolodexValueList", "(555) 010-2105;5550112105@sms.test", "PhoneNo_EmployeeID", iEmployee, _
            "CustomText", "Your renewal is due"))

        Assert.Equal("ted2105@agency.test", clsMail.From)
        ' Recipients are compared in order. The punctuated phone number arrives as its ten digits
        ' at the loopback address, while the value that already holds a domain goes as given.
        Assert.Equal({"5550102105@127.0.0.1", "5550112105@sms.test"}, clsMail.Recipients)
        Assert.Contains("Your renewal is due", clsMail.Data)
        ' Two recipients give two messages counted.
        Assert.Equal(2, FollowMarketingTask(iClientID, iTaskID, "SELRENORTasks.CSendTextMessageTask", iEmployee).GetLong())
    End Sub

    <Fact>
    Public Sub MarketingTaskThatFailsEndsInErrorWithWhyAndStaysInProcess()
        Dim iEmployee As Integer = NewEmployee(2106, "Nick NoMail", Nothing)
        ' Only requests queued after this ID are looked at, so an earlier failed e-mail request
        ' cannot answer the wait below.
        Dim iBefore As Integer = LastRequestID()

        ' The employee has no e-mail address, so the send task fails.
        Dim iTaskID As Integer = NewMarketingTask(2106, "E", "SELRENORTasks.CSendEmailTask", iEmployee, _
            "OwnerIDList", "", "RolodexValueList", "alpha@client.test", "Subject", "Hello")

        ' The wait is for status 8 together with the reason in StatusText; this test takes that
        ' status as the error end.
        Dim clsRequest = WaitForRow("PHXSYS", "SELECT Status, StatusText FROM PMRequest WHERE PMRequestID > @After AND EmployeeID = @Employee " & _
            "AND FunctionName = 'SELRENORTasks.CSendEmailTask' AND Status = 8", "@After", iBefore, "@Employee", iEmployee)
        Assert.Equal("Employee " & iEmployee & " has no e-mail address to send from.", clsRequest("StatusText"))
        ' The marketing task stays at 1, the in-process status that FollowMarketingTask sees
        ' before a successful run moves it to 2.
        Assert.Equal(1, CInt(mclsServer.Row("Agency", "SELECT Status FROM MktTask WHERE MktTaskID = @ID", "@ID", iTaskID)("Status")))
    End Sub

#End Region

#Region " Letter editor and desktop "

    <Fact>
    Public Sub LetterEditorResolveListAnswersTheClientsOfThePolicies()
        ' Employee 1 runs the session; the letter editor needs no employee of the entity.
        Dim iClientID As Integer = mclsServer.AddSession(2107, 1, "TSK7")
        Dim iAlpha As Integer = NewClient(2107, "Alpha Cafe", False)
        Dim iBeta As Integer = NewClient(2107, "Beta Cafe", False)
        ' Three policy IDs joined by commas, two of them Beta's.
        Dim sPolicies As String = NewPolicy(iAlpha, "RL-2107-1") & "," & NewPolicy(iBeta, "RL-2107-2") & "," & NewPolicy(iBeta, "RL-2107-3")

        ' Object 6, method 3 queues the resolve and answers the request ID.
        Dim sRequestID As String = CStr(CallOK(iClientID, 6, 3, 2107, "Client", "P", sPolicies, 0).DeSerializeParamData())

        ' Beta's two policies give a single row, so each client is answered once.
        Assert.Equal({"Alpha Cafe", "Beta Cafe"}, ServerFixture.Rows(CType(Results(iClientID, sRequestID).GetRecordSet(), ADODB.Recordset)) _
            .Select(Function(r) CStr(r("Name"))))
    End Sub

    <Fact>
    Public Sub DesktopSearchesOfEachKindAnswerTheirRows()
        ' Entity 2108 is the one that Search always puts first in its bag.
        Dim iClientID As Integer = mclsServer.AddSession(2108, 1, "TSK8")
        NewClient(2108, "Harbor Bakery", False)
        Dim iBooks As Integer = NewClient(2108, "Harbor Books", False)
        Dim iCafe As Integer = NewClient(2108, "Bayside Cafe", False)
        NewPolicy(iBooks, "HB-2108-1")
        ' A unique data field made by the admin (20) is in the client's unique data (8/7) and takes a value (8/5).
        Dim sFieldID As String = CStr(CallOK(iClientID, 20, 3, 2108, "UniqueData", "A~0~FLT~Fleet", "").DeSerializeParamData())
        ' Object 8, method 5 gives the cafe's new field the value "Yes".
        CallOK(iClientID, 8, 5, 2108, iCafe, "A~0~" & sFieldID & "~Yes")
        ' Method 7 reads the client's unique data back as description and value.
        Assert.Equal({"Fleet:Yes"}, ServerFixture.Rows(CallOK(iClientID, 8, 7, 2108, iCafe).DeSerializeParamData()).Select(Function(r) r("Description") & ":" & r("Value")))
        ' The procedure takes the entity and the search text. LIKE '%' + @Values keeps names that
        ' end in the text, and the result has no ViewType column.
        mclsServer.Execute("Agency", "CREATE PROCEDURE sLST_Cafes2108 @EntityID int, @Values varchar(5000) AS " & _
            "SELECT ProfileID AS ViewID, Name FROM Profile WHERE EntityID = @EntityID AND Name LIKE '%' + @Values ORDER BY Name")
        ' This registers the procedure as a list query; method 4 below is given its procedure
        ' name.
        mclsServer.Execute("Agency", "INSERT INTO LSTQuery (Caption, SPName, QueryType) VALUES ('Cafes', 'sLST_Cafes2108', 'C')")

        ' Simple: the clients whose name begins with the text; advanced: a condition on the search's
        ' columns; unique data: a field's value; list query: the list query's procedure.
        Assert.Equal({"CLIENT:Harbor Bakery", "CLIENT:Harbor Books"}, Search(iClientID, 1, "CLIENT", 0, "Harbor", False))
        ' Only the books client has a policy with an HB- code, so one POLICY row answers.
        Assert.Equal({"POLICY:Harbor Books"}, Search(iClientID, 2, "POLICY", "Code LIKE 'HB-%'", False))
        ' Method 3 finds the cafe, whose Fleet value "Yes" is found from the text "Y".
        Assert.Equal({"CLIENT:Bayside Cafe"}, Search(iClientID, 3, "Fleet", "Y", False))
        ' The list query's rows carry no ViewType, so Search puts an empty kind before the colon.
        Assert.Equal({":Bayside Cafe"}, Search(iClientID, 4, "sLST_Cafes2108", "Cafe"))
    End Sub

    <Fact>
    Public Sub DesktopQueryOfTheProcessManagerAnswersItsRows()
        ' Two clients of entity 2109 for the query to read.
        Dim iClientID As Integer = mclsServer.AddSession(2109, 1, "TSK9")
        NewClient(2109, "Query One", False)
        NewClient(2109, "Query Two", False)

        ' Object 29, method 16 queues the SQL text as a request and answers its ID as the bag's
        ' string.
        Dim sRequestID As String = BagOf(Send(iClientID, 29, 16, 2109, "SELECT Name FROM Profile WHERE EntityID = 2109 ORDER BY Name DESC")).GetString()

        ' DESC order puts "Query Two" first, and the returned rows keep that order.
        Assert.Equal({"Query Two", "Query One"}, ServerFixture.Rows(CType(Results(iClientID, sRequestID).GetRecordSet(), ADODB.Recordset)) _
            .Select(Function(r) CStr(r("Name"))))
    End Sub

#End Region

#Region " Policies, a company group's clients and downloads "

    <Fact>
    Public Sub SavePolicyTaskSavesTheNewPolicyWhichIsReadBack()
        ' This makes the entity, branch, client, clerk with session 2150, company group and
        ' company.
        Dim w As CPolicyWorld = NewPolicyWorld(2150)
        ' The new policy is built but not saved. Its XSet bytes and header go to the task below.
        Dim clsNew As Tuple(Of Byte(), ADODB.Recordset) = NewPolicyXSet(w, "SP-2150", 615.5D)

        ' Object 12, method 8 is the queued save, where SaveNewPolicy saves at once with method 9.
        Dim sRequestID As String = CStr(CallOK(w.SessionClientID, 12, 8, clsNew.Item1, clsNew.Item2, 0).DeSerializeParamData())

        ' The task's results come back as a collection keyed "RS1" (Result, 1 on success) and
        ' "RS2" (the new PolicyID).
        Dim clsSaved As Collection = Results(w.SessionClientID, sRequestID).GetRSCollection()
        Assert.Equal(1, CInt(CType(clsSaved("RS1"), ADODB.Recordset).Fields("Result").Value))
        Dim iPolicyID As Integer = CInt(CType(clsSaved("RS2"), ADODB.Recordset).Fields("PolicyID").Value)
        ' Method 31 reads the policy back: recordset 0 packs the XSet bytes, and recordset 1 is
        ' the header row.
        Dim clsRead As List(Of ADODB.Recordset) = Recordsets(CallOK(w.SessionClientID, 12, 31, iPolicyID, False))
        ' The XSet bytes can only be read with the server's node definition.
        Dim clsXSet As CXSet = XDB(w.SessionClientID).BytesToXSet(Unpack(clsRead(0)))
        Assert.Equal("SP-2150", CStr(clsXSet.Node("PolicyInfo", "").Fields("PolicyNo").Value))
        Assert.Equal(615.5D, CDec(clsXSet.Node("PolicyInfo", "").Fields("CurTermAmt").Value))
        ' The header row ties the saved policy to the world's client.
        Assert.Equal(w.ClientID, CInt(clsRead(1).Fields("Client_ProfileID").Value))
    End Sub

    <Fact>
    Public Sub CopyPolicyTaskRenewsThePolicyIntoANewTermOfTheClient()
        ' The policy to copy is first saved at once, through method 9.
        Dim w As CPolicyWorld = NewPolicyWorld(2151)
        Dim iPolicyID As Integer = SaveNewPolicy(w, "CP-2151", 700D)
        ' This is a disconnected ADODB recordset built field by field. It must be opened before
        ' AddNew can add its one row.
        Dim rsParams As New ADODB.Recordset
        For Each sField As String In {"PolicyID", "NewCompanyNAICID"}
            rsParams.Fields.Append(sField, ADODB.DataTypeEnum.adInteger)
        Next
        For Each sField As String In {"NewPolicyNo", "NewLOBCd"}
            rsParams.Fields.Append(sField, ADODB.DataTypeEnum.adVarChar, 25)
        Next
        rsParams.Fields.Append("NewEffDt", ADODB.DataTypeEnum.adDate)
        rsParams.Fields.Append("NewExpDt", ADODB.DataTypeEnum.adDate)
        rsParams.Fields.Append("NewCurTermAmt", ADODB.DataTypeEnum.adCurrency)
        rsParams.Open()
        ' The single row holds the new term's number, line, dates and premium; the premium is the
        ' value checked on the copy.
        rsParams.AddNew({"PolicyID", "NewCompanyNAICID", "NewPolicyNo", "NewLOBCd", "NewEffDt", "NewExpDt", "NewCurTermAmt"}, _
            {iPolicyID, w.CompanyNAICID, "CP-2151", "AUTOP", New Date(2025, 1, 1), New Date(2026, 1, 1), 760D})

        ' Method 2 queues the copy of the parameter row and answers the request ID.
        Dim sRequestID As String = CStr(CallOK(w.SessionClientID, 12, 2, rsParams, True).DeSerializeParamData())

        ' The result recordset holds the new policy's row.
        Dim rsCopy As ADODB.Recordset = CType(Results(w.SessionClientID, sRequestID).GetRecordSet(), ADODB.Recordset)
        Dim iCopyID As Integer = CInt(rsCopy.Fields("PolicyID").Value)
        Assert.NotEqual(iPolicyID, iCopyID)
        ' The copy's Term_PolicyID points back at the original policy, and the copy keeps the
        ' original's client.
        Assert.Equal({iPolicyID, w.ClientID}, {CInt(rsCopy.Fields("Term_PolicyID").Value), CInt(rsCopy.Fields("Client_ProfileID").Value)})
        ' The new term's premium is NewCurTermAmt, 760, not the original 700.
        Assert.Equal(760D, CDec(mclsServer.Row("Agency", "SELECT Premium FROM Policy WHERE PolicyID = @ID", "@ID", iCopyID)("Premium")))
    End Sub

    <Fact>
    Public Sub CreateDSPTaskWritesTheAL3OfTheGroupsPoliciesWithOrWithoutLineEnds()
        ' The world's group code here is TSK2152.
        Dim w As CPolicyWorld = NewPolicyWorld(2152)
        ' The document store's medium, where the policy engine keeps each policy's AL3.
        CallOK(w.SessionClientID, 4, 7, Path.Combine(mclsServer.AgencyFolder, "media"), "Tasks", 1)
        ' B is saved before A, so A coming first below shows the output is not in save order.
        SaveNewPolicy(w, "DSP-2152-B", 200D)
        SaveNewPolicy(w, "DSP-2152-A", 100D)

        ' Method 51 with the group and True gives the file with line ends; False runs the groups
        ' on.
        Dim sDSP As String = TaskResult(w, 51, w.GroupProfileID, True)
        Dim sRunOn As String = TaskResult(w, 51, w.GroupProfileID, False)

        ' Every message begins with a 1MHG group, so splitting on it gives one piece per policy.
        ' RemoveEmptyEntries drops the empty piece before the first.
        Dim saMessages() As String = sDSP.Split({"1MHG"}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, saMessages.Length)
        Assert.Contains("DSP-2152-A", saMessages(0))
        Assert.Contains("DSP-2152-B", saMessages(1))
        ' With line ends, each message's 3MTG group starts on a line of its own.
        Assert.All(saMessages, Sub(m) Assert.Contains(vbCrLf & "3MTG", m))
        ' The same groups run on (each message header holds the time it was written).
        Assert.DoesNotContain(vbCrLf, sRunOn)
        ' Lengths are compared rather than text because the two runs' headers hold different
        ' times. With the CRLFs removed, both files are the same length.
        Assert.Equal(sDSP.Replace(vbCrLf, "").Length, sRunOn.Length)
        Assert.Contains("DSP-2152-A", sRunOn)
    End Sub

    <Fact>
    Public Sub ClientAssignmentGivesTheNewClientsPoliciesToTheMatchingClientsAndCapitalizesTheRest()
        Dim w As CPolicyWorld = NewPolicyWorld(2153)
        ' This is an older client with no created time, which a new client can be matched to.
        Dim iHarbor As Integer = AssignmentClient(w, "Harbor Bakery", "Bakery H", "12 Dock St", Nothing)
        AssignmentClient(w, "Harbor Books", "Books H", "40 Mill Rd", Nothing)
        ' One minute before now; clients created after this time count as new.
        Dim dtTimestamp As Date = Date.Now.AddMinutes(-1)
        ' A new client spelt in capitals, whose name agrees with the older bakery's in its first
        ' 13 characters, ignoring case.
        Dim iNewHarbor As Integer = AssignmentClient(w, "HARBOR BAKERY INC", "BAKERY H", "12 DOCK STREET", Date.Now)
        ' A new client that matches no older one.
        Dim iZephyr As Integer = AssignmentClient(w, "ZEPHYR FARMS", "FARMS Z", "9 HILL RD", Date.Now)
        ' Policies of the new clients in the world's company, which the task either moves or
        ' leaves.
        Dim iHarborPolicy As Integer = GroupPolicy(w, iNewHarbor, "CA-2153-1")
        Dim iZephyrPolicy As Integer = GroupPolicy(w, iZephyr, "CA-2153-2")

        ' Names agree in 13 characters ("HARBOR BAKERY"), first address lines in 7 ("12 DOCK").
        Assert.Equal("1", TaskResult(w, 50, w.GroupProfileID, 0, 13, 7, True, dtTimestamp))

        ' The new bakery's policy now belongs to the older bakery. The older books client's name
        ' parts from it within the 13 characters compared.
        Assert.Equal(iHarbor, PolicyClient(iHarborPolicy))
        ' The farm has no older match, so its policy stays with it.
        Assert.Equal(iZephyr, PolicyClient(iZephyrPolicy))
        Dim clsZephyr = mclsServer.Row("Agency", "SELECT P.Name, P.SortName, A.Addr1 FROM Profile P JOIN Address A ON A.ProfileID = P.ProfileID " & _
            "WHERE P.ProfileID = @ID", "@ID", iZephyr)
        ' With True passed to the task, the unmatched client's name, sort name and address line
        ' come back in proper case.
        Assert.Equal({"Zephyr Farms", "Farms Z", "9 Hill Rd"}, {CStr(clsZephyr("Name")), CStr(clsZephyr("SortName")), CStr(clsZephyr("Addr1"))})
    End Sub

    <Theory>
    <InlineData(2154, 13, 0, 0)>
    <InlineData(2155, 0, 0, 0)>
    <InlineData(2156, 0, 0, 9)>
    Public Sub ClientAssignmentLeavesAPolicyWhoseClientDoesNotAgreeInEachComparedPart(ByVal iSessionID As Integer, ByVal iSortName As Integer, _
            ByVal iName As Integer, ByVal iAddress As Integer)
        ' AddSession takes the session number as a Short.
        Dim w As CPolicyWorld = NewPolicyWorld(CShort(iSessionID))
        AssignmentClient(w, "Harbor Bakery", "Bakery H", "12 Dock St", Nothing)
        Dim dtTimestamp As Date = Date.Now.AddMinutes(-1)
        ' The new client agrees with the older one in name, but not in its full sort name or in
        ' the ninth character of its address line.
        Dim iNew As Integer = AssignmentClient(w, "Harbor Bakery", "Bakery Harbor", "12 Dock Road", Date.Now)
        Dim iPolicyID As Integer = GroupPolicy(w, iNew, "CA-" & iSessionID)

        ' Case 2154 compares 13 sort-name characters, which the older 8-character sort name cannot
        ' match. Case 2156 compares 9 address characters, which differ at the ninth (R against S).
        ' Case 2155 compares nothing and still moves nothing.
        Assert.Equal("0", TaskResult(w, 50, w.GroupProfileID, iSortName, iName, iAddress, False, dtTimestamp))
        Assert.Equal(iNew, PolicyClient(iPolicyID))
    End Sub

    <Fact>
    Public Sub BuildIndividualsGivesTheClientThePersonsOfItsPoliciesThatItLacks()
        ' An individual (class 9) already sits under the client, with no tax ID and no licence.
        Dim w As CPolicyWorld = NewPolicyWorld(2160)
        mclsServer.Execute("Agency", "INSERT INTO Profile (ProfileClassID, ParentProfileID, EntityID, Name, FName, LName) " & _
            "VALUES (9, @C, @E, 'Bob Lee', 'Bob', 'Lee')", "@C", w.ClientID, "@E", w.EntityID)
        ' The fill adds an insured with a tax ID and two drivers, one named as the insured and one
        ' named as the existing individual.
        SaveNewPolicy(w, "BI-2160", 100D, Sub(x)
                ' AddNew answers the node's row, and its XSETID keys the fields set after it.
                Dim sInsured As String = x.AddNew("Insured")("XSETID").Value.ToString()
                x.Field(sInsured, "FName").Value = "Ann"
                x.Field(sInsured, "LName").Value = "Lee"
                x.Field(sInsured, "TaxId").Value = "123-45-2160"
                For Each saDriver As String() In {New String() {"Ann", "D2160A"}, New String() {"Bob", "D2160B"}}
                    Dim sDriver As String = x.AddNew("Driver")("XSETID").Value.ToString()
                    x.Field(sDriver, "FName").Value = saDriver(0)
                    x.Field(sDriver, "LName").Value = "Lee"
                    x.Field(sDriver, "BirthDt").Value = New Date(1980, 5, 17)
                    x.Field(sDriver, "LicenseNo").Value = saDriver(1)
                Next
            End Sub)

        ' Method 52 builds the group's individuals and answers "1".
        Assert.Equal("1", TaskResult(w, 52, w.GroupProfileID))

        Dim clsIndividuals = Rows("SELECT Name, TaxID, DOB, LicenseNo FROM Profile WHERE ParentProfileID = @C AND ProfileClassID = 9 ORDER BY Name", "@C", w.ClientID)
        ' Only the insured is added, with its tax ID and its driver's licence. The existing
        ' individual is not added again and keeps an empty tax ID and licence, because DBNull's
        ' ToString is empty.
        Assert.Equal({"Ann Lee:123-45-2160:D2160A", "Bob Lee::"}, clsIndividuals.Select(Function(r) r("Name") & ":" & r("TaxID").ToString() & ":" & r("LicenseNo").ToString()))
        ' The driver's birth date is copied onto the new individual.
        Assert.Equal(New Date(1980, 5, 17), CDate(clsIndividuals(0)("DOB")))
    End Sub

    <Fact>
    Public Sub DownloadStartedByTheImportWizardBringsTheCompanysFilesAndListsThem()
        Dim iEmployee As Integer = NewEmployee(2170, "Dan Download", Nothing)
        Dim iClientID As Integer = mclsServer.AddSession(2170, CShort(iEmployee), "TSK70")
        ' The download test has a company group of its own, and that group's CSETName names the
        ' download folder checked below.
        Dim iGroupProfileID As Integer = mclsServer.NewID("INSERT INTO Profile (ProfileClassID, Name) VALUES (6, 'Download group 2170')")
        mclsServer.Execute("Agency", "INSERT INTO CompanyGroup (ProfileID, CSETName) VALUES (@P, 'DL2170')", "@P", iGroupProfileID)
        ' The FTP root lies under the fixture's root, with the company's files in an al3 folder.
        Dim sFtpRoot As String = Path.Combine(mclsServer.Root, "ftp2170")
        Directory.CreateDirectory(Path.Combine(sFtpRoot, "al3"))
        File.WriteAllText(Path.Combine(sFtpRoot, "al3", "A2170.al3"), "1MHG first")
        File.WriteAllText(Path.Combine(sFtpRoot, "al3", "B2170.al3"), "1MHG second")

        Dim sRequestID As String
        Dim iPort As Integer
        ' StartFtpServer answers the chosen port through iPort. Disposing the provider stops the
        ' server, so every step that reaches the server stays inside this Using.
        Using clsFtp As ServiceProvider = ServerFixture.StartFtpServer(sFtpRoot, iPort)
            ' The FTP settings need the port, so they are written only once the server is up.
            ' FTPDLPath names the al3 folder.
            mclsServer.Execute("Agency", "INSERT INTO FTPSetting (EntityID, Group_ProfileID, FTPMethod, FTPAddress, FTPUID, FTPPWD, FTPDLPath) " & _
                "VALUES (2170, @G, 'FTP', @Address, 'anonymous', 'test@agency.example', 'al3')", "@G", iGroupProfileID, "@Address", "127.0.0.1:" & iPort)
            Try
                ' Object 23, method 2 queues the download for the employee. Results waits for it
                ' while the server is still running.
                sRequestID = CStr(CallOK(iClientID, 23, 2, iEmployee).DeSerializeParamData())
                Results(iClientID, sRequestID)
            Finally
                ' The settings are removed even on failure, so no later download of entity 2170
                ' points at the stopped server.
                mclsServer.Execute("Agency", "DELETE FROM FTPSetting WHERE EntityID = 2170")
            End Try
        End Using

        ' Method 4 lists a request's downloaded files, and the request ID goes in Params(1).
        Dim clsList As CPhxMethod = ServerFixture.Method(23, 4)
        clsList.Params(1).SerializeStringParam(sRequestID)
        ' The names come ";"-separated with no order promised, so they are sorted before
        ' comparing.
        Assert.Equal({"A2170.al3", "B2170.al3"}, CStr(mclsServer.Send(iClientID, False, clsList).Methods(0).Params(2).DeSerializeParamData()) _
            .Split(";"c).OrderBy(Function(f) f))
        ' Files land in the Working folder under the group's CSETName in the agency's Download
        ' folder.
        Assert.Equal("1MHG second", File.ReadAllText(Path.Combine(mclsServer.AgencyFolder, "Download", "DL2170", "Working", "B2170.al3")))
        ' The download is logged in LOGActivity as the employee's activity of the download type,
        ' with the success status.
        Assert.Equal(CInt(CActivities.enumActivityStatus.eActivityStatusSuccess), CInt(mclsServer.Row("Agency", "SELECT Status FROM LOGActivity " & _
            "WHERE UserID = @E AND ActivityType = @Type", "@E", iEmployee, "@Type", CInt(CActivities.enumActivityTypes.eActivityDownload))("Status")))
    End Sub

    <Fact>
    Public Sub ScheduledMessageDownloadBringsTheVendorsMessageFiles()
        ' The vendor's message files sit in the SISTSK folder of the FTP root.
        Dim sFtpRoot As String = Path.Combine(mclsServer.Root, "ftp2171")
        Directory.CreateDirectory(Path.Combine(sFtpRoot, "SISTSK"))
        File.WriteAllText(Path.Combine(sFtpRoot, "SISTSK", "M2171.msg"), "message 2171")
        Dim iClientID As Integer = mclsServer.AddSession(2171, 1, "TSK71")

        Dim iPort As Integer
        Using clsFtp As ServiceProvider = ServerFixture.StartFtpServer(sFtpRoot, iPort)
            ' The service reads the value from the registry's files, which closing the key writes.
            Using clsKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\SISFTP\Hosts")
                ' The vendor's host name is mapped to the loopback server and its port.
                clsKey.SetValue("ftp.vendor.example", "127.0.0.1:" & iPort)
            End Using
            ' The enterprise's FTP login, which the Finally below clears again.
            mclsServer.Execute("Agency", "UPDATE Enterprise SET FTP_UID = 'anonymous', FTP_PWD = 'test@agency.example'")
            Try
                ' The process names the class that the scheduler runs.
                Dim iProcessID As Integer = mclsServer.NewID("INSERT INTO SCHProcesses (ProcessName, ClassName) VALUES ('Messages2171', 'SELRENORTasks.CMessageDownloadTask')")
                ' This is a schedule for enterprise 2171 and employee 1, whose start and end dates
                ' are both today.
                mclsServer.Execute("Agency", "INSERT INTO SCHSchedules (SCHProcessesID, EnterpriseID, EmployeeID, ProcessType, StartTime, " & _
                    "RecurrenceIndicator, StartDt, EndDt) VALUES (@ID, 2171, 1, 1, '1900-01-01', 0, @Today, @Today)", "@ID", iProcessID, "@Today", Date.Today)
                ' The scheduler records the run with the PMRequestID it queued, and Results then
                ' follows that request.
                Dim clsRun = WaitForRow("Agency", "SELECT PMRequestID FROM SCHProcessHistory WHERE SCHProcessesID = @ID", "@ID", iProcessID)
                Results(iClientID, CStr(clsRun("PMRequestID")))
            Finally
                mclsServer.Execute("Agency", "UPDATE Enterprise SET FTP_UID = NULL, FTP_PWD = NULL")
            End Try
        End Using

        Dim sMessage As String = Path.Combine(mclsServer.AgencyFolder, "Download", "Messages", "Working", "M2171.msg")
        ' The message file is copied into the Working folder under Download\Messages.
        Assert.Equal("message 2171", File.ReadAllText(sMessage))
        ' The file is also taken off the FTP server.
        Assert.Empty(Directory.GetFiles(Path.Combine(sFtpRoot, "SISTSK")))
        ' The agency's folder is shared: the message is taken away, as its processing would.
        File.Delete(sMessage)
    End Sub

    <Fact>
    Public Sub PrintPolicyTaskComposesTheLinesApplicationFormsIntoAFileOfTheDataFolder()
        Dim w As CPolicyWorld = NewPolicyWorld(2250)
        ' A client of the entity's branch, where the policy's activities go.
        mclsServer.Execute("Agency", "INSERT INTO Client (ProfileID, BranchID) SELECT @C, BranchID FROM Branch WHERE EntityID = @E", "@C", w.ClientID, "@E", w.EntityID)
        Dim iPolicyID As Integer = SaveNewPolicy(w, "PA-2250", 450D, Sub(x)
                ' The controlling state is read back as the State line of the composed form.
                x.ControllingState = "ME"
                ' The insured's type code goes on a new Insured node.
                x.Field(x.AddNew("Insured")("XSETID").Value.ToString(), "InsTCd").Value = "I"
            End Sub)
        ' A clerk of the entity made by the admin save (with its access list), who prints the line's shipped form.
        CallOK(w.SessionClientID, 20, 3, w.EntityID, "Employee", "A~0~TSK2254~Pat~Print~~0~0~0", "")
        ' The clerk made by the admin save is found by user name, and its ID is narrowed for the
        ' session.
        Dim iClientID As Integer = mclsServer.AddSession(2254, CShort(mclsServer.Scalar("SELECT EmployeeID FROM Employee WHERE UserName = 'TSK2254'")), "TSK2254")
        ' The clerk reads the policy, as the client does before printing.
        Dim clsRead As List(Of ADODB.Recordset) = Recordsets(CallOK(iClientID, 12, 31, iPolicyID, False))

        ' Method 16 queues the print with the unpacked XSet bytes and the header row.
        Dim sRequestID As String = CStr(CallOK(iClientID, 12, 16, Unpack(clsRead(0)), clsRead(1)).DeSerializeParamData())

        ' The result is a file name relative to the agency's data folder.
        Dim sFile As String = Path.Combine(mclsServer.AgencyFolder, "data", Results(iClientID, sRequestID).GetString())
        Dim sComposed As String = File.ReadAllText(sFile)
        ' The composed file is text that starts with XEPDF1.
        Assert.StartsWith("XEPDF1", sComposed)
        Assert.Contains("Form: IDCARD" & vbCrLf & "LOB: AUTOP" & vbCrLf & "State: ME", sComposed)
        Assert.Contains("PolicyNo: PA-2250", sComposed)
        ' A manifest with the same name and a .manifest extension lists the line first and the
        ' forms after it.
        Dim saManifest() As String = File.ReadAllLines(Path.ChangeExtension(sFile, ".manifest"))
        Assert.Equal("LOB|AUTOP", saManifest(0))
        Assert.EndsWith("|IDCARD", saManifest(1))
    End Sub

    <Fact>
    Public Sub ImportAL3FileTaskStoresTheFilesPoliciesAndArchivesIt()
        ' The group code TSK2251 becomes the file's contract and NAIC code.
        Dim w As CPolicyWorld = NewPolicyWorld(2251)
        ' The path is relative to the agency folder; AgencyFile turns the backslashes into the
        ' platform's separator.
        Const AL3_FILE As String = "Download\TSK2251\Working\two.al3"
        Dim sFile As String = AgencyFile(AL3_FILE, AL3Text(w, "IM-2251-1", "IM-2251-2"))

        ' Method 41 queues the import of the file for the group and entity.
        Dim sRequestID As String = CStr(CallOK(w.SessionClientID, 12, 41, AL3_FILE, w.GroupProfileID, w.EntityID, 0, False).DeSerializeParamData())

        ' The task's result is the value of the import result enum.
        Assert.Equal(CInt(PhxPolenv.enumImportAL3PolicyFileResults.ipfSuccessAllProcessed), Results(w.SessionClientID, sRequestID).GetLong())
        ' Method 43 answers the import's summary for the request as a "|"-joined string.
        Assert.Equal("3|3|All policies were imported successfully.", CStr(CallOK(w.SessionClientID, 12, 43, sRequestID).DeSerializeParamData()))
        Assert.Equal({"IM-2251-1", "IM-2251-2"}, Rows("SELECT PolicyNo FROM Policy WHERE EntityID = @E AND CompanyNAICID = @C ORDER BY PolicyNo", _
            "@E", w.EntityID, "@C", w.CompanyNAICID).Select(Function(r) CStr(r("PolicyNo"))))
        ' The file leaves Working.
        Assert.False(File.Exists(sFile))
        ' It is archived under a folder named by today's date in yyyyMMdd form.
        Assert.True(File.Exists(Path.Combine(mclsServer.AgencyFolder, "Download", "TSK2251", "Archive", Date.Today.ToString("yyyyMMdd"), "two.al3")))
    End Sub

    <Fact>
    Public Sub ImportAL3FileTaskMovesAMalformedFileToTheErrorFolderWithAVerificationError()
        Dim w As CPolicyWorld = NewPolicyWorld(2252)
        Const AL3_FILE As String = "Download\TSK2252\Working\bad.al3"
        ' An empty policy number makes a transaction with no 5BPI group.
        Dim sFile As String = AgencyFile(AL3_FILE, AL3Text(w, ""))

        Dim sRequestID As String = CStr(CallOK(w.SessionClientID, 12, 41, AL3_FILE, w.GroupProfileID, w.EntityID, 0, False).DeSerializeParamData())

        ' A file whose policies all fail verification answers ipfVerificationError.
        Assert.Equal(CInt(PhxPolenv.enumImportAL3PolicyFileResults.ipfVerificationError), Results(w.SessionClientID, sRequestID).GetLong())
        Assert.Equal("3|1|None of the policies were imported due to verification errors.", CStr(CallOK(w.SessionClientID, 12, 43, sRequestID).DeSerializeParamData()))
        Assert.False(File.Exists(sFile))
        ' The bad file goes to that date's Error folder, with ".error" appended to its name.
        Assert.True(File.Exists(Path.Combine(mclsServer.AgencyFolder, "Download", "TSK2252", "Error", Date.Today.ToString("yyyyMMdd"), "bad.al3.error")))
    End Sub

    <Fact>
    Public Sub DownloadsFilesAreImportedAfterItIntoTheGroupsPoliciesOrTheErrorFolder()
        Dim w As CPolicyWorld = NewPolicyWorld(2253)
        ' The group downloads for the entity, whose contract the files name.
        mclsServer.Execute("Agency", "INSERT INTO CompanyDownload (EntityID, Group_ProfileID) VALUES (@E, @G); " & _
            "INSERT INTO CompanyContractNo (CompanyGroupID, EntityID, BranchID, ContractNo) SELECT G.CompanyGroupID, @E, B.BranchID, 'KTSK2253' " & _
            "FROM CompanyGroup G, Branch B WHERE G.ProfileID = @G AND B.EntityID = @E", "@E", w.EntityID, "@G", w.GroupProfileID)
        Dim sFtpRoot As String = Path.Combine(mclsServer.Root, "ftp2253")
        Directory.CreateDirectory(Path.Combine(sFtpRoot, "al3"))
        ' One file that can be imported and one without its policy group.
        File.WriteAllText(Path.Combine(sFtpRoot, "al3", "good.al3"), AL3Text(w, "DL-2253"))
        File.WriteAllText(Path.Combine(sFtpRoot, "al3", "bad.al3"), AL3Text(w, ""))

        Dim iDownloadID As Integer
        Dim iPort As Integer
        Using clsFtp As ServiceProvider = ServerFixture.StartFtpServer(sFtpRoot, iPort)
            ' As in the earlier download test, the settings are written only once the port is
            ' known.
            mclsServer.Execute("Agency", "INSERT INTO FTPSetting (EntityID, Group_ProfileID, FTPMethod, FTPAddress, FTPUID, FTPPWD, FTPDLPath) " & _
                "VALUES (@E, @G, 'FTP', @Address, 'anonymous', 'test@agency.example', 'al3')", "@E", w.EntityID, "@G", w.GroupProfileID, "@Address", "127.0.0.1:" & iPort)
            Try
                ' The download answers its PMRequestID. The import that follows is queued later,
                ' so it has a higher ID.
                iDownloadID = CInt(CallOK(w.SessionClientID, 23, 2, w.EmployeeID).DeSerializeParamData())
                ' Results takes the request ID as text.
                Results(w.SessionClientID, CStr(iDownloadID))
            Finally
                mclsServer.Execute("Agency", "DELETE FROM FTPSetting WHERE EntityID = @E", "@E", w.EntityID)
            End Try
        End Using

        ' The import is a separate request, queued after the download finishes.
        Dim clsProcess = WaitForRow("PHXSYS", "SELECT PMRequestID FROM PMRequest WHERE PMRequestID > @D AND FunctionName = 'SELRENORTasks.CProcessDownloadTask'", "@D", iDownloadID)
        Results(w.SessionClientID, CStr(clsProcess("PMRequestID")))
        Dim sFolder As String = Path.Combine(mclsServer.AgencyFolder, "Download", "TSK2253")
        ' Working is empty: the good file was imported and the bad one was moved to Error.
        Assert.Empty(Directory.GetFiles(Path.Combine(sFolder, "Working")))
        ' The imported policy is tracked with the activity "Policy Download".
        Assert.Equal("Policy Download", CStr(mclsServer.Row("Agency", "SELECT T.ActivityDesc FROM Policy P JOIN PolTracking T ON T.PolicyID = P.PolicyID " & _
            "WHERE P.PolicyNo = 'DL-2253' AND P.EntityID = @E", "@E", w.EntityID)("ActivityDesc")))
        Assert.True(File.Exists(Path.Combine(sFolder, "Error", Date.Today.ToString("yyyyMMdd"), "bad.al3.error")))
    End Sub

#End Region

#Region " Helpers "

    ''' <summary>An employee of the entity with a profile (and its e-mail address).</summary>
    Private Function NewEmployee(ByVal iEntityID As Integer, ByVal sName As String, ByVal sEmail As String) As Integer
        ' The profile (class 7) and the employee are made in two batches, each returning its
        ' SCOPE_IDENTITY. The user name is the employee's name.
        Dim iProfileID As Integer = CInt(mclsServer.Row("Agency", "INSERT INTO Profile (ProfileClassID, EntityID, Name, Email) VALUES (7, @E, @Name, @Email); " & _
            "SELECT CAST(SCOPE_IDENTITY() AS int) AS ID", "@E", iEntityID, "@Name", sName, "@Email", sEmail)("ID"))
        ' The Employee ID is answered, not the profile ID.
        Return CInt(mclsServer.Row("Agency", "INSERT INTO Employee (UserName, ProfileID, EntityID) VALUES (@Name, @ProfileID, @E); " & _
            "SELECT CAST(SCOPE_IDENTITY() AS int) AS ID", "@Name", sName, "@ProfileID", iProfileID, "@E", iEntityID)("ID"))
    End Function

    ''' <summary>A client (or prospect) of the entity in Salem.</summary>
    Private Function NewClient(ByVal iEntityID As Integer, ByVal sName As String, ByVal bProspect As Boolean) As Integer
        ' A client profile (class 1) whose code is its name.
        Dim iProfileID As Integer = CInt(mclsServer.Row("Agency", "INSERT INTO Profile (ProfileClassID, EntityID, Name, Code) VALUES (1, @E, @Name, @Name); " & _
            "SELECT CAST(SCOPE_IDENTITY() AS int) AS ID", "@E", iEntityID, "@Name", sName)("ID"))
        ' Every client gets the same address line and city, which the letter test reads back.
        mclsServer.Execute("Agency", "INSERT INTO Address (ProfileID, Addr1, City) VALUES (@ID, '1 Main St', 'Salem'); " & _
            "INSERT INTO Client (ProfileID, Prospect) VALUES (@ID, @Prospect)", "@ID", iProfileID, "@Prospect", bProspect)
        ' The profile ID is answered, and the tasks take it as the owner ID.
        Return iProfileID
    End Function

    Private Function NewPolicy(ByVal iClient As Integer, ByVal sPolicyNo As String) As Integer
        ' A bare policy row of the client.
        Return CInt(mclsServer.Row("Agency", "INSERT INTO Policy (Client_ProfileID, PolicyNo) VALUES (@C, @No); " & _
            "SELECT CAST(SCOPE_IDENTITY() AS int) AS ID", "@C", iClient, "@No", sPolicyNo)("ID"))
    End Function

    ''' <summary>
    ''' A marketing task of the entity and the employee, due a minute ago, with the columns given by
    ''' name and value; the server's task manager queues it.
    ''' </summary>
    Private Function NewMarketingTask(ByVal iEntityID As Integer, ByVal sTaskType As String, ByVal sClassName As String, _
            ByVal iEmployeeID As Integer, ByVal ParamArray oaColumnsAndValues() As Object) As Integer
        ' These are the fixed columns; ProcessName gets the same @TaskType value as TaskType.
        Dim sbColumns As New StringBuilder("EntityID, TaskType, ProcessName, ClassName, SendDt, EmployeeID")
        Dim sbValues As New StringBuilder("@EntityID, @TaskType, @TaskType, @ClassName, @SendDt, @EmployeeID")
        Dim clsArgs As New List(Of Object) From {"@EntityID", iEntityID, "@TaskType", sTaskType, "@ClassName", sClassName, _
            "@SendDt", Date.Now.AddMinutes(-1), "@EmployeeID", iEmployeeID}
        ' The ParamArray holds name and value pairs, so its length must be even; with an odd count
        ' the last pair reads past the end.
        For i As Integer = 0 To oaColumnsAndValues.Length - 1 Step 2
            ' Column names go into the SQL text, and only values are bound. For "Title", "Renewal
            ' letter", the columns gain ", Title", the values gain ", @Title", and the arguments
            ' gain "@Title" and its value.
            sbColumns.Append(", " & CStr(oaColumnsAndValues(i)))
            sbValues.Append(", @" & CStr(oaColumnsAndValues(i)))
            clsArgs.Add("@" & CStr(oaColumnsAndValues(i)))
            clsArgs.Add(oaColumnsAndValues(i + 1))
        Next
        ' The new MktTaskID is answered.
        Return CInt(mclsServer.Row("Agency", "INSERT INTO MktTask (" & sbColumns.ToString() & ") VALUES (" & sbValues.ToString() & "); " & _
            "SELECT CAST(SCOPE_IDENTITY() AS int) AS ID", clsArgs.ToArray())("ID"))
    End Function

    ''' <summary>
    ''' The results of the request that the server queued for the marketing task, followed through
    ''' CProcessStatus to its end; the marketing task is then processed.
    ''' </summary>
    Private Function FollowMarketingTask(ByVal iClientID As Integer, ByVal iTaskID As Integer, ByVal sFunctionName As String, _
            ByVal iEmployeeID As Integer) As CRPCBag
        ' The server queues the request, then marks the marketing task in process.
        WaitForRow("Agency", "SELECT Status FROM MktTask WHERE MktTaskID = @ID AND Status > 0", "@ID", iTaskID)
        ' MAX over no rows still returns one row holding NULL; HAVING drops that row, so
        ' WaitForRow keeps waiting until the request exists. The newest request of that function
        ' and employee is taken.
        Dim clsRequest = WaitForRow("PHXSYS", "SELECT MAX(PMRequestID) AS ID FROM PMRequest WHERE FunctionName = @Name AND EmployeeID = @Employee " & _
            "HAVING MAX(PMRequestID) IS NOT NULL", "@Name", sFunctionName, "@Employee", iEmployeeID)
        ' Results follows the request to its end.
        Dim clsResults As CRPCBag = Results(iClientID, CStr(clsRequest("ID")))
        ' Once the request is done, the marketing task should be processed, with status 2.
        Assert.Equal(2, CInt(mclsServer.Row("Agency", "SELECT Status FROM MktTask WHERE MktTaskID = @ID", "@ID", iTaskID)("Status")))
        Return clsResults
    End Function

    Private Function LastRequestID() As Integer
        ' MAX over an empty table gives DBNull, which is read as 0.
        Dim oID As Object = mclsServer.Row("PHXSYS", "SELECT MAX(PMRequestID) AS ID FROM PMRequest")("ID")
        Return If(IsDBNull(oID), 0, CInt(oID))
    End Function

    ''' <summary>
    ''' The results of a request, read through CProcessStatus once its status (legacy "status,text")
    ''' is done (2); an error or abort fails the test with the request's text.
    ''' </summary>
    Private Function Results(ByVal iClientID As Integer, ByVal sRequestID As String) As CRPCBag
        ' The request gets up to 60 seconds to finish.
        Dim dtEnd As Date = Date.UtcNow.AddSeconds(60)
        Do
            ' Object 15, method 1 answers "status,text".
            Dim sStatus As String = CStr(CallOK(iClientID, 15, 1, sRequestID).DeSerializeParamData())
            ' A status starting with "2," means the request is done.
            If sStatus.StartsWith("2,") Then Exit Do
            ' CProcessStatus reads the text before the status: the next reply holds the last text.
            If sStatus >= "3" OrElse Date.UtcNow > dtEnd Then
                ' The status is compared as text, so "1,..." keeps waiting while "3,..." to
                ' "9,..." stop here.
                Throw New Xunit.Sdk.XunitException("Request " & sRequestID & ": " & CStr(CallOK(iClientID, 15, 1, sRequestID).DeSerializeParamData()))
            End If
            ' The status is polled five times a second.
            Thread.Sleep(200)
        Loop
        ' Method 2 answers the results bag.
        Return ServerFixture.Bag(CallOK(iClientID, 15, 2, sRequestID))
    End Function

    ''' <summary>A desktop search's rows ("ViewType:Name"), from the request that CDeskTop queued.</summary>
    Private Function Search(ByVal iClientID As Integer, ByVal iMethodType As Integer, ByVal ParamArray oaValues() As Object) As IEnumerable(Of String)
        ' Entity 2108, the desktop test's entity, always goes first in the bag.
        Dim clsValues As New List(Of Object) From {2108}
        clsValues.AddRange(oaValues)
        ' Object 29, with the search kind as the method, queues the search and answers the request
        ' ID.
        Dim sRequestID As String = BagOf(Send(iClientID, 29, iMethodType, clsValues.ToArray())).GetString()
        ' List query rows have no ViewType, so an empty kind is written before the colon.
        Return ServerFixture.Rows(CType(Results(iClientID, sRequestID).GetRecordSet(), ADODB.Recordset)) _
            .Select(Function(r) If(r.ContainsKey("ViewType"), CStr(r("ViewType")), "") & ":" & CStr(r("Name"))).ToList()
    End Function

    ''' <summary>The rows of an agency query, by column name.</summary>
    Private Function Rows(ByVal sSQL As String, ByVal ParamArray oaNamesAndValues() As Object) As List(Of Dictionary(Of String, Object))
        Dim clsRows As New List(Of Dictionary(Of String, Object))
        ' This is a direct connection to the Agency catalog with the tests login, outside the
        ' server.
        Using clsConnection As New SqlConnection("Data Source=" & mclsServer.DBServer & ";Initial Catalog=Agency;User ID=tests;Password=tests")
            clsConnection.Open()
            Dim clsCommand As New SqlCommand(sSQL, clsConnection)
            For i As Integer = 0 To oaNamesAndValues.Length - 1 Step 2
                ' Parameters come in name and value pairs, as in NewMarketingTask.
                clsCommand.Parameters.AddWithValue(CStr(oaNamesAndValues(i)), oaNamesAndValues(i + 1))
            Next
            Using clsReader As SqlDataReader = clsCommand.ExecuteReader()
                While clsReader.Read()
                    ' Column names are looked up without regard to case.
                    Dim clsRow As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To clsReader.FieldCount - 1
                        clsRow(clsReader.GetName(i)) = clsReader.GetValue(i)
                    Next
                    clsRows.Add(clsRow)
                End While
            End Using
        End Using
        ' The list is empty when the query finds no rows.
        Return clsRows
    End Function

    ''' <summary>The first row of a query, waiting up to 60 seconds for it.</summary>
    Private Function WaitForRow(ByVal sCatalog As String, ByVal sSQL As String, ByVal ParamArray oaNamesAndValues() As Object) As Dictionary(Of String, Object)
        Dim dtEnd As Date = Date.UtcNow.AddSeconds(60)
        Do
            ' Row answers Nothing while no row matches.
            Dim clsRow As Dictionary(Of String, Object) = mclsServer.Row(sCatalog, sSQL, oaNamesAndValues)
            If clsRow IsNot Nothing Then Return clsRow
            ' After 60 seconds this fails, naming the SQL.
            Assert.True(Date.UtcNow < dtEnd, "no row: " & sSQL)
            Thread.Sleep(200)
        Loop
    End Function

    ''' <summary>A method's result param, failing the test on an error reply.</summary>
    Private Function CallOK(ByVal iClientID As Integer, ByVal iObjType As Integer, ByVal iMethodType As Integer, _
            ByVal ParamArray oaValues() As Object) As CPhxParam
        ' CallOK always sends in the clear.
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, ServerFixture.Method(iObjType, iMethodType, oaValues))
        ' The error text is read only on a failed reply, where Params(1) carries it.
        Assert.True(clsReply.MessageType = 100, If(clsReply.MessageType = 100, "", ServerFixture.ErrorText(clsReply.Methods(0).Params(1))))
        ' Params(2) is the result param.
        Return clsReply.Methods(0).Params(2)
    End Function

    ''' <summary>A method whose bag holds the values (Integer as a long, String, Boolean, Date); its result param.</summary>
    Private Function Send(ByVal iClientID As Integer, ByVal iObjType As Integer, ByVal iMethodType As Integer, _
            ByVal ParamArray oaValues() As Object) As CPhxParam
        Dim clsBag As New CRPCBag
        For Each oValue As Object In oaValues
            ' The checks run in this order. Anything else, including Short and Nothing, goes
            ' through CInt as a long (Nothing becomes 0), and a value CInt cannot convert throws.
            If TypeOf oValue Is String Then
                clsBag.AddString(CStr(oValue))
            ElseIf TypeOf oValue Is Boolean Then
                clsBag.AddBoolean(CBool(oValue))
            ElseIf TypeOf oValue Is Date Then
                clsBag.AddDate(CDate(oValue))
            Else
                clsBag.AddLong(CInt(oValue))
            End If
        Next
        ' The bag is the method's single value.
        Return CallOK(iClientID, iObjType, iMethodType, clsBag)
    End Function

    ''' <summary>An entity with a branch, a client, an employee with a session and a company of a company group.</summary>
    Private Class CPolicyWorld
        Public EntityID As Integer
        Public ClientID As Integer
        Public EmployeeID As Integer
        ''' <summary>
        ''' The client ID that AddSession answered, not the session number.
        ''' </summary>
        Public SessionClientID As Integer
        ''' <summary>
        ''' The company group's profile ID, which the policy methods take as the group.
        ''' </summary>
        Public GroupProfileID As Integer
        ''' <summary>
        ''' The company, whose NAICCode AL3Text rewrites.
        ''' </summary>
        Public CompanyNAICID As Integer
    End Class

    Private Function NewPolicyWorld(ByVal iSessionID As Short) As CPolicyWorld
        Dim w As New CPolicyWorld
        ' "TSK" plus the session number starts every profile name, and it is also the employee's
        ' user name and the group's CSETName.
        Dim sName As String = "TSK" & iSessionID
        ' The profile classes used are 11 entity, 10 branch, 1 client, 7 clerk, 6 group and 13
        ' company. The entity, branch, group and company profiles get no EntityID.
        Const PROFILE As String = "INSERT INTO Profile (ProfileClassID, Name, Code, EntityID) VALUES (@Class, @Name, @Name, @E)"
        ' The entity's profile is made first, since the Entity row refers to it.
        w.EntityID = mclsServer.NewID("INSERT INTO Entity (ProfileID) VALUES (@P)", "@P", mclsServer.NewID(PROFILE, "@Class", 11, "@Name", sName & " Entity", "@E", Nothing))
        mclsServer.NewID("INSERT INTO Branch (EntityID, ProfileID) VALUES (@E, @P)", "@E", w.EntityID, "@P", mclsServer.NewID(PROFILE, "@Class", 10, "@Name", sName & " Branch", "@E", Nothing))
        w.ClientID = mclsServer.NewID(PROFILE, "@Class", 1, "@Name", sName & " Client", "@E", w.EntityID)
        w.EmployeeID = mclsServer.NewID("INSERT INTO Employee (UserName, ProfileID, EntityID) VALUES (@U, @P, @E)", _
            "@U", sName, "@P", mclsServer.NewID(PROFILE, "@Class", 7, "@Name", sName & " Clerk", "@E", w.EntityID), "@E", w.EntityID)
        ' The session is for the clerk, with the employee ID narrowed to Short.
        w.SessionClientID = mclsServer.AddSession(iSessionID, CShort(w.EmployeeID), sName)
        w.GroupProfileID = mclsServer.NewID(PROFILE, "@Class", 6, "@Name", sName & " Group", "@E", Nothing)
        Dim iGroupID As Integer = mclsServer.NewID("INSERT INTO CompanyGroup (ProfileID, CSETName) VALUES (@P, @C)", "@P", w.GroupProfileID, "@C", sName)
        ' The NAIC code starts as the world's name, and AL3Text replaces it.
        w.CompanyNAICID = mclsServer.NewID("INSERT INTO CompanyNAIC (ProfileID, CompanyGroupID, NAICCode, EntityID) VALUES (@P, @G, @N, @E)", _
            "@P", mclsServer.NewID(PROFILE, "@Class", 13, "@Name", sName & " Company", "@E", Nothing), "@G", iGroupID, "@N", sName, "@E", w.EntityID)
        Return w
    End Function

    ''' <summary>The recordsets of a collection param, in order.</summary>
    Private Shared Function Recordsets(ByVal clsParam As CPhxParam) As List(Of ADODB.Recordset)
        Dim clsList As New List(Of ADODB.Recordset)
        ' Param bytes before offset 6 are skipped. From there, each recordset is a 4-byte length
        ' followed by that many ADTG bytes.
        Dim iOffset As Integer = 6
        Do While iOffset < clsParam.PLength
            Dim iLength As Integer = BitConverter.ToInt32(clsParam.Param, iOffset)
            Dim bytaAdtg(iLength - 1) As Byte
            Array.Copy(clsParam.Param, iOffset + 4, bytaAdtg, 0, iLength)
            clsList.Add(CADOConverter.AdtgBytesToRecordset(bytaAdtg))
            ' For example, a first length of 100 read at offset 6 gives data at 10 to 109, and the
            ' next length is read at 110.
            iOffset += 4 + iLength
        Loop
        Return clsList
    End Function

    ''' <summary>The bytes packed in a recordset (CPolicyUtility.PackBytesInRecordset).</summary>
    Private Shared Function Unpack(ByVal rs As ADODB.Recordset) As Byte()
        ' The recordset's mBinary field holds the bytes.
        Return CType(rs.Fields("mBinary").Value, Byte())
    End Function

    ''' <summary>The XSet reader of the server's node definition (policy method 10).</summary>
    Private Function XDB(ByVal iClientID As Integer) As CXDB
        Dim clsXDB As New CXDB
        ' Object 12, method 10 answers the node definition's ADTG bytes, and Initialize must
        ' succeed on them.
        Assert.True(clsXDB.Initialize(CADOConverter.AdtgBytesToRecordset(CType(CallOK(iClientID, 12, 10).DeSerializeParamData(), Byte()))))
        Return clsXDB
    End Function

    ''' <summary>
    ''' A new personal auto policy of the world's client and company as the client makes it before a
    ''' save: the header of a new policy (policy method 6), the line's empty XSet (method 5) with its
    ''' policy row and what the action adds. Answers the XSet's bytes and the header.
    ''' </summary>
    Private Function NewPolicyXSet(ByVal w As CPolicyWorld, ByVal sPolicyNo As String, ByVal decPremium As Decimal, _
            Optional ByVal clsFill As Action(Of CXSet) = Nothing) As Tuple(Of Byte(), ADODB.Recordset)
        ' Method 6 answers the new policy's header for the entity and client.
        Dim rsHeader As ADODB.Recordset = Recordsets(CallOK(w.SessionClientID, 12, 6, w.EntityID, w.ClientID, 0))(0)
        ' Method 5 answers the empty AUTOP XSet packed in recordset 0, with its policy row in
        ' recordset 1.
        Dim clsNew As List(Of ADODB.Recordset) = Recordsets(CallOK(w.SessionClientID, 12, 5, "AUTOP", rsHeader))
        Dim clsXDB As CXDB = XDB(w.SessionClientID)
        Dim clsXSet As CXSet = clsXDB.BytesToXSet(Unpack(clsNew(0)))
        ' A PolicyInfo node holds the number and the premium.
        Dim sPolicy As String = clsXSet.AddNew("PolicyInfo")("XSETID").Value.ToString()
        clsXSet.Field(sPolicy, "PolicyNo").Value = sPolicyNo
        clsXSet.Field(sPolicy, "CurTermAmt").Value = decPremium
        ' The caller's fill runs after PolicyInfo is set and before the XSet is turned into bytes.
        If clsFill IsNot Nothing Then clsFill(clsXSet)
        ' The policy row from method 5 replaces the header from method 6.
        rsHeader = clsNew(1)
        rsHeader.Fields("PolicyNo").Value = sPolicyNo
        rsHeader.Fields("CompanyNAICID").Value = w.CompanyNAICID
        ' The line's ID is looked up by its code.
        rsHeader.Fields("PolLOBID").Value = CInt(mclsServer.Row("Agency", "SELECT PolLOBID FROM PolLOB WHERE LOBCd = 'AUTOP'")("PolLOBID"))
        rsHeader.Fields("EffDt").Value = New Date(2024, 1, 1)
        rsHeader.Fields("ExpDt").Value = New Date(2025, 1, 1)
        ' Update writes the field values into the disconnected row.
        rsHeader.Update()
        Return Tuple.Create(clsXDB.XSetToBytes(clsXSet), rsHeader)
    End Function

    ''' <summary>The new policy saved as the client saves it (policy method 9); answers its ID.</summary>
    Private Function SaveNewPolicy(ByVal w As CPolicyWorld, ByVal sPolicyNo As String, ByVal decPremium As Decimal, _
            Optional ByVal clsFill As Action(Of CXSet) = Nothing) As Integer
        Dim clsNew As Tuple(Of Byte(), ADODB.Recordset) = NewPolicyXSet(w, sPolicyNo, decPremium, clsFill)
        ' Method 9 saves at once: recordset 0 holds Result (1 on success), and recordset 1 holds
        ' the new PolicyID.
        Dim clsSaved As List(Of ADODB.Recordset) = Recordsets(CallOK(w.SessionClientID, 12, 9, clsNew.Item1, clsNew.Item2, 0))
        Assert.Equal(1, CInt(clsSaved(0).Fields("Result").Value))
        Return CInt(clsSaved(1).Fields("PolicyID").Value)
    End Function

    ''' <summary>
    ''' A client of the world's entity with its sort name and first address line, made at the time
    ''' given (Nothing: an older client, of no time).
    ''' </summary>
    Private Function AssignmentClient(ByVal w As CPolicyWorld, ByVal sName As String, ByVal sSortName As String, ByVal sAddr1 As String, _
            ByVal oCreated As Object) As Integer
        ' The created time is passed as given; Nothing marks an older client.
        Dim iProfileID As Integer = mclsServer.NewID("INSERT INTO Profile (ProfileClassID, EntityID, Name, SortName, CreatedDate) VALUES (1, @E, @Name, @Sort, @Created)", _
            "@E", w.EntityID, "@Name", sName, "@Sort", sSortName, "@Created", oCreated)
        ' Every client gets the same city, with the address line given.
        mclsServer.Execute("Agency", "INSERT INTO Address (ProfileID, Addr1, City) VALUES (@ID, @Addr1, 'Salem')", "@ID", iProfileID, "@Addr1", sAddr1)
        Return iProfileID
    End Function

    ''' <summary>A policy of the client with the world's company.</summary>
    Private Function GroupPolicy(ByVal w As CPolicyWorld, ByVal iClient As Integer, ByVal sPolicyNo As String) As Integer
        ' The policy is inserted directly, not through the policy methods.
        Return mclsServer.NewID("INSERT INTO Policy (Client_ProfileID, EntityID, CompanyNAICID, PolicyNo) VALUES (@C, @E, @N, @No)", _
            "@C", iClient, "@E", w.EntityID, "@N", w.CompanyNAICID, "@No", sPolicyNo)
    End Function

    ''' <summary>An AL3 group: its name, its 3-digit length and the fields at their 1-based positions.</summary>
    Private Shared Function AL3Group(ByVal sName As String, ByVal iLength As Integer, ByVal ParamArray oaFields() As Object) As String
        ' The group starts as spaces of its full length.
        Dim ac() As Char = New String(" "c, iLength).ToCharArray()
        ' The name and length fill the first 7 characters, so the name must be 4 characters long:
        ' "1MHG" with 100 gives "1MHG100".
        Call (sName & iLength.ToString("000")).CopyTo(0, ac, 0, 7)
        For i As Integer = 0 To oaFields.Length - 1 Step 2
            ' Each field is copied at its 1-based position. A field that runs past the group's
            ' length throws.
            CStr(oaFields(i + 1)).CopyTo(0, ac, CInt(oaFields(i)) - 1, CStr(oaFields(i + 1)).Length)
        Next
        Return New String(ac)
    End Function

    ''' <summary>
    ''' An AL3 file's text of the world's contract ("K" and its group's code): a new personal auto
    ''' policy of the world's company for each number (an empty one: without its policy group). The
    ''' company's NAIC code becomes "N" and the code's digits, which fit the AL3 field.
    ''' </summary>
    Private Function AL3Text(ByVal w As CPolicyWorld, ByVal ParamArray saPolicyNos() As String) As String
        ' The group's code, such as "TSK2251".
        Dim sCode As String = CStr(mclsServer.Row("Agency", "SELECT CSETName FROM CompanyGroup WHERE ProfileID = @G", "@G", w.GroupProfileID)("CSETName"))
        ' Substring(3) drops "TSK", so "TSK2251" gives "N2251".
        Dim sNAIC As String = "N" & sCode.Substring(3)
        ' The company's NAIC code is set to match the file, so the import finds the company.
        mclsServer.Execute("Agency", "UPDATE CompanyNAIC SET NAICCode = @N WHERE CompanyNAICID = @C", "@N", sNAIC, "@C", w.CompanyNAICID)
        ' The header group carries the contract number at position 47.
        Dim sb As New StringBuilder(AL3Group("1MHG", 100, 47, "K" & sCode, 79, "000001") & vbCrLf)
        For i As Integer = 0 To saPolicyNos.Length - 1
            ' Each policy gets one transaction group, with its sequence number at 143; the first
            ' is "0001".
            sb.Append(AL3Group("2TRG", 220, 22, "3", 143, (i + 1).ToString("0000"), 168, "NBS", 205, "20240301") & vbCrLf)
            ' The policy group is written only when a number is given.
            If saPolicyNos(i).Length > 0 Then sb.Append(AL3Group("5BPI", 300, 11, "F10001", 31, saPolicyNos(i), 66, sNAIC, 72, "AUTOP", _
                258, "20240301", 266, "20250301") & vbCrLf)
            sb.Append(AL3Group("5BIS", 200, 11, "B10001", 17, "F15BPI0001", 31, "P", 40, "ANN", 67, sCode) & vbCrLf)
            sb.Append(AL3Group("9BIS", 130, 11, "B20001", 17, "F15BPI0001", 31, "1 Main St", 91, "Barre", 110, "VT", 112, "05641") & vbCrLf)
        Next
        ' The file ends with a 3MTG group that is blank after its name and length.
        Return sb.Append(AL3Group("3MTG", 240) & vbCrLf).ToString()
    End Function

    ''' <summary>Writes the text as a file of the agency's folder (its name relative to it); returns its path.</summary>
    Private Function AgencyFile(ByVal sName As String, ByVal sText As String) As String
        ' Backslashes in the relative name become the platform's separator.
        Dim sFile As String = Path.Combine(mclsServer.AgencyFolder, sName.Replace("\"c, Path.DirectorySeparatorChar))
        ' This creates any missing folders of the path.
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllText(sFile, sText)
        Return sFile
    End Function

    Private Function PolicyClient(ByVal iPolicyID As Integer) As Integer
        Return CInt(mclsServer.Row("Agency", "SELECT Client_ProfileID FROM Policy WHERE PolicyID = @ID", "@ID", iPolicyID)("Client_ProfileID"))
    End Function

    ''' <summary>
    ''' The result of a company group task that a policy method (its bag of the values) starts: the
    ''' task's key, its status (method 53, "status|text") followed to its end (2), then its result
    ''' (method 54).
    ''' </summary>
    Private Function TaskResult(ByVal w As CPolicyWorld, ByVal iMethodType As Integer, ByVal ParamArray oaValues() As Object) As String
        ' The task's key is the first string of the answer bag.
        Dim sKey As String = BagOf(Send(w.SessionClientID, 12, iMethodType, oaValues)).GetString()
        Dim dtEnd As Date = Date.UtcNow.AddSeconds(60)
        Do
            Dim sStatus As String = BagOf(Send(w.SessionClientID, 12, 53, sKey)).GetString()
            If sStatus.StartsWith("2|") Then Exit Do
            ' The status is "status|text", compared as text: "3" and above, or a negative status,
            ' fails with the status shown.
            If sStatus >= "3" OrElse sStatus.StartsWith("-") OrElse Date.UtcNow > dtEnd Then Throw New Xunit.Sdk.XunitException("Task " & sKey & ": " & sStatus)
            Thread.Sleep(200)
        Loop
        ' Method 54 answers the result string.
        Return BagOf(Send(w.SessionClientID, 12, 54, sKey)).GetString()
    End Function

    Private Shared Function BagOf(ByVal clsParam As CPhxParam) As CRPCBag
        Return ServerFixture.Bag(clsParam)
    End Function

    ''' <summary>A message that the test's SMTP listener received: its envelope and its data.</summary>
    Private Class CMail
        Public From As String
        ''' <summary>
        ''' Recipients are kept in the order the RCPT lines came.
        ''' </summary>
        Public ReadOnly Recipients As New List(Of String)
        ''' <summary>
        ''' This is the message text, headers and body, without the terminating dot.
        ''' </summary>
        Public Data As String
    End Class

    ''' <summary>
    ''' Listens on the SMTP port of the settings, runs the action and answers the first client as an
    ''' SMTP server does until it quits (60 seconds at most); returns the message it sent.
    ''' </summary>
    Private Function ReceiveMail(ByVal actStart As Action) As CMail
        ' The listener takes the loopback address at the fixture's SMTP port and starts before the
        ' action, so the server's connection finds it.
        Dim clsListener As New TcpListener(IPAddress.Loopback, mclsServer.SmtpPort)
        clsListener.Start()
        Try
            actStart()
            Dim dtEnd As Date = Date.UtcNow.AddSeconds(60)
            ' Pending is polled rather than blocking in AcceptTcpClient, so a message that never
            ' comes fails after 60 seconds.
            Do Until clsListener.Pending()
                If Date.UtcNow > dtEnd Then Throw New Xunit.Sdk.XunitException("No message arrived")
                Thread.Sleep(100)
            Loop
            Dim clsMail As New CMail
            Using clsClient As TcpClient = clsListener.AcceptTcpClient()
                Dim clsStream As NetworkStream = clsClient.GetStream()
                ' Each read waits up to 30 seconds.
                clsStream.ReadTimeout = 30000
                Dim clsReader As New StreamReader(clsStream, Encoding.ASCII)
                ' AutoFlush sends each reply at once, and SMTP lines end in CRLF.
                Dim clsWriter As New StreamWriter(clsStream, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
                ' "MAIL FROM:<x>" gives x: the text after the "<", with the ">" trimmed.
                Dim Address = Function(sLine As String) sLine.Substring(sLine.IndexOf("<"c) + 1).TrimEnd(">"c)
                ' The greeting that a client waits for before sending its first command.
                clsWriter.WriteLine("220 localhost")
                Do
                    Dim sLine As String = clsReader.ReadLine()
                    If sLine Is Nothing Then Exit Do
                    ' The command is the line's first word, in any case. HELO, EHLO and other
                    ' commands fall through to the 250 OK.
                    Select Case sLine.Split(" "c)(0).ToUpperInvariant()
                        Case "MAIL"
                            clsMail.From = Address(sLine)
                        Case "RCPT"
                            clsMail.Recipients.Add(Address(sLine))
                        Case "DATA"
                            ' After 354, lines are read up to the lone ".".
                            clsWriter.WriteLine("354 end with .")
                            Dim sbData As New StringBuilder
                            Do
                                Dim sData As String = clsReader.ReadLine()
                                If sData Is Nothing OrElse sData = "." Then Exit Do
                                sbData.AppendLine(sData)
                            Loop
                            ' The collected lines are the message, answered by the 250 below.
                            clsMail.Data = sbData.ToString()
                        Case "QUIT"
                            ' QUIT gets 221 and leaves before the 250.
                            clsWriter.WriteLine("221 bye")
                            Exit Do
                    End Select
                    ' Every other command, and the end of DATA, gets 250.
                    clsWriter.WriteLine("250 OK")
                Loop
            End Using
            Return clsMail
        Finally
            ' The listener stops even when the action or the wait fails.
            clsListener.Stop()
        End Try
    End Function

#End Region

End Class
