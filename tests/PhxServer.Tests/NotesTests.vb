Imports MelviVan
Imports PhxCompS
Imports PhxLibS

''' <summary>
''' Notes (object 5), the calendar (9), the letter editor (6), the template manager (39), coverage templates (18)
''' and the doc box (32), through the started server on rows each test puts in (sessions 1300-1399).
''' </summary>
<Collection("Server")>
Public Class NotesTests

    ''' <summary>
    ''' Object-type numbers that CallOK sends with a method number. Every call in a region goes
    ''' through one of these, so changing a value sends all of that region's calls to another
    ''' object.
    ''' </summary>
    Private Const NOTES As Integer = 5
    Private Const CALENDAR As Integer = 9
    Private Const LETTERS As Integer = 6
    Private Const COVER_TEMPLATES As Integer = 18
    Private Const TEMPLATES As Integer = 39

    ''' <summary>
    ''' This fixture is shared by every test of the Server collection, so all tests see one database
    ''' and one running server. Each test gets its own session number and its own fresh rows. Most
    ''' assertions narrow their results to IDs the test itself made, but some lists are keyed only
    ''' by a fixed entity number such as 22 or 23.
    ''' </summary>
    Private ReadOnly mclsServer As ServerFixture

    ''' <summary>
    ''' xUnit hands in the collection fixture through this constructor. Each test instance keeps the
    ''' same shared server and database.
    ''' </summary>
    Public Sub New(ByVal clsServer As ServerFixture)
        mclsServer = clsServer
    End Sub

#Region " Notes "

    <Fact>
    Public Sub NoteAddedWithStepsAndAssignedEmployeeIsReadAndListedByTypeAndTitle()
        ' Two employees are needed: the writer is the session user and the author of the history
        ' row, and the helper is the assigned employee whose reminder carries an appointment.
        Dim iWriter As Short = NewEmployee("Nora Writer")
        Dim iHelper As Short = NewEmployee("Hal Helper")
        Dim iClient As Integer = NewProfile(1, "Notes Client One")
        Dim iClientID As Integer = mclsServer.AddSession(1301, iWriter, "NOTES1")
        ' The helper's reminder at 14:00 for 180 minutes, its appointment as the client gives it: the bytes read in code page 1252.
        Dim dtReminder As Date = Date.Today.AddDays(1).AddHours(14)
        Dim sReminder As String = Text.Encoding.GetEncoding(1252).GetString(Appointment(iHelper, dtReminder, "Renewal call", iDuration:=180))

        ' The save bag is built in a fixed order. It holds two longs, then the heading, the
        ' assigned employees, the steps and the history recordsets, then a byte array, then the
        ' owner list twice and the note type list. The two-owner test and HeadingBag repeat this
        ' order, so any slot moved here must move there too.
        Dim clsBag As New CRPCBag
        clsBag.AddLong(1)
        clsBag.AddLong(0)
        clsBag.AddRecordSet(Recordset({"NoteTitleID", "RefSubType", "SubTitle", "AllowClearOnDownload"}, {0, "GEN", "Renewal call", 0}))
        ' Select True marks the helper as assigned. AppointmentID 0 with the packet string in
        ' AppointmentData asks for a new appointment, and the server fills in its ID; the calendar
        ' assertion below reads it back from the saved row.
        clsBag.AddRecordSet(Recordset({"EmployeeID", "AssignedToName", "Select", "AppointmentID", "Reminder", "Priority", _
                                       "AppointmentData", "ClearReminder", "SIS_MODFlag"}, _
                                      {CInt(iHelper), "Hal Helper", True, 0, "", 1, sReminder, False, 0}))
        ' Both steps carry SIS_MODFlag 1 and sort orders 1 and 2, one open and one completed. The
        ' assertion expects them back in that order with Completed read as False, then True.
        clsBag.AddRecordSet(Recordset({"SIS_MODFlag", "NoteStepID", "StepTemplateID", "Completed", "Steps", "Comments", "SortOrder"}, _
                                      {1, 0, 0, 0, "Call the client", "", 1}, {1, 0, 0, 1, "Send the quote", "sent", 2}))
        ' The history row uses action type 6, the same value NewNote writes into NoteHistory, and
        ' the writer as the adding employee.
        clsBag.AddRecordSet(Recordset({"SIS_MODFlag", "Added_EmployeeID", "NoteActionTypeID", "Content"}, _
                                      {1, CInt(iWriter), 6, "Client asked for a renewal quote."}))
        ' An empty byte array fills the slot after the four recordsets. The owner string is then
        ' sent twice, and the type list names the Client note type once for the single owner.
        clsBag.AddByteArray(New Byte() {})
        clsBag.AddString(CStr(iClient))
        clsBag.AddString(CStr(iClient))
        clsBag.AddString(CStr(NoteTypeID("Client")))

        ' The reply is a VB Collection of recordsets, which is 1-based. Item 1 is the heading, 2
        ' the assigned employees, 3 the steps and 4 the history, and the assertions below index it
        ' that way.
        Dim colNote As Collection = ServerFixture.Bag(CallOK(iClientID, NOTES, 3, clsBag)).GetRSCollection()

        Dim clsHeader As Dictionary(Of String, Object) = ServerFixture.Rows(colNote(1))(0)
        ' SubTitle and RefSubType are joined so that one assertion checks both heading columns:
        ' "Renewal call" plus "GEN".
        Assert.Equal("Renewal call GEN", clsHeader("SubTitle") & " " & clsHeader("RefSubType"))
        ' The employee recordset can hold rows that are not selected, so only rows with Select set
        ' count. Exactly the helper must remain, and that row's AppointmentID is reused below.
        Dim clsAssigned = ServerFixture.Rows(colNote(2)).Where(Function(r) CBool(r("Select"))).ToList()
        Assert.Equal({CInt(iHelper)}, clsAssigned.Select(Function(r) CInt(r("EmployeeID"))))
        Assert.Equal({"Call the client:False", "Send the quote:True"}, _
                     ServerFixture.Rows(colNote(3)).Select(Function(r) CStr(r("Steps")) & ":" & CBool(r("Completed"))))
        Assert.Equal({"Client asked for a renewal quote."}, ServerFixture.Rows(colNote(4)).Select(Function(r) CStr(r("Content"))))

        ' Read again, with the reminder's appointment, then listed by its owner and type, and its title by the type.
        Dim iNoteID As Integer = CInt(clsHeader("NoteID"))
        ' Calendar method 8 reads the appointments of a note. Each one is compared as
        ' start:duration:ID, for example tomorrow 14:00, then 180, then the ID the save gave the
        ' helper's row. Both sides format the date through the same culture, so they match only
        ' when the stored start equals dtReminder.
        Assert.Equal({dtReminder & ":180:" & CInt(clsAssigned(0)("AppointmentID"))}, ServerFixture.Rows(CallOK(iClientID, CALENDAR, 8, iNoteID) _
            .DeSerializeParamData()).Select(Function(r) CDate(r("StartDt")) & ":" & r("Duration") & ":" & r("AppointmentID")))
        ' Reading the note back by ID with method 2 must return the same four recordsets that the
        ' save returned.
        Assert.Equal(4, ServerFixture.Bag(CallOK(iClientID, NOTES, 2, LongsBag(1, iNoteID))).GetRSCollection().Count)
        ' Method 1 lists the owner's notes under code "C" and must return only this note. The same
        ' owner under "P" returns nothing.
        Dim clsList = ServerFixture.Rows(CallOK(iClientID, NOTES, 1, 1, iClient, "C").DeSerializeParamData())
        Assert.Equal({iNoteID}, clsList.Select(Function(r) CInt(r("NoteID"))))
        Assert.Empty(ServerFixture.Rows(CallOK(iClientID, NOTES, 1, 1, iClient, "P").DeSerializeParamData()))
        ' Titles by type name build up across tests that save Client notes, so this checks only
        ' that the title is present.
        Assert.Contains("Renewal call", ServerFixture.Rows(CallOK(iClientID, NOTES, 11, 1, "Client").DeSerializeParamData()) _
                        .Select(Function(r) CStr(r("SubTitle"))))
        ' Method 12 returns the caption of the owner, which is the profile name given to
        ' NewProfile.
        Assert.Equal("Notes Client One", ServerFixture.Rows(CallOK(iClientID, NOTES, 12, iClient, "Client").DeSerializeParamData())(0)("Caption"))
    End Sub

    <Fact>
    Public Sub NoteSavedForTwoOwnersIsEachOwnersOwnNoteWithItsStepAndHistoryOnce()
        Dim iWriter As Short = NewEmployee("Olga Owners")
        Dim iClientID As Integer = mclsServer.AddSession(1307, iWriter, "NOTES7")
        Dim iaOwners() As Integer = {NewProfile(1, "Owner One"), NewProfile(1, "Owner Two")}
        ' The owners are joined with "|", for example "501|502". The type list repeats the Client
        ' type once per owner in the same "|" form, so each owner is paired with a type by
        ' position.
        Dim sOwners As String = String.Join("|", iaOwners), iType As Integer = NoteTypeID("Client")

        Dim clsBag As CRPCBag = LongsBag(1, 0)
        clsBag.AddRecordSet(Recordset({"NoteTitleID", "RefSubType", "SubTitle", "AllowClearOnDownload"}, {0, "GEN", "Rate notice", 0}))
        ' Nothing fills the assigned-employees slot, so the note is saved with no assigned
        ' employee.
        clsBag.AddRecordSet(Nothing)
        clsBag.AddRecordSet(Recordset({"SIS_MODFlag", "NoteStepID", "StepTemplateID", "Completed", "Steps", "Comments", "SortOrder"}, {1, 0, 0, 0, "Call", "", 1}))
        clsBag.AddRecordSet(Recordset({"SIS_MODFlag", "Added_EmployeeID", "NoteActionTypeID", "Content"}, {1, CInt(iWriter), 6, "Rates go up."}))
        clsBag.AddByteArray(New Byte() {})
        clsBag.AddString(sOwners)
        clsBag.AddString(sOwners)
        clsBag.AddString(iType & "|" & iType)
        ' The reply is not read. Each owner's note is found through that owner's list below.
        CallOK(iClientID, NOTES, 3, clsBag)

        For Each iOwner As Integer In iaOwners
            ' Single makes the test fail if the save gave this owner no note or more than one. The
            ' loop then checks that each owner's note carries the one step and the one history row
            ' exactly once.
            Dim iNoteID As Integer = CInt(ServerFixture.Rows(CallOK(iClientID, NOTES, 1, 1, iOwner, "C").DeSerializeParamData()).Single()("NoteID"))
            Dim colNote As Collection = ServerFixture.Bag(CallOK(iClientID, NOTES, 2, LongsBag(1, iNoteID))).GetRSCollection()
            Assert.Equal({"Call", "Rates go up."}, {CStr(ServerFixture.Rows(colNote(3)).Single()("Steps")), CStr(ServerFixture.Rows(colNote(4)).Single()("Content"))})
        Next
    End Sub

    <Fact>
    Public Sub UserHasAccessToTheNotesOfItsOwnEntitysClientsOnly()
        Dim iClientID As Integer = mclsServer.AddSession(1308, 1308, "NOTES8")
        ' Two entities made by the admin handler, each with a client in its branch and one in no branch.
        Dim iaaEntities()() As Integer = mclsServer.NewEntities(iClientID, "NOTES8"), iaOne() As Integer = iaaEntities(0), iaTwo() As Integer = iaaEntities(1)
        Dim iOne As Integer = NewClient(iClientID, iaOne(0), iaOne(1), "Branch Client A"), iTwo As Integer = NewClient(iClientID, iaTwo(0), iaTwo(1), "Branch Client B")
        ' Each entity also gets a client with branch 0. NewClient passes 0 as the branch for these
        ' clients.
        Dim iNoBranch As Integer = NewClient(iClientID, iaOne(0), 0, "No Branch Client"), iNoBranchTwo As Integer = NewClient(iClientID, iaTwo(0), 0, "No Branch Client B")
        ' Method 21 takes an entity, an employee and an owner, and answers 1 when access is
        ' granted and 0 when it is denied.
        Dim Access = Function(iEntityID As Integer, iEmployee As Integer, iOwner As Integer) _
            CInt(CallOK(iClientID, NOTES, 21, iEntityID, iEmployee, iOwner).DeSerializeParamData())

        ' Entity, employee, owner: the employee's own entity's clients (an owner of no branch by its profile's entity), in its own entity only.
        Assert.Equal({1, 1, 0, 0, 1, 0, 0}, {Access(iaOne(0), iaOne(2), iOne), Access(iaOne(0), iaOne(2), iNoBranch), Access(iaOne(0), iaOne(2), iTwo), _
                                       Access(iaTwo(0), iaOne(2), iTwo), Access(iaTwo(0), iaTwo(2), iTwo), _
                                       Access(iaTwo(0), iaTwo(2), iNoBranch), Access(iaOne(0), iaOne(2), iNoBranchTwo)})
    End Sub

    <Fact>
    Public Sub ToDoListTitleIsSavedAndListedWithItsTemplateSteps()
        Dim iClientID As Integer = mclsServer.AddSession(1302, NewEmployee("Tia Titles"), "NOTES2")

        ' Method 7 saves the title and returns the saved row, which carries the new NoteTitleID.
        Dim clsSaved = ServerFixture.Rows(CallOK(iClientID, NOTES, 7, "1", "Quote follow-up", 1).DeSerializeParamData())
        Dim iTitleID As Integer = CInt(clsSaved(0)("NoteTitleID"))
        ' The step templates are inserted with sort orders 2 then 1. The listing below can
        ' therefore pass only if it orders by SortOrder and not by insert order.
        mclsServer.Execute("Agency", "INSERT INTO NoteStepTemplate (NoteTitleID, StepDescription, SortOrder) VALUES " & _
            "(@ID, 'Send the quote', 2), (@ID, 'Ask for the renewal date', 1)", "@ID", iTitleID)

        ' The handler saves titles of source 3.
        Assert.Contains(iTitleID, ServerFixture.Rows(CallOK(iClientID, NOTES, 6, 1, 3).DeSerializeParamData()).Select(Function(r) CInt(r("NoteTitleID"))))
        ' Method 10, given the title ID, returns the template steps in the Steps column. SortOrder
        ' 1 comes first, so the renewal-date step leads.
        Assert.Equal({"Ask for the renewal date", "Send the quote"}, _
                     ServerFixture.Rows(CallOK(iClientID, NOTES, 10, 1, 0, iTitleID).DeSerializeParamData()).Select(Function(r) CStr(r("Steps"))))
    End Sub

    <Fact>
    Public Sub MessageIsConvertedToAClientNoteAndCopiedToAnotherClient()
        Dim iEmployee As Short = NewEmployee("Cora Converter")
        Dim iClientID As Integer = mclsServer.AddSession(1303, iEmployee, "NOTES3")
        Dim iClient As Integer = NewProfile(1, "Convert Client")
        Dim iOtherClient As Integer = NewProfile(1, "Copy Client")
        ' The message has owner 0 and one history text. Its step is inserted with StatusID 2 and
        ' is expected to survive the copy.
        Dim iNoteID As Integer = NewNote(0, "Rate change notice", "Rates go up in May.")
        mclsServer.Execute("Agency", "INSERT INTO NoteStep (NoteID, StepDescription, StatusID, SortOrder) VALUES (@ID, 'Tell the client', 2, 1)", "@ID", iNoteID)

        ' The longs are the entity, the note, the Client type and the client twice, followed by a
        ' text. The reply is a Boolean.
        Dim clsBag As CRPCBag = LongsBag(1, iNoteID, NoteTypeID("Client"), iClient, iClient)
        clsBag.AddString("Converted from a message")
        Assert.True(ServerFixture.Bag(CallOK(iClientID, NOTES, 4, clsBag)).GetBoolean())
        ' After the conversion the same note ID is listed under the client, so the note is
        ' converted where it stands and not copied.
        Assert.Equal({iNoteID}, ServerFixture.Rows(CallOK(iClientID, NOTES, 1, 1, iClient, "C").DeSerializeParamData()).Select(Function(r) CInt(r("NoteID"))))

        ' Method 15 copies the note to the other client, given the note, the owner twice, the type
        ' and the employee. It returns the new note's ID.
        Dim iCopyID As Integer = CInt(CallOK(iClientID, NOTES, 15, 1, iNoteID, iOtherClient, iOtherClient, NoteTypeID("Client"), CInt(iEmployee)).DeSerializeParamData())
        Dim clsCopy = ServerFixture.Rows(CallOK(iClientID, NOTES, 1, 1, iOtherClient, "C").DeSerializeParamData())
        Assert.Equal({iCopyID & ":Rate change notice"}, clsCopy.Select(Function(r) r("NoteID") & ":" & CStr(r("SubTitle"))))
        Dim colCopy As Collection = ServerFixture.Bag(CallOK(iClientID, NOTES, 2, LongsBag(1, iCopyID))).GetRSCollection()
        ' The copy carries the source's step text.
        Assert.Equal({"Tell the client"}, ServerFixture.Rows(colCopy(3)).Select(Function(r) CStr(r("Steps"))))
        ' The copy's history holds the original message text first and then the text given at
        ' conversion, so the conversion added a history row.
        Assert.Equal({"Rates go up in May.", "Converted from a message"}, ServerFixture.Rows(colCopy(4)).Select(Function(r) CStr(r("Content"))))

        ' There is no note to copy: no new note.
        Assert.Equal(0, CInt(CallOK(iClientID, NOTES, 15, 1, 999999, iOtherClient, iOtherClient, NoteTypeID("Client"), CInt(iEmployee)).DeSerializeParamData()))
    End Sub

    <Fact>
    Public Sub CompanyMessageIsReadWithItsCompanyAndText()
        Dim iClientID As Integer = mclsServer.AddSession(1304, NewEmployee("Mia Messages"), "NOTES4")
        ' The company group is a CompanyGroup row over a class-6 profile. SCOPE_IDENTITY returns
        ' the group ID, which NewNote then uses as the note's owner.
        Dim iGroupID As Integer = CInt(mclsServer.Row("Agency", "INSERT INTO CompanyGroup (ProfileID) VALUES (@P); SELECT CAST(SCOPE_IDENTITY() AS int) AS ID", _
            "@P", NewProfile(6, "Harbor Mutual Group"))("ID"))
        Dim iNoteID As Integer = NewNote(iGroupID, "Underwriting guidelines", "New guidelines apply from June.")

        ' Method 8 reads a message. Item 1 is a heading that carries the company name, and item 2
        ' is its history.
        Dim colMessage As Collection = ServerFixture.Bag(CallOK(iClientID, NOTES, 8, LongsBag(1, iNoteID))).GetRSCollection()

        Dim clsHeader As Dictionary(Of String, Object) = ServerFixture.Rows(colMessage(1))(0)
        ' CompanyName comes from the group's profile name, so the heading joins the group name and
        ' the subtitle.
        Assert.Equal("Harbor Mutual Group: Underwriting guidelines", clsHeader("CompanyName") & ": " & clsHeader("SubTitle"))
        Assert.Equal({"New guidelines apply from June."}, ServerFixture.Rows(colMessage(2)).Select(Function(r) CStr(r("Content"))))
    End Sub

    <Fact>
    Public Sub EmployeeNotifiedOfAnAppointmentHasItAsANoteReminderUntilItIsRemoved()
        Dim iOwner As Short = NewEmployee("Oscar Organizer")
        Dim iNotified As Short = NewEmployee("Nina Notified")
        Dim dtStart As Date = Date.Today.AddDays(2).AddHours(12)
        ' The add reply is a colon-separated string. Field 0 is the appointment ID, and field 2 is
        ' the ID of the note made for the notified employee; the recurring test reads field 1 as
        ' the recurrence ID.
        Dim saAdded() As String = CStr(CallOK(mclsServer.AddSession(1305, iOwner, "NOTES5"), CALENDAR, 5, _
            Appointment(iOwner, dtStart, "Renewal review", sNotified:=CStr(iNotified))).DeSerializeParamData()).Split(":"c)
        Dim iAppointmentID As Integer = CInt(saAdded(0)), iNoteID As Integer = CInt(saAdded(2))
        ' A second session runs as the notified employee, who reads the reminder.
        Dim iClientID As Integer = mclsServer.AddSession(1306, iNotified, "NOTES6")

        ' Method 14 takes the employee and a date written MM/dd/yyyy. A date a day after the start
        ' lists the reminder with its appointment title as ReminderDesc.
        Dim clsReminders = ServerFixture.Rows(CallOK(iClientID, NOTES, 14, 1, CInt(iNotified), dtStart.AddDays(1).ToString("MM/dd/yyyy")).DeSerializeParamData())
        Assert.Equal({iNoteID & ":Renewal review"}, clsReminders.Select(Function(r) r("NoteID") & ":" & CStr(r("ReminderDesc"))))
        ' A date a day before the start lists nothing, so the date passed decides whether the
        ' reminder has come due.
        Assert.Empty(ServerFixture.Rows(CallOK(iClientID, NOTES, 14, 1, CInt(iNotified), dtStart.AddDays(-1).ToString("MM/dd/yyyy")).DeSerializeParamData()))
        ' Method 9 finds the note from the appointment and the notified employee.
        Assert.Equal(iNoteID, CInt(ServerFixture.Rows(CallOK(iClientID, NOTES, 9, 0, iAppointmentID, CInt(iNotified)).DeSerializeParamData())(0)("NoteID")))

        ' Removing the note with method 5 returns True. The reminder then no longer lists, and the
        ' appointment row is kept but is given a DeletedDt.
        Assert.True(ServerFixture.Bag(CallOK(iClientID, NOTES, 5, LongsBag(1, iNoteID))).GetBoolean())
        Assert.Empty(ServerFixture.Rows(CallOK(iClientID, NOTES, 14, 1, CInt(iNotified), dtStart.AddDays(1).ToString("MM/dd/yyyy")).DeSerializeParamData()))
        Assert.IsType(Of Date)(mclsServer.Row("Agency", "SELECT DeletedDt FROM CALAppointment WHERE AppointmentID = @ID", "@ID", iAppointmentID)("DeletedDt"))

        ' The update sets ReminderDays on every Enterprise row. Method 13 must then return 3.
        mclsServer.Execute("Agency", "UPDATE Enterprise SET ReminderDays = 3")
        Assert.Equal(3, CInt(CallOK(iClientID, NOTES, 13, 1, 0).DeSerializeParamData()))
    End Sub

#End Region

#Region " Calendar "

    <Fact>
    Public Sub AppointmentAddedForTomorrowIsFetchedForThatDayWithItsAttendee()
        Dim iOwner As Short = NewEmployee("Paula Planner")
        Dim iAttendee As Short = NewEmployee("Andy Attendee")
        Dim iOwnerClient As Integer = mclsServer.AddSession(1310, iOwner, "CAL1")
        Dim iAttendeeClient As Integer = mclsServer.AddSession(1311, iAttendee, "CAL2")
        Dim dtDay As Date = Date.Today.AddDays(1)

        ' The appointment ID is field 0 of the add reply. The attendee is passed as a string,
        ' which makes the packet a meeting.
        Dim iAppointmentID As Integer = CInt(CStr(CallOK(iOwnerClient, CALENDAR, 5, _
            Appointment(iOwner, dtDay.AddHours(12), "Quarterly review", CStr(iAttendee))).DeSerializeParamData()).Split(":"c)(0))

        ' The same day query runs for the owner's session and for the attendee's session. Both
        ' must see the meeting, with AttendeesList holding the attendee's ID.
        For Each iClientID As Integer In {iOwnerClient, iAttendeeClient}
            ' The day runs from midnight to one second before the next midnight. For example,
            ' tomorrow 00:00:00 to tomorrow 23:59:59.
            Dim clsDay = ServerFixture.Rows(CallOK(iClientID, CALENDAR, 3, DateBytes(dtDay), DateBytes(dtDay.AddDays(1).AddSeconds(-1))).DeSerializeParamData())
            Assert.Equal({iAppointmentID & ":Quarterly review:" & iAttendee}, _
                         clsDay.Select(Function(r) r("AppointmentID") & ":" & CStr(r("Title")) & ":" & CStr(r("AttendeesList"))))
        Next
        ' A range that starts the following midnight must not return the noon meeting.
        Assert.Empty(ServerFixture.Rows(CallOK(iOwnerClient, CALENDAR, 3, DateBytes(dtDay.AddDays(1)), DateBytes(dtDay.AddDays(2))).DeSerializeParamData()))
        ' Method 10 takes an explicit employee and a range, and finds the meeting for the
        ' attendee.
        Assert.Equal({iAppointmentID}, ServerFixture.Rows(CallOK(iAttendeeClient, CALENDAR, 10, CInt(iAttendee), DateBytes(dtDay), _
            DateBytes(dtDay.AddDays(1))).DeSerializeParamData()).Select(Function(r) CInt(r("AppointmentID"))))
    End Sub

    <Fact>
    Public Sub AppointmentOfAServerInADayFirstCultureIsStoredAndFetchedOnItsDay()
        Dim iOwner As Short = NewEmployee("Dora Dayfirst")
        ' The 13th of March, recurring to the 30th of April, handled in the test process under en-GB (13/03/2031).
        Dim dtStart As New Date(2031, 3, 13, 10, 0, 0), dtEnd As New Date(2031, 4, 30)
        ' The appointment repeats weekly, every 1 week, up to the end date. The 13th is used
        ' because it cannot be read as a month number, so a date that passed through text in the
        ' wrong order could not land on the same day.
        Dim clsAppointment As New CCalendar.CCalendarAppointment With {.Serialized = Appointment(iOwner, dtStart, "Day first"), _
            .Reoccurring = True, .PatternCode = CCalendar.CCalendarAppointment.enumCalPatternCode.calRepeatWeekly, .Every = 1, .EndDate = dtEnd}
        ' HandleCall runs CCalendar in the test process with the owner as the user, not through
        ' the server. The culture set on this thread therefore applies to the handler's own date
        ' work.
        Dim HandleCall = Function(iMethod As Integer, oaValues() As Object) New CCalendar().HandleCall(Nothing, _
            ServerFixture.Method(CALENDAR, iMethod, oaValues), mclsServer.Agency(), iOwner).DeSerializeParamData()
        ' The culture is saved first and restored in Finally, so later tests on this thread keep
        ' their culture even when an assertion throws.
        Dim clsCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            Dim iAppointmentID As Integer = CInt(CStr(HandleCall(5, {clsAppointment.Serialized})).Split(":"c)(0))
            Dim oaDay() As Object = {DateBytes(dtStart.Date), DateBytes(dtStart.Date.AddDays(1).AddSeconds(-1))}
            ' The day query and the by-employee query (method 10) must both find the appointment
            ' on the 13th.
            Assert.Equal({iAppointmentID}, ServerFixture.Rows(HandleCall(3, oaDay)).Select(Function(r) CInt(r("AppointmentID"))))
            Assert.Equal({iAppointmentID}, ServerFixture.Rows(HandleCall(10, {CInt(iOwner), oaDay(0), oaDay(1)})).Select(Function(r) CInt(r("AppointmentID"))))
            ' StartDt is stored as the UTC form of the local start. The recurrence EndDt is stored
            ' unchanged as 30 April.
            Assert.Equal({dtStart.ToUniversalTime(), dtEnd}, {CDate(mclsServer.Scalar("SELECT StartDt FROM CALAppointment WHERE AppointmentID = @ID", "@ID", iAppointmentID)), _
                                                            CDate(mclsServer.Scalar("SELECT EndDt FROM CALRecurrence WHERE AppointmentID = @ID", "@ID", iAppointmentID))})
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = clsCulture
        End Try
    End Sub

    <Fact>
    Public Sub MeetingIsChangedThenDeclinedByItsAttendeeAndDeleted()
        Dim iOwner As Short = NewEmployee("Marta Mover")
        Dim iAttendee As Short = NewEmployee("Dan Decliner")
        Dim iOwnerClient As Integer = mclsServer.AddSession(1312, iOwner, "CAL3")
        Dim iAttendeeClient As Integer = mclsServer.AddSession(1313, iAttendee, "CAL4")
        Dim dtDay As Date = Date.Today.AddDays(3)
        Dim iAppointmentID As Integer = CInt(CStr(CallOK(iOwnerClient, CALENDAR, 5, _
            Appointment(iOwner, dtDay.AddHours(9), "Kickoff", CStr(iAttendee))).DeSerializeParamData()).Split(":"c)(0))

        ' Moved to the afternoon with the attendees as fetched.
        Dim clsFetched As Dictionary(Of String, Object) = ServerFixture.Rows(CallOK(iOwnerClient, CALENDAR, 9, iAppointmentID).DeSerializeParamData())(0)
        Dim clsChange As New CCalendar.CCalendarAppointment With {.Serialized = Appointment(iOwner, dtDay.AddHours(14), "Kickoff (moved)", CStr(clsFetched("AttendeesList")))}
        ' Setting AppointmentID turns the serialized packet into a change of this appointment,
        ' which method 4 saves.
        clsChange.AppointmentID = iAppointmentID
        CallOK(iOwnerClient, CALENDAR, 4, clsChange.Serialized)
        ' The attendee's day shows the new title with the attendee still listed.
        Assert.Equal({"Kickoff (moved):" & iAttendee}, DayOf(iAttendeeClient, dtDay).Select(Function(r) CStr(r("Title")) & ":" & CStr(r("AttendeesList"))))

        ' Method 11 from the attendee's session declines the meeting and returns True.
        Assert.True(CBool(CallOK(iAttendeeClient, CALENDAR, 11, iAppointmentID).DeSerializeParamData()))
        Assert.Empty(DayOf(iAttendeeClient, dtDay))
        ' After the decline the owner still has the appointment, but its AttendeesList is an empty
        ' string.
        Assert.Equal({""}, DayOf(iOwnerClient, dtDay).Select(Function(r) CStr(r("AttendeesList"))))

        ' Method 6 deletes the appointment, and the owner's day is then empty.
        CallOK(iOwnerClient, CALENDAR, 6, iAppointmentID)
        Assert.Empty(DayOf(iOwnerClient, dtDay))
    End Sub

    <Fact>
    Public Sub RecurringAppointmentIsListedWithItsRecurrenceAndReminderUntilItNoLongerRecurs()
        Dim iOwner As Short = NewEmployee("Rita Repeat")
        Dim iClientID As Integer = mclsServer.AddSession(1314, iOwner, "CAL5")
        Dim dtStart As Date = Date.Today.AddDays(1).AddHours(12)
        ' A reminder code of days with value 1 is added to the weekly pattern, and the recurrence
        ' runs 60 days from today.
        Dim clsAppointment As New CCalendar.CCalendarAppointment With {.Serialized = Appointment(iOwner, dtStart, "Weekly standup")}
        With clsAppointment
            .Reoccurring = True
            .PatternCode = CCalendar.CCalendarAppointment.enumCalPatternCode.calRepeatWeekly
            .Every = 1
            .EndDate = Date.Today.AddDays(60)
            .ReminderCode = CCalendar.CCalendarAppointment.enumCalReminderCode.calReminderDays
            .ReminderValue = 1
        End With

        Dim saAdded() As String = CStr(CallOK(iClientID, CALENDAR, 5, clsAppointment.Serialized).DeSerializeParamData()).Split(":"c)
        Dim iAppointmentID As Integer = CInt(saAdded(0))

        ' Method 2 lists recurrences. The single row must have the recurrence ID from field 1 of
        ' the add reply, PatternCde 1 and Every 1.
        Assert.Equal({saAdded(1) & ":1:1"}, ServerFixture.Rows(CallOK(iClientID, CALENDAR, 2).DeSerializeParamData()) _
                     .Select(Function(r) r("RecurrenceID") & ":" & r("PatternCde") & ":" & r("Every")))
        ' Method 1 lists the appointment itself, which carries the reminder.
        Assert.Equal({iAppointmentID}, ServerFixture.Rows(CallOK(iClientID, CALENDAR, 1).DeSerializeParamData()).Select(Function(r) CInt(r("AppointmentID"))))
        ' Seven days after the start the day view shows the appointment, and only the recurrence
        ' can put it there.
        Assert.Equal({iAppointmentID}, DayOf(iClientID, dtStart.Date.AddDays(7)).Select(Function(r) CInt(r("AppointmentID"))))

        ' The change needs both IDs. With Reoccurring False, method 4 removes the recurrence and
        ' the later occurrences.
        clsAppointment.AppointmentID = iAppointmentID
        clsAppointment.RecurrenceID = CInt(saAdded(1))
        clsAppointment.Reoccurring = False
        CallOK(iClientID, CALENDAR, 4, clsAppointment.Serialized)
        Assert.Empty(ServerFixture.Rows(CallOK(iClientID, CALENDAR, 2).DeSerializeParamData()))
        Assert.Empty(DayOf(iClientID, dtStart.Date.AddDays(7)))
    End Sub

    <Fact>
    Public Sub AppointmentIsFetchedByTheNoteOfItsNotifiedEmployeesAndByThatNotesClient()
        Dim iOwner As Short = NewEmployee("Nadia Notifier")
        Dim iNotified As Short = NewEmployee("Otto Other")
        Dim iClientID As Integer = mclsServer.AddSession(1315, iOwner, "CAL6")
        Dim saAdded() As String = CStr(CallOK(iClientID, CALENDAR, 5, _
            Appointment(iOwner, Date.Today.AddDays(4).AddHours(10), "Claim visit", sNotified:=CStr(iNotified))).DeSerializeParamData()).Split(":"c)
        ' Field 2 of the add reply is the note made for the notified employee.
        Dim iNoteID As Integer = CInt(saAdded(2))

        ' Method 8 finds the appointment by that note. NotifiedOthersList holds the notified
        ' employee's ID.
        Dim clsByNote = ServerFixture.Rows(CallOK(iClientID, CALENDAR, 8, iNoteID).DeSerializeParamData())
        Assert.Equal({saAdded(0) & ":" & iNotified & ":" & iNoteID}, _
                     clsByNote.Select(Function(r) r("AppointmentID") & ":" & CStr(r("NotifiedOthersList")) & ":" & r("NoteID")))

        ' The note made a client's note.
        Dim iClient As Integer = NewProfile(1, "Visited Client")
        ' The note is moved to a client directly in SQL. Method 7 then finds the appointment
        ' through the client that owns the note.
        mclsServer.Execute("Agency", "UPDATE Note SET OwnerID = @Client WHERE NoteID = @ID", "@Client", iClient, "@ID", iNoteID)
        Assert.Equal({CInt(saAdded(0))}, ServerFixture.Rows(CallOK(iClientID, CALENDAR, 7, iClient).DeSerializeParamData()).Select(Function(r) CInt(r("AppointmentID"))))
    End Sub

#End Region

#Region " Letter editor "

    <Fact>
    Public Sub LetterEditorListsTheEntitysCategoriesAndTemplates()
        Dim iClientID As Integer = mclsServer.AddSession(1320, NewEmployee("Lena Letters"), "LE1")
        ' The category belongs to entity 20. One template is added in entity 20 and one in entity
        ' 21, so each listing must leave out entity 21's row.
        Dim iCategoryID As Integer = CInt(mclsServer.Row("Agency", "INSERT INTO LECategory (EntityID, Category) VALUES (20, 'Renewals'); " & _
            "SELECT CAST(SCOPE_IDENTITY() AS int) AS ID")("ID"))
        mclsServer.Execute("Agency", "INSERT INTO LETemplate (EntityID, CategoryID, FileName, ActiveInd) VALUES " & _
            "(20, @C, 'renewal-notice.let', 1), (21, @C, 'other-entity.let', 1)", "@C", iCategoryID)

        ' Method 1 lists categories and method 2 lists templates with their category, both for
        ' entity 20 alone.
        Assert.Equal({"Renewals"}, ServerFixture.Rows(CallOK(iClientID, LETTERS, 1, 20).DeSerializeParamData()).Select(Function(r) CStr(r("Category"))))
        Assert.Equal({"Renewals/renewal-notice.let"}, ServerFixture.Rows(CallOK(iClientID, LETTERS, 2, 20).DeSerializeParamData()) _
                     .Select(Function(r) CStr(r("Category")) & "/" & CStr(r("FileName"))))
    End Sub

    <Fact>
    Public Sub LettersOfTwoClientsResolveToTheirGeneralClientAndUniqueDataFields()
        Dim iEmployee As Short = NewEmployee("Walt Writer")
        Dim iClientID As Integer = mclsServer.AddSession(1321, iEmployee, "LE2")
        Dim iFirst As Integer = NewProfile(1, "Birch Bakery"), iSecond As Integer = NewProfile(1, "Cedar Cafe")
        ' Object 20, method 3 saves a field definition for entity 24 and returns its ID. Each
        ' client then gets its own value for it.
        Dim iFieldID As Integer = CInt(CallOK(iClientID, 20, 3, 24, "UniqueData", "A~0~PET~Pet Name", "").DeSerializeParamData())
        mclsServer.Execute("Agency", "INSERT INTO ProfileUniqueData (ProfileID, UniqueDataFieldID, FieldValue) VALUES (@P, @F, 'Rex'), (@Q, @F, 'Max')", _
            "@P", iFirst, "@Q", iSecond, "@F", iFieldID)

        ' Method 4 builds the merge recordset from the clients listed with ",". With no template
        ' list, each client gets DocBreak 1 and its own LetParam, 1 and 2.
        Dim rsMerge As ADODB.Recordset = CallOK(iClientID, LETTERS, 4, 24, "7", "LET-1321", "", "C", iFirst & "," & iSecond).DeSerializeParamData()
        Assert.Equal({"1:1:" & iFirst, "1:2:" & iSecond}, ServerFixture.Rows(rsMerge).Select(Function(r) r("DocBreak") & ":" & r("LetParam") & ":" & r("ClientID")))
        ' rsMerge is rewound to its first row before it goes back as the input of method 5.
        rsMerge.MoveFirst()
        ' The letter describes three fields, each with one AccessID, all under LetParam 1. The
        ' server returns them once for each merge row.
        Dim rsLetter As ADODB.Recordset = Recordset({"DocBreak", "LetParam", "SeqNum", "AccessID", "FieldName", "FieldValue"}, _
            {1, 1, 1, "sLE_GeneralField~General", "EmployeeName", ""}, {1, 1, 2, "sLE_Profile~Client", "Name", ""}, _
            {1, 1, 3, "sLE_GetUniqueData~", "Pet Name", ""})

        ' Method 5 resolves every field for every letter in the merge recordset, using the session
        ' employee.
        Dim clsFields = ServerFixture.Rows(CallOK(iClientID, LETTERS, 5, 24, CInt(iEmployee), rsLetter, rsMerge, "Client", "").DeSerializeParamData())

        ' Field picks the single row of one letter and one field name. It fails if a field came
        ' back missing or twice for that letter.
        Dim Field = Function(iLetter As Integer, sName As String) clsFields.Single(Function(r) CInt(r("LetParam")) = iLetter AndAlso CStr(r("FieldName")) = sName)("FieldValue")
        Assert.Equal({"Walt Writer", "Birch Bakery", "Rex"}, {CStr(Field(1, "EmployeeName")), CStr(Field(1, "Name")), CStr(Field(1, "Pet Name"))})
        Assert.Equal({"Walt Writer", "Cedar Cafe", "Max"}, {CStr(Field(2, "EmployeeName")), CStr(Field(2, "Name")), CStr(Field(2, "Pet Name"))})

        ' Two templates for the first client alone: two letters, each with its own fields.
        rsMerge = CallOK(iClientID, LETTERS, 4, 24, "7", "LET-1321", "7,8", "C", CStr(iFirst)).DeSerializeParamData()
        ' With the template list "7,8" and one client, each template becomes its own document:
        ' DocBreak and LetParam are 1 and 2, both for the first client.
        Assert.Equal({"1:1:" & iFirst, "2:2:" & iFirst}, ServerFixture.Rows(rsMerge).Select(Function(r) r("DocBreak") & ":" & r("LetParam") & ":" & r("ClientID")))
        rsMerge.MoveFirst()
        clsFields = ServerFixture.Rows(CallOK(iClientID, LETTERS, 5, 24, CInt(iEmployee), rsLetter, rsMerge, "Client", "").DeSerializeParamData())
        Assert.Equal({"Walt Writer", "Birch Bakery", "Rex"}, {CStr(Field(1, "EmployeeName")), CStr(Field(1, "Name")), CStr(Field(1, "Pet Name"))})
        ' Both letters resolve to the first client's name and value, because a letter's client
        ' comes from its merge row.
        Assert.Equal({"Walt Writer", "Birch Bakery", "Rex"}, {CStr(Field(2, "EmployeeName")), CStr(Field(2, "Name")), CStr(Field(2, "Pet Name"))})
    End Sub

    <Fact>
    Public Sub InputTagsAreAddedAndDeleted()
        Dim iClientID As Integer = mclsServer.AddSession(1322, NewEmployee("Ivan Input"), "LE3")

        ' Method 8 adds two tags to entity 25 in one packet, with the entries joined by "~|~". It
        ' returns True.
        Assert.True(CBool(CallOK(iClientID, LETTERS, 8, 25, "A~0~Due date~|~A~0~Policy number").DeSerializeParamData()))
        Dim clsTags = ServerFixture.Rows(CallOK(iClientID, LETTERS, 7, 25).DeSerializeParamData())
        Assert.Equal({"Due date", "Policy number"}, clsTags.Select(Function(r) CStr(r("InputTag"))))

        ' A delete packet names the tag by its InputTagsID from the listing, so only the second
        ' tag remains.
        CallOK(iClientID, LETTERS, 8, 25, "D~" & clsTags(0)("InputTagsID") & "~Due date")
        Assert.Equal({"Policy number"}, ServerFixture.Rows(CallOK(iClientID, LETTERS, 7, 25).DeSerializeParamData()).Select(Function(r) CStr(r("InputTag"))))
    End Sub

    <Fact>
    Public Sub UniqueDataFieldsOfTheEntityAreListed()
        Dim iClientID As Integer = mclsServer.AddSession(1323, NewEmployee("Uma Unique"), "LE4")
        ' Entity 26 gets two fields and entity 27 gets one. The listing must not include entity
        ' 27's field.
        CallOK(iClientID, 20, 3, 26, "UniqueData", "A~0~SHOE~Shoe Size~|~A~0~BDAY~Birthday", "")
        CallOK(iClientID, 20, 3, 27, "UniqueData", "A~0~OTH~Other", "")

        ' The fields come back sorted by name, so Birthday comes before Shoe Size even though it
        ' was added second.
        Assert.Equal({"Birthday", "Shoe Size"}, ServerFixture.Rows(CallOK(iClientID, LETTERS, 9, 26).DeSerializeParamData()).Select(Function(r) CStr(r("FieldName"))))
    End Sub

    <Fact>
    Public Sub MailingListOfPoliciesResolvesToTheirClientsOrProducersWithAddresses()
        Dim iProducer As Short = NewEmployee("Pete Producer")
        Dim iClientID As Integer = mclsServer.AddSession(1324, iProducer, "LE5")
        Dim iClient As Integer = NewProfile(1, "Maple Motors")
        mclsServer.Execute("Agency", "INSERT INTO Address (ProfileID, Addr1, City, State, ZipCode) VALUES (@P, '9 Elm Rd', 'Dover', 'DE', '19901')", "@P", iClient)
        ' Two policies of the same client and producer are inserted, and their IDs are joined with
        ' "," into the list that method 10 takes.
        Dim sPolicies As String = String.Join(",", {"ML-1", "ML-2"}.Select(Function(sNo) CStr(mclsServer.Row("Agency", _
            "INSERT INTO Policy (Client_ProfileID, PolicyNo, Prod_EmployeeID) VALUES (@C, @No, @E); SELECT CAST(SCOPE_IDENTITY() AS int) AS ID", _
            "@C", iClient, "@No", sNo, "@E", CInt(iProducer))("ID"))))

        ' Both policies resolve to one client, so the "Client" list has one row, joined with its
        ' address: name, street, then city, state and zip.
        Dim clsList = ServerFixture.Rows(CallOK(iClientID, LETTERS, 10, 1, "Client", "P", sPolicies).DeSerializeParamData())
        Assert.Equal({"Maple Motors, 9 Elm Rd, Dover DE 19901"}, _
                     clsList.Select(Function(r) CStr(r("Name")) & ", " & CStr(r("Addr1")) & ", " & CStr(r("City")) & " " & CStr(r("State")) & " " & CStr(r("ZipCode"))))
        ' The same policies under "Producer" resolve to the one producing employee.
        Assert.Equal({"Pete Producer"}, ServerFixture.Rows(CallOK(iClientID, LETTERS, 10, 1, "Producer", "P", sPolicies).DeSerializeParamData()) _
                     .Select(Function(r) CStr(r("Name"))))
    End Sub

#End Region

#Region " Template manager, coverage templates, doc box "

    <Fact>
    Public Sub TemplateIsAddedListedAndChangedOnlyByTheEmployeeHoldingItsLock()
        Dim iHolder As Short = NewEmployee("Hank Holder")
        Dim iHolderClient As Integer = mclsServer.AddSession(1330, iHolder, "TM1")
        Dim iOtherClient As Integer = mclsServer.AddSession(1331, NewEmployee("Olive Other"), "TM2")

        ' Method 5 adds the category and returns its ID, which must match the LECategory row for
        ' entity 22.
        Dim iCategoryID As Integer = ServerFixture.Bag(CallOK(iHolderClient, TEMPLATES, 5, TemplateBag(22, "Claims"))).GetLong()
        Assert.Equal(iCategoryID, CInt(mclsServer.Row("Agency", "SELECT CategoryID FROM LECategory WHERE EntityID = 22 AND Category = 'Claims'")("CategoryID")))
        ' Method 3 with DocID 0 adds the template and returns the new DocID.
        Dim iDocID As Integer = ServerFixture.Bag(CallOK(iHolderClient, TEMPLATES, 3, TemplateBag(22, 0, iCategoryID, "claim-ack.let", True))).GetLong()
        Assert.Equal({iDocID & ":claim-ack.let"}, TemplateList(iHolderClient, 22, iCategoryID).Select(Function(r) r("DocID") & ":" & CStr(r("FileName"))))

        ' The holder's lock call returns True. The other employee's call on the same template then
        ' returns False.
        Assert.True(ServerFixture.Bag(CallOK(iHolderClient, TEMPLATES, 2, TemplateBag(22, iDocID, True))).GetBoolean())
        Assert.False(ServerFixture.Bag(CallOK(iOtherClient, TEMPLATES, 2, TemplateBag(22, iDocID, False))).GetBoolean())
        ' A save from the other session returns -1 and changes nothing. The holder's save returns
        ' the same DocID and renames the template.
        Assert.Equal(-1, ServerFixture.Bag(CallOK(iOtherClient, TEMPLATES, 3, TemplateBag(22, iDocID, iCategoryID, "hijack.let", True))).GetLong())
        Assert.Equal(iDocID, ServerFixture.Bag(CallOK(iHolderClient, TEMPLATES, 3, TemplateBag(22, iDocID, iCategoryID, "claim-ack-2.let", True))).GetLong())
        ' Listing entity 22 with category 0 shows the renamed file, still locked by the holder.
        Assert.Equal({"claim-ack-2.let:" & iHolder}, TemplateList(iHolderClient, 22, 0).Select(Function(r) CStr(r("FileName")) & ":" & r("Locked_EmployeeID")))
        ' Method 15 returns True for the name the template now has and False for the name it no
        ' longer has.
        Assert.True(ServerFixture.Bag(CallOK(iOtherClient, TEMPLATES, 15, TemplateBag(22, "claim-ack-2.let"))).GetBoolean())
        Assert.False(ServerFixture.Bag(CallOK(iOtherClient, TEMPLATES, 15, TemplateBag(22, "claim-ack.let"))).GetBoolean())

        ' Method 4 deletes the template. The entity-22 list is empty afterward only because no
        ' other test adds templates for entity 22.
        Assert.True(ServerFixture.Bag(CallOK(iHolderClient, TEMPLATES, 4, TemplateBag(22, iDocID))).GetBoolean())
        Assert.Empty(TemplateList(iHolderClient, 22, 0))
    End Sub

    <Fact>
    Public Sub AgencyTemplatesAreMovedIntoTheEntitiesFoldersOnce()
        Dim iClientID As Integer = mclsServer.AddSession(1332, NewEmployee("Max Mover"), "TM3")
        ' The setting starts at "0", and the move then runs.
        mclsServer.Execute("Agency", "INSERT INTO XESetting (ContextLevel, ContextKey, Path, Value) VALUES (0, 0, 'MultiEntity\LE\MoveAgencyTemplates', '0')")
        Dim iaEntities() As Integer = {NewEntity("Mover One"), NewEntity("Mover Two")}

        Assert.True(ServerFixture.Bag(CallOK(iClientID, TEMPLATES, 6, TemplateBag(1))).GetBoolean())
        ' Each entity has its own templates folder.
        Assert.All(iaEntities, Sub(i) Assert.True(Directory.Exists(Path.Combine(mclsServer.AgencyFolder, "Templates", i.ToString("000")))))
        ' After moving, the handler sets the setting to "1".
        Assert.Equal("1", mclsServer.Row("Agency", "SELECT Value FROM XESetting WHERE Path = 'MultiEntity\LE\MoveAgencyTemplates'")("Value"))

        ' Moved (or being moved): a later call moves nothing.
        mclsServer.Execute("Agency", "UPDATE XESetting SET Value = '-1' WHERE Path = 'MultiEntity\LE\MoveAgencyTemplates'")
        ' With "-1" stored the call returns False and leaves the value as it was.
        Assert.False(ServerFixture.Bag(CallOK(iClientID, TEMPLATES, 6, TemplateBag(1))).GetBoolean())
        Assert.Equal("-1", mclsServer.Row("Agency", "SELECT Value FROM XESetting WHERE Path = 'MultiEntity\LE\MoveAgencyTemplates'")("Value"))
    End Sub

    <Fact>
    Public Sub UniqueCoverageCodeIsSavedFoundChangedDescribedAndDeleted()
        Dim iClientID As Integer = mclsServer.AddSession(1333, NewEmployee("Cody Codes"), "TM4")
        Dim iLOBID As Integer = CInt(mclsServer.Row("Agency", "INSERT INTO PolLOB (LOBCd, LOBDescription) VALUES ('UCLOB', 'Unique codes line'); " & _
            "SELECT CAST(SCOPE_IDENTITY() AS int) AS ID")("ID"))

        ' Method 10 saves a unique code from the LOB code, coverage code, description, 501 and
        ' state. It returns the code's ID.
        Dim iCodeID As Integer = ServerFixture.Bag(CallOK(iClientID, TEMPLATES, 10, TemplateBag(1, "UCLOB", "RSA", "Roadside", 501, "OH"))).GetLong()
        ' Method 13 finds the code by LOB ID, state and 501. The bag holds one recordset.
        Assert.Equal({iCodeID & ":RSA"}, ServerFixture.Rows(ServerFixture.Bag(CallOK(iClientID, TEMPLATES, 13, TemplateBag(1, iLOBID, "OH", 501))).GetRecordSet()) _
                     .Select(Function(r) r("UniqueCovCdID") & ":" & CStr(r("CovCd"))))
        ' Method 11 changes the description, and method 14 then returns the new description by
        ' coverage code.
        Assert.True(ServerFixture.Bag(CallOK(iClientID, TEMPLATES, 11, TemplateBag(1, iCodeID, "RSA", "Roadside assistance"))).GetBoolean())
        Assert.Equal("Roadside assistance", ServerFixture.Bag(CallOK(iClientID, TEMPLATES, 14, TemplateBag(1, "RSA"))).GetString())

        ' After method 9 deletes the code, the search by LOB code (method 12) returns no rows.
        Assert.True(ServerFixture.Bag(CallOK(iClientID, TEMPLATES, 9, TemplateBag(1, iCodeID))).GetBoolean())
        Assert.Empty(ServerFixture.Rows(ServerFixture.Bag(CallOK(iClientID, TEMPLATES, 12, TemplateBag(1, "UCLOB", "OH", 501))).GetRecordSet()))
    End Sub

    <Fact>
    Public Sub CoverageTemplateIsAddedCopiedChangedAndDeleted()
        Dim iClientID As Integer = mclsServer.AddSession(1334, NewEmployee("Vera Verify"), "CT1")
        Dim iLOBID As Integer = CInt(mclsServer.Row("Agency", "INSERT INTO PolLOB (LOBCd, LOBDescription) VALUES ('CTLOB', 'Template line'); " & _
            "SELECT CAST(SCOPE_IDENTITY() AS int) AS ID")("ID"))
        Dim iCompany As Integer = NewProfile(13, "Template Insurance Co")

        ' The decimal limits become currency columns in Recordset. Method 3 takes a name, LOB,
        ' state, company and coverages, and returns the template ID.
        Dim iTemplateID As Integer = CInt(CallOK(iClientID, COVER_TEMPLATES, 3, "Standard auto", iLOBID, "TX", iCompany, _
            Recordset({"CovCd", "LimitAmt1", "LimitAmt2", "DeductibleAmt"}, {"BI", 100000D, 300000D, 0D}, {"COLL", 0D, 0D, 500D})).DeSerializeParamData())
        ' Coverages formats each row as code:limit1:limit2:deductible with no decimals. For
        ' example, 100000D becomes "100000".
        Assert.Equal({"BI:100000:300000:0", "COLL:0:0:500"}, Coverages(iClientID, iTemplateID))

        ' Method 6 copies the template with company 0. The copy is then listed both for the first
        ' company and for another company.
        Dim iCopyID As Integer = CInt(CallOK(iClientID, COVER_TEMPLATES, 6, iTemplateID, "Standard auto (any company)", 0).DeSerializeParamData())
        Assert.Equal(Coverages(iClientID, iTemplateID), Coverages(iClientID, iCopyID))
        Assert.Equal({"Standard auto", "Standard auto (any company)"}, TemplatesOf(iClientID, iLOBID, iCompany, 0))
        Assert.Equal({"Standard auto (any company)"}, TemplatesOf(iClientID, iLOBID, NewProfile(13, "Another Co"), 0))
        ' With the all-companies flag 1 and company 0, both templates of the LOB are listed.
        Assert.Equal(2, TemplatesOf(iClientID, iLOBID, 0, 1).Length)

        ' Method 4 returns the same template ID and replaces the coverages. COLL is gone
        ' afterward.
        Assert.Equal(iTemplateID, CInt(CallOK(iClientID, COVER_TEMPLATES, 4, iTemplateID, iCompany, "Premium auto", _
            Recordset({"CovCd", "LimitAmt1", "LimitAmt2", "DeductibleAmt"}, {"BI", 250000D, 500000D, 0D})).DeSerializeParamData()))
        Assert.Equal({"BI:250000:500000:0"}, Coverages(iClientID, iTemplateID))

        ' Method 5 deletes the original, and only the copy remains listed. Copying the deleted ID
        ' then returns 0.
        CallOK(iClientID, COVER_TEMPLATES, 5, iTemplateID)
        Assert.Equal({"Standard auto (any company)"}, TemplatesOf(iClientID, iLOBID, iCompany, 0))
        ' There is no template to copy: no new template.
        Assert.Equal(0, CInt(CallOK(iClientID, COVER_TEMPLATES, 6, iTemplateID, "Gone", 0).DeSerializeParamData()))
    End Sub

    <Fact>
    Public Sub DocBoxListsTheEntitysFilesOrOneByName()
        Dim iClientID As Integer = mclsServer.AddSession(1335, NewEmployee("Dora Docs"), "DOC1")
        ' Two files are added for entity 23 and one for entity 28. The lists below are always for
        ' entity 23.
        mclsServer.Execute("Agency", "INSERT INTO DocBox (EntityID, FileName) VALUES (23, 'scan-b.pdf'), (23, 'scan-a.pdf'), (28, 'elsewhere.pdf')")

        ' Mode "A" lists all of the entity's files sorted by name. Mode "F" with a name returns
        ' only that file.
        Assert.Equal({"scan-a.pdf", "scan-b.pdf"}, DocBox(iClientID, "", "A"))
        Assert.Equal({"scan-b.pdf"}, DocBox(iClientID, "scan-b.pdf", "F"))

        ' The handler serves the file list only.
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, ServerFixture.Method(32, 5, TemplateBag(23)))
        Assert.Contains("Not implemented MethodRef: 32005", ServerFixture.ErrorText(clsReply.Methods(0).Params(1)))
    End Sub

#End Region

#Region " Helpers "

    ''' <summary>An employee of entity 1 with a profile of the name; returns its ID.</summary>
    Private Function NewEmployee(ByVal sName As String) As Short
        ' The profile is class 7. The employee belongs to entity 1, and CShort throws
        ' OverflowException once an ID passes 32767.
        Dim iProfileID As Integer = NewProfile(7, sName)
        Return CShort(mclsServer.Row("Agency", "INSERT INTO Employee (UserName, ProfileID, EntityID) VALUES (@Name, @ProfileID, 1); " & _
            "SELECT CAST(SCOPE_IDENTITY() AS int) AS ID", "@Name", sName, "@ProfileID", iProfileID)("ID"))
    End Function

    ''' <summary>A client of the entity in the branch (0: none), added by the client handler (8, SaveAddressBook).</summary>
    Private Function NewClient(ByVal iClientID As Integer, ByVal iEntityID As Integer, ByVal iBranchID As Integer, ByVal sName As String) As Integer
        ' The client is added through the handler, and its ID is then read back by name. Each name
        ' passed here must be used by no other Profile row.
        CallOK(iClientID, 8, 4, iEntityID, 0, "A~0~1~~0~~" & sName & New String("~"c, 13) & iBranchID & "~0~0~", "", "", "", 1)
        Return CInt(mclsServer.Scalar("SELECT ProfileID FROM Profile WHERE Name = @N", "@N", sName))
    End Function

    Private Function NewProfile(ByVal iClass As Integer, ByVal sName As String) As Integer
        ' SCOPE_IDENTITY returns the ID made by this batch's insert, cast to int so that the row's
        ' ID column converts directly.
        Return CInt(mclsServer.Row("Agency", "INSERT INTO Profile (ProfileClassID, Name) VALUES (@Class, @Name); " & _
            "SELECT CAST(SCOPE_IDENTITY() AS int) AS ID", "@Class", iClass, "@Name", sName)("ID"))
    End Function

    Private Function NewEntity(ByVal sName As String) As Integer
        ' The entity row points at a new class-11 profile, and NewID returns the entity's ID.
        Return mclsServer.NewID("INSERT INTO Entity (ProfileID) VALUES (@P)", "@P", NewProfile(11, sName))
    End Function

    ''' <summary>A note of the owner (a company group, or none) with its text, added as the policy imports add messages.</summary>
    Private Function NewNote(ByVal iOwnerID As Integer, ByVal sSubTitle As String, ByVal sText As String) As Integer
        ' The note belongs to entity 1 and is stamped in UTC. A single history row with action
        ' type 6 carries the text.
        Dim iNoteID As Integer = CInt(mclsServer.Row("Agency", "INSERT INTO Note (EntityID, OwnerID, SubTitle, AddedTS) VALUES (1, @Owner, @Sub, GETUTCDATE()); " & _
            "SELECT CAST(SCOPE_IDENTITY() AS int) AS ID", "@Owner", iOwnerID, "@Sub", sSubTitle)("ID"))
        mclsServer.Execute("Agency", "INSERT INTO NoteHistory (NoteID, NoteActionTypeID, Content, AddedTS) VALUES (@ID, 6, @Text, GETUTCDATE())", _
            "@ID", iNoteID, "@Text", sText)
        Return iNoteID
    End Function

    ''' <summary>An appointment packet of the owner: a meeting when it has attendees, notifying others when named.</summary>
    Private Shared Function Appointment(ByVal iOwner As Integer, ByVal dtStart As Date, ByVal sTitle As String, _
            Optional ByVal sAttendees As String = "", Optional ByVal sNotified As String = "", Optional ByVal iDuration As Integer = 60) As Byte()
        ' MeetingInd follows from a non-empty attendee list and NotifiedOthers from a non-empty
        ' notified list. The duration defaults to 60 minutes.
        Dim clsAppointment As New CCalendar.CCalendarAppointment With {.EmployeeID = iOwner, .CreatedBy = iOwner, .StartDate = dtStart, _
            .Duration = iDuration, .Title = sTitle, .Description = "", .Location = "", .AttendeesList = sAttendees, .MeetingInd = sAttendees <> "", _
            .NotifiedOthersList = sNotified, .NotifiedOthers = sNotified <> ""}
        Return clsAppointment.Serialized
    End Function

    Private Shared Function DateBytes(ByVal dtValue As Date) As Byte()
        ' A six-byte buffer, indices 0 to 5, is filled by DateToBytes from offset 0.
        Dim bytaDate(5) As Byte
        CPhxCommUtil.DateToBytes(dtValue, bytaDate, 0)
        Return bytaDate
    End Function

    ''' <summary>The session employee's appointments of the day.</summary>
    Private Function DayOf(ByVal iClientID As Integer, ByVal dtDay As Date) As List(Of Dictionary(Of String, Object))
        ' The range ends one second before the next midnight. For example, 13 March gives 00:00:00
        ' to 23:59:59.
        Return ServerFixture.Rows(CallOK(iClientID, CALENDAR, 3, DateBytes(dtDay), DateBytes(dtDay.AddDays(1).AddSeconds(-1))).DeSerializeParamData())
    End Function

    Private Function NoteTypeID(ByVal sDescription As String) As Integer
        ' The note type ID is looked up by its description, so the tests do not hold a fixed ID.
        Return CInt(mclsServer.Row("Agency", "SELECT NoteTypeID FROM NoteType WHERE NoteTypeDescription = @D", "@D", sDescription)("NoteTypeID"))
    End Function

    ''' <summary>Sends one method and returns its result param, the call having been answered OK.</summary>
    Private Function CallOK(ByVal iClientID As Integer, ByVal iObjType As Integer, ByVal iMethodType As Integer, _
            ByVal ParamArray oaValues() As Object) As CPhxParam
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, ServerFixture.Method(iObjType, iMethodType, oaValues))
        ' Only message type 100 passes. The If operator reads the error text from Params(1) only
        ' when the reply is not 100, so an OK reply is never parsed as an error.
        Assert.True(clsReply.MessageType = 100, If(clsReply.MessageType = 100, "", ServerFixture.ErrorText(clsReply.Methods(0).Params(1))))
        ' Params(2) holds the method's result, which callers deserialize or open as a bag.
        Return clsReply.Methods(0).Params(2)
    End Function

    ''' <summary>A template manager bag: the entity, then each value (Integer as a long, Boolean, String).</summary>
    Private Shared Function TemplateBag(ByVal ParamArray oaValues() As Object) As CRPCBag
        Dim clsBag As New CRPCBag
        For Each oValue As Object In oaValues
            ' Boolean is tested first and String second. Any other value goes through CInt, so a
            ' Short becomes a long, and a value CInt cannot convert throws.
            If TypeOf oValue Is Boolean Then
                clsBag.AddBoolean(CBool(oValue))
            ElseIf TypeOf oValue Is String Then
                clsBag.AddString(CStr(oValue))
            Else
                clsBag.AddLong(CInt(oValue))
            End If
        Next
        Return clsBag
    End Function

    Private Function TemplateList(ByVal iClientID As Integer, ByVal iEntityID As Integer, ByVal iCategoryID As Integer) As List(Of Dictionary(Of String, Object))
        ' True is always passed as the third value after the entity and the category. Category 0
        ' is used above to list the whole entity.
        Return ServerFixture.Rows(ServerFixture.Bag(CallOK(iClientID, TEMPLATES, 1, TemplateBag(iEntityID, iCategoryID, True))).GetRecordSet())
    End Function

    Private Function Coverages(ByVal iClientID As Integer, ByVal iTemplateID As Integer) As String()
        ' Each decimal is formatted with "0", so 300000D becomes "300000" and a zero deductible
        ' becomes "0".
        Return ServerFixture.Rows(CallOK(iClientID, COVER_TEMPLATES, 2, iTemplateID).DeSerializeParamData()) _
            .Select(Function(r) String.Join(":", CStr(r("CovCd")), CDec(r("LimitAmt1")).ToString("0"), CDec(r("LimitAmt2")).ToString("0"), CDec(r("DeductibleAmt")).ToString("0"))).ToArray()
    End Function

    Private Function TemplatesOf(ByVal iClientID As Integer, ByVal iLOBID As Integer, ByVal iCompany As Integer, ByVal iAllCompanies As Integer) As String()
        ' The state is always TX and the last value always 0. Only the LOB, the company and the
        ' all-companies flag vary.
        Return ServerFixture.Rows(CallOK(iClientID, COVER_TEMPLATES, 1, iLOBID, "TX", iCompany, iAllCompanies, 0).DeSerializeParamData()) _
            .Select(Function(r) CStr(r("Name"))).ToArray()
    End Function

    Private Function DocBox(ByVal iClientID As Integer, ByVal sFileName As String, ByVal sMode As String) As String()
        ' The entity is always 23. The file name and the mode go into the bag as strings.
        Return ServerFixture.Rows(ServerFixture.Bag(CallOK(iClientID, 32, 1, TemplateBag(23, sFileName, sMode))).GetRecordSet()) _
            .Select(Function(r) CStr(r("FileName"))).ToArray()
    End Function

    Private Shared Function LongsBag(ByVal ParamArray iaValues() As Integer) As CRPCBag
        Dim clsBag As New CRPCBag
        For Each iValue As Integer In iaValues
            ' Every value goes in as a long, in argument order.
            clsBag.AddLong(iValue)
        Next
        Return clsBag
    End Function

    ''' <summary>A client-made recordset of the columns, typed after the first row's values, with the rows.</summary>
    Private Shared Function Recordset(ByVal saColumns() As String, ByVal ParamArray oaaRows()() As Object) As ADODB.Recordset
        Dim rs As New ADODB.Recordset
        ' Each column's type comes from the first row's value: Boolean, Integer, Decimal as
        ' currency, and anything else as a 255-character varchar. Later rows must fit those types,
        ' and a call with no rows fails on oaaRows(0).
        For i As Integer = 0 To saColumns.Length - 1
            Dim oValue As Object = oaaRows(0)(i)
            If TypeOf oValue Is Boolean Then
                rs.Fields.Append(saColumns(i), ADODB.DataTypeEnum.adBoolean, 0)
            ElseIf TypeOf oValue Is Integer Then
                rs.Fields.Append(saColumns(i), ADODB.DataTypeEnum.adInteger, 0)
            ElseIf TypeOf oValue Is Decimal Then
                rs.Fields.Append(saColumns(i), ADODB.DataTypeEnum.adCurrency, 0)
            Else
                rs.Fields.Append(saColumns(i), ADODB.DataTypeEnum.adVarChar, 255)
            End If
        Next
        ' Opening with no source creates an ADO recordset with no connection, holding only the
        ' appended fields.
        rs.Open()
        For Each oaRow As Object() In oaaRows
            rs.AddNew()
            For i As Integer = 0 To saColumns.Length - 1
                ' Values are set by field index, so each row's values follow the column order.
                rs.Fields(i).Value = oaRow(i)
            Next
            rs.Update()
        Next
        ' The recordset is rewound so that whoever reads it starts at the first row.
        rs.MoveFirst()
        Return rs
    End Function

#End Region

#Region " A note saved without an owner "

    <Fact>
    Public Sub NoteSavedWithoutAnOwnerLeavesAnotherSessionSavingNotes()
        Dim iEmployee As Short = NewEmployee("Olga Ownerless")
        ' CNotes.SaveNote begins its transaction before it looks at the owners, and ends none when there are none.
        mclsServer.Send(mclsServer.AddSession(1390, iEmployee, "NOTES90"), False, ServerFixture.Method(NOTES, 3, HeadingBag("", "")))

        ' A second session of the same employee saves a note with a real owner, and it must
        ' succeed after the ownerless call.
        Dim sOwner As String = CStr(NewProfile(1, "Owner After Ownerless"))
        Dim colNote As Collection = ServerFixture.Bag(CallOK(mclsServer.AddSession(1391, iEmployee, "NOTES91"), NOTES, 3, _
            HeadingBag(sOwner, CStr(NoteTypeID("Client"))))).GetRSCollection()
        ' The returned heading carries the subtitle from HeadingBag, so the save completed and was
        ' read back.
        Assert.Equal("Saved after an ownerless one", ServerFixture.Rows(colNote(1))(0)("SubTitle"))
    End Sub

    ''' <summary>A note save of a heading alone (no employees, steps, history or appointment) for the owners.</summary>
    Private Shared Function HeadingBag(ByVal sOwners As String, ByVal sRefTypes As String) As CRPCBag
        ' The heading sits in the same place as in the full save. The four empty byte arrays fill
        ' the following slots, and the owner and type strings keep their usual order.
        Dim clsBag As CRPCBag = LongsBag(1, 0)
        clsBag.AddRecordSet(Recordset({"NoteTitleID", "RefSubType", "SubTitle", "AllowClearOnDownload"}, {0, "GEN", "Saved after an ownerless one", 0}))
        For i As Integer = 1 To 4
            clsBag.AddByteArray(New Byte() {})
        Next
        clsBag.AddString(sOwners)
        clsBag.AddString(sOwners)
        clsBag.AddString(sRefTypes)
        Return clsBag
    End Function

#End Region

End Class
