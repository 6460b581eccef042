Imports PhxLibS
Imports PhxLibS.MPhxLibraryFunctions
Imports ADODB
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient

''' <summary>
''' CCalendar serves calendar requests through HandleCall, and its public Add, Update, Delete and
''' Decline methods can also be called directly. Every database call goes through
''' mclsAgency.DatabaseProxy, so mclsAgency must be set before any of them runs, either by a
''' constructor that takes an agency or by HandleCall. miEmployeeID is the acting employee: it
''' scopes reminders, recurring lists, deletes and declines, and it is echoed back to the caller
''' through State.
''' </summary>
Public Class CCalendar
        Implements IPhxHandler

    Private Const OBJTYPE As Integer = 9000
    ''' <summary>
    ''' Prefixes every error that HandleCall rethrows. For example, a failed fetch reaches the
    ''' caller as "CCalendar: Unable to fetch appointment(s): ..." with the command text included.
    ''' </summary>
    Private Const CLASS_NAME As String = "CCalendar"

    Private Const COLUMN_SEPERATOR As String = "~"
    Private Const FLD_NAME_APPOINTMENTID As String = "AppointmentID"
    Private Const FLD_NAME_NOTEID As String = "NoteID"
    Private Const FLD_NAME_ASSIGNED_EMPLOYEEID As String = "Assigned_EmployeeID"

    Private mclsAgency As PhxLibS.CAgency
    Private mcmdOverride As SqlCommand
    ''' <summary>
    ''' HandleCall overwrites this at the start of each call. A value given to a constructor
    ''' therefore only lasts until the first dispatched request.
    ''' </summary>
    Private miEmployeeID As Integer

    ''' <summary>
    ''' Leaves mclsAgency as Nothing. Only HandleCall fills it afterwards, so code that calls
    ''' AddAppointment or the other public methods directly needs one of the constructors that take
    ''' an agency.
    ''' </summary>
    Public Sub New()
        MyBase.new()
    End Sub
    ''' <summary>
    ''' Use this constructor when calling the public methods directly. The agency supplies the
    ''' database proxy, and iEmployeeID becomes the employee that DeleteAppointment and
    ''' DeclineMeeting send with their commands.
    ''' </summary>
    Public Sub New(ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeID As Integer)
        MyBase.New()
        mclsAgency = clsAgency
        miEmployeeID = iEmployeeID
    End Sub
    Public Sub New(ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeID As Integer, ByVal oCmd As SqlCommand)
        MyBase.New()
        mclsAgency = clsAgency
        miEmployeeID = iEmployeeID
        mcmdOverride = oCmd
    End Sub

    ' State is used to trak the state of the object between Polaris clients calls

    ' State information also includes the Calling Employee's ID!!!
    Private Property State() As String
        Get
            ' Returns the employee ID as text, so employee 42 becomes "42". HandleCall writes this
            ' text into Params(1) after each method that completes without an exception.
            Return CStr(miEmployeeID)
        End Get
        Set(ByVal sEmployeeID As String)
            ' CLng parses the text, and the result is then narrowed into the Integer field. Text
            ' that is not numeric, or a number outside the Integer range, throws here.
            miEmployeeID = CLng(sEmployeeID)
        End Set
    End Property
    ''' <summary>
    ''' HandleCall selects directly on these numbers, so they must match the MethodType values sent
    ''' with each request. Any value not listed here, such as 0 or 12, falls to Case Else and
    ''' becomes a "Not implemented" error.
    ''' </summary>
    Private Enum enumMethodType
        efuncFetchReminders = 1
        efuncFetchRecurrence = 2
        efuncFetchEmployeeAppointments = 3
        efuncUpdateAppointment = 4
        efuncAddAppointment = 5
        efuncDelAppointment = 6
        efuncFetchClientAppointments = 7
        efuncFetchNoteAppointments = 8
        efuncFetchAppointment = 9
        efuncFetchSchedules = 10
        efuncDeclineMeeting = 11
    End Enum
    ''' <summary>
    ''' Chooses the stored procedure that GetAppointments runs and fixes what its lObjectID means.
    ''' It is an employee ID (used with a date range), a client ID, a note ID, or the ID of one
    ''' appointment.
    ''' </summary>
    Public Enum enumCalendarLoadType
        calLoadEmployee
        calLoadClient
        calLoadNote
        calLoadIndividual
    End Enum

    ''' <summary>
    ''' Decodes one request and dispatches it. Arguments are read from clsMethod.Params starting at
    ''' index 2, while index 1 is kept for the state string written at the end. The selected
    ''' method's recordset, string or integer is serialized into a new CPhxParam. Any exception,
    ''' including one for an unknown method, is rethrown as a plain Exception whose message is
    ''' CLASS_NAME, a colon and the inner message. The original exception type and inner exception
    ''' are not kept.
    ''' </summary>
    Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As PhxLibS.CPhxMethod, _
            ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeId As Integer) As PhxLibS.CPhxParam Implements PhxLibS.IPhxHandler.HandleCall

        Dim paramResponse As PhxLibS.CPhxParam = New PhxLibS.CPhxParam()
        ' Storing the agency on each call lets an instance built with the parameterless
        ' constructor serve requests. It replaces whatever agency a constructor stored.
        mclsAgency = clsAgency
        Dim rsData As Recordset
        Dim dtStartDate As DateTime
        Dim dtEndDate As DateTime
        Dim clsAppointment As CCalendarAppointment
        Dim clsAppointmentAdd As CCalendarAppointment
        Dim sResult As String
        Dim lNotUsed As Integer
        Dim lClientID As Long
        Dim lNoteID As Long
        Dim lAppointmentID As Long
        Dim dtDate As DateTime
        Dim dtToday As DateTime
        Dim lAttendeeID As Integer


        Try
            With clsMethod
                ' The caller's ID is stored before dispatch. GetReminders, GetReccuring,
                ' DeleteAppointment, DeclineMeeting and the employee appointment fetch all read
                ' miEmployeeID rather than a request parameter.
                miEmployeeID = iEmployeeId

                Select Case .MethodType

                    Case enumMethodType.efuncFetchReminders
                        paramResponse.SerializeRecordsetParam(GetReminders())

                    Case enumMethodType.efuncFetchRecurrence
                        paramResponse.SerializeRecordsetParam(GetReccuring())

                    Case enumMethodType.efuncFetchEmployeeAppointments
                        Dim dt() As Byte

                        ' Params(2) and Params(3) carry the start and end of the range as byte
                        ' arrays, which are decoded from offset 0. The employee whose appointments
                        ' are fetched is always the caller, never a parameter.
                        dt = .Params(2).DeSerializeParamData(True)
                        dtStartDate = PhxLibS.CPhxCommUtil.BytesToDate(dt, 0)
                        dt = .Params(3).DeSerializeParamData(True)
                        dtEndDate = PhxLibS.CPhxCommUtil.BytesToDate(dt, 0)
                        rsData = GetAppointments(miEmployeeID, enumCalendarLoadType.calLoadEmployee, dtStartDate, dtEndDate)
                        paramResponse.SerializeRecordsetParam(rsData)

                    Case enumMethodType.efuncUpdateAppointment
                        clsAppointment = New CCalendarAppointment
                        ' The Serialized setter fills every field of the new object from the
                        ' client's byte layout: a 100-byte binary header followed by text fields.
                        clsAppointment.Serialized = .Params(2).DeSerializeParamData(True)
                        If UpdateAppointment(clsAppointment) Then
                            ' The reply is "RecurrenceID:NoteID". For example, recurrence 7 with
                            ' no note gives "7:0". UpdateAppointment can only return True or
                            ' throw, so this reply is always written when the call returns.
                            sResult = clsAppointment.RecurrenceID.ToString() & ":" & clsAppointment.NoteID.ToString()
                            paramResponse.SerializeStringParam(sResult)
                        End If

                    Case enumMethodType.efuncAddAppointment
                        clsAppointmentAdd = New CCalendarAppointment
                        clsAppointmentAdd.Serialized = .Params(2).DeSerializeParamData(True)
                        ' AddAppointment returns True or throws, so on return the object holds the
                        ' generated IDs that are reported below.
                        If AddAppointment(clsAppointmentAdd) Then
                            ' The reply is "AppointmentID:RecurrenceID:NoteID". A new appointment
                            ' 345 that neither recurs nor notifies anyone gives "345:0:0",
                            ' provided the client sent NoteID 0. AddAppointment zeroes
                            ' RecurrenceID but keeps the NoteID it was given unless it creates a
                            ' note.
                            sResult = clsAppointmentAdd.AppointmentID.ToString() & ":" & clsAppointmentAdd.RecurrenceID.ToString() & ":" & clsAppointmentAdd.NoteID.ToString()
                            paramResponse.SerializeStringParam(sResult)
                        End If

                    Case enumMethodType.efuncDelAppointment
                        ' lNotUsed holds the appointment ID that is passed to DeleteAppointment.
                        lNotUsed = .Params(2).DeSerializeParamData(False)
                        ' DeleteAppointment only ever returns True, and CInt(True) is -1 in Visual
                        ' Basic, so success reaches the client as -1. Failures throw instead and
                        ' never produce 0.
                        paramResponse.SerializeIntegerParam(CInt(DeleteAppointment(lNotUsed)))

                    Case enumMethodType.efuncFetchClientAppointments
                        ' The client and note fetches take a single integer ID from Params(2).
                        ' They are not limited by date or by the calling employee.
                        lClientID = .Params(2).DeSerializeParamData(False)
                        rsData = GetAppointments(lClientID, enumCalendarLoadType.calLoadClient)
                        paramResponse.SerializeRecordsetParam(rsData)

                    Case enumMethodType.efuncFetchNoteAppointments

                        lNoteID = .Params(2).DeSerializeParamData(False)
                        rsData = GetAppointments(lNoteID, enumCalendarLoadType.calLoadNote)
                        paramResponse.SerializeRecordsetParam(rsData)

                    Case enumMethodType.efuncFetchAppointment

                        lAppointmentID = .Params(2).DeSerializeParamData(False)
                        ' Even a single appointment comes back as a recordset, built and
                        ' post-processed the same way as the list fetches.
                        rsData = GetAppointments(lAppointmentID, enumCalendarLoadType.calLoadIndividual)
                        paramResponse.SerializeRecordsetParam(rsData)

                    Case enumMethodType.efuncFetchSchedules
                        Dim dt() As Byte

                        ' Params(2) is the attendee. Params(3) and Params(4) become the start and
                        ' end of the range passed to GetSchedules.
                        lAttendeeID = .Params(2).DeSerializeParamData(False)
                        dt = .Params(3).DeSerializeParamData(True)
                        dtToday = PhxLibS.CPhxCommUtil.BytesToDate(dt, 0)
                        dt = .Params(4).DeSerializeParamData(True)
                        dtDate = PhxLibS.CPhxCommUtil.BytesToDate(dt, 0)
                        rsData = GetSchedules(lAttendeeID, dtToday, dtDate)
                        paramResponse.SerializeRecordsetParam(rsData)

                    Case enumMethodType.efuncDeclineMeeting
                        Dim lAppointID As Integer
                        lAppointID = .Params(2).DeSerializeParamData(False)
                        ' As with the delete, success is sent as CInt(True), which is -1.
                        paramResponse.SerializeIntegerParam(CInt(DeclineMeeting(lAppointID)))

                    Case Else
                        ' The reported reference combines both numbers. For example, ObjType 9 and
                        ' MethodType 12 give "Not implemented MethodRef: 9012".
                        Throw New Exception("Not implemented MethodRef: " & CStr((.ObjType * 1000 + .MethodType)))
                End Select

                ' Runs only after a case completes without an exception. The state goes into the
                ' request's own Params(1), not into paramResponse.
                .Params(1).SerializeStringParam(State)
            End With

            Return paramResponse

        Catch exReq As Exception
            Throw New Exception(CLASS_NAME & ": " & exReq.Message)
        End Try

    End Function
    ''' <summary>
    ''' CCalendarAppointment carries one appointment between client and server. Its properties are
    ''' plain fields; Serialized converts all of them to and from a byte array. HandleCall builds an
    ''' instance from client bytes, AddAppointment and UpdateAppointment read its properties to
    ''' build commands, and they write generated IDs back into it for the reply.
    ''' </summary>
    Public Class CCalendarAppointment

        ''' <summary>
        ''' Size of the fixed binary header. The last header field, NoteID, fills bytes 96 to 99, so
        ''' the text part starts exactly at byte 100. Any change to a field's offset or width must
        ''' be made in both Get and Set of Serialized.
        ''' </summary>
        Private Const SERIAL_LENGTH_SIZE As Long = 100
        Private mlAppointmentID As Integer
        Private mlEmployeeID As Integer
        Private mdtStartDate As Date
        Private mlDuration As Integer
        Private mfAllDay As Boolean
        Private mfReoccurring As Boolean
        Private meReminderCode As enumCalReminderCode
        ''' <summary>
        ''' Read together with ReminderCode, which picks minutes, hours or days as the unit, or "not
        ''' set".
        ''' </summary>
        Private mlReminderValue As Integer
        Private mdtLastReminderDate As Date
        Private msTitle As String
        Private msDescription As String
        Private mfNotifiedOthers As Boolean

        Private mlRecurrenceID As Integer  ' was the 'primary key' for the sCAL_Reccuring table, and is unique for each appointment
        Private mePatternCode As enumCalPatternCode
        Private meDayFlags As enumCalDayFlags
        Private meIterationCode As enumCalIterationCode
        Private meIntervalCode As enumCalIntervalCode
        Private mbDayNo As Byte
        Private mbMonthNo As Byte
        Private mlEvery As Integer
        Private mdtEndDate As Date

        Private meGUIOption As enumCalGUIOptions
        Private meGUIFlags As enumCalGUIFlags
        Private mlCreatedBy As Long
        Private mlDeletedBy As Long
        Private mdtDeleted As Date
        Private mbPrivateInd As Boolean
        Private meDisplayAsCde As enumCalDisplayAsCodes
        Private meDBFlags As enumDBFlags
        ''' <summary>
        ''' When set, AddAppointment and UpdateAppointment store AttendeesList as attendee rows.
        ''' When clear, existing attendee rows are left as they are.
        ''' </summary>
        Private mbMeetingInd As Boolean
        ''' <summary>
        ''' Comma-separated employee IDs such as "5,7,9". AddEmployees splits these lists on save,
        ''' and BuildEmployeesList rebuilds them on fetch.
        ''' </summary>
        Private msNotifiedOthersList As String
        Private msAttendeesList As String
        Private msLocation As String

        ''' <summary>
        ''' Links the appointment to the note created for its notified employees. A value of 0 means
        ''' no note exists yet.
        ''' </summary>
        Private mlNoteID As Integer

        ''' <summary>
        ''' Stored by its ordinal, 0 to 3, in a 4-byte slot of the serialized header.
        ''' </summary>
        Public Enum enumCalReminderCode
            calReminderNotSet
            calReminderMinutes
            calReminderHours
            calReminderDays
        End Enum

        Public Enum enumCalPatternCode
            calRepeatDaily = 0
            calRepeatWeekly = 1
            calRepeatMonthly = 2
            calRepeatYearly = 3
        End Enum

        Public Enum enumCalIterationCode
            calIterationFirst = 0
            calIterationSecond = 1
            calIterationThird = 2
            calIterationFourth = 3
            calIterationLast = 4
        End Enum

        Public Enum enumCalIntervalCode
            calIntervalDayNo = 0
            calIntervalWeekday = 1
            calIntervalWeekendDay = 2
            calIntervalDayMask = 3
        End Enum

        ''' <summary>
        ''' Bit flags that combine with Or. calDayWeekend is 65, which is Sunday 1 plus Saturday 64.
        ''' calDayWeekdays is 62, which is 2+4+8+16+32, Monday through Friday.
        ''' </summary>
        Public Enum enumCalDayFlags
            calDaySunday = 1
            calDayMonday = 2
            calDayTuesday = 4
            calDayWednsday = 8
            calDayThursday = 16
            calDayFriday = 32
            calDaySaturday = 64
            calDayWeekend = 65
            calDayWeekdays = 62
        End Enum

        Public Enum enumCalGUIOptions
            calGUIOptionNotSet = 0
        End Enum

        Public Enum enumCalGUIFlags
            calGUIFlagNotSet = 0
            calGUIFlagNoteSystem = 1
            calGUIFlagDisplayInCalendar = 2
        End Enum

        Public Enum enumCalDisplayAsCodes
            calDisplayAsNone = -1
            calDisplayAsBusy = 0
        End Enum

        ''' <summary>
        ''' Bit flags; for example, 3 means the record exists and was modified. Serialized writes
        ''' them into a single byte, which holds every combination of these values (at most 7).
        ''' </summary>
        Public Enum enumDBFlags
            dbFlagNotDefined = 0
            dbFlagDBRecordExists = 1
            dbFlagModified = 2
            dbFlagDelete = 4
        End Enum

        Public Property AppointmentID() As Integer
            Get
                Return mlAppointmentID
            End Get
            Set(ByVal lAppointmentID As Integer)
                mlAppointmentID = lAppointmentID
            End Set
        End Property

        Public Property EmployeeID() As Integer
            Get
                Return mlEmployeeID
            End Get
            Set(ByVal lEmployeeID As Integer)
                mlEmployeeID = lEmployeeID
            End Set
        End Property

        Public Property StartDate() As Date
            Get
                Return mdtStartDate
            End Get
            Set(ByVal dtStartDate As Date)
                mdtStartDate = dtStartDate
            End Set
        End Property

        Public Property Duration() As Integer
            Get
                Return mlDuration
            End Get
            Set(ByVal lDuration As Integer)
                mlDuration = lDuration
            End Set
        End Property

        Public Property AllDay() As Boolean
            Get
                Return mfAllDay
            End Get
            Set(ByVal fIndicator As Boolean)
                mfAllDay = fIndicator
            End Set
        End Property

        Public Property Reoccurring() As Boolean
            Get
                Return mfReoccurring
            End Get
            Set(ByVal fReoccurring As Boolean)
                mfReoccurring = fReoccurring
            End Set
        End Property

        Public Property ReminderCode() As enumCalReminderCode
            Get
                Return meReminderCode
            End Get
            Set(ByVal eReminderCode As enumCalReminderCode)
                meReminderCode = eReminderCode
            End Set
        End Property

        Public Property ReminderValue() As Integer
            Get
                Return mlReminderValue
            End Get
            Set(ByVal lReminderValue As Integer)
                mlReminderValue = lReminderValue
            End Set
        End Property

        Public Property LastReminderDate() As Date
            Get
                Return mdtLastReminderDate
            End Get
            Set(ByVal dtLastReminderDate As Date)
                mdtLastReminderDate = dtLastReminderDate
            End Set
        End Property

        Public Property Title() As String
            Get
                Return msTitle
            End Get
            Set(ByVal sTitle As String)
                msTitle = sTitle
            End Set
        End Property

        Public Property Description() As String
            Get
                Return msDescription
            End Get
            Set(ByVal sDescription As String)
                msDescription = sDescription
            End Set
        End Property

        Public Property NotifiedOthers() As Boolean
            Get
                Return mfNotifiedOthers
            End Get
            Set(ByVal fNotifiedOthers As Boolean)
                mfNotifiedOthers = fNotifiedOthers
            End Set
        End Property
        Public Property NotifiedOthersList() As String
            Get
                Return msNotifiedOthersList
            End Get
            Set(ByVal sNotifiedOthersList As String)
                msNotifiedOthersList = sNotifiedOthersList
            End Set
        End Property

        Public Property RecurrenceID() As Integer
            Get
                Return mlRecurrenceID
            End Get
            Set(ByVal lRecurrenceID As Integer)
                mlRecurrenceID = lRecurrenceID
            End Set
        End Property
        Public Property PatternCode() As enumCalPatternCode
            Get
                Return mePatternCode
            End Get
            Set(ByVal iPatternCode As enumCalPatternCode)
                mePatternCode = iPatternCode
            End Set
        End Property

        Public Property DayFlags() As enumCalDayFlags
            Get
                Return meDayFlags
            End Get
            Set(ByVal iDayFlags As enumCalDayFlags)
                meDayFlags = iDayFlags
            End Set
        End Property

        Public Property IterationCode() As enumCalIterationCode
            Get
                Return meIterationCode
            End Get
            Set(ByVal iIterationCode As enumCalIterationCode)
                meIterationCode = iIterationCode
            End Set
        End Property

        Public Property IntervalCode() As enumCalIntervalCode
            Get
                Return meIntervalCode
            End Get
            Set(ByVal iIntervalCode As enumCalIntervalCode)
                meIntervalCode = iIntervalCode
            End Set
        End Property

        Public Property DayNo() As Byte
            Get
                Return mbDayNo
            End Get
            Set(ByVal bDayNo As Byte)
                mbDayNo = bDayNo
            End Set
        End Property

        Public Property MonthNo() As Byte
            Get
                Return mbMonthNo
            End Get
            Set(ByVal bMonthNo As Byte)
                mbMonthNo = bMonthNo
            End Set
        End Property

        Public Property Every() As Integer
            Get
                Return mlEvery
            End Get
            Set(ByVal lEvery As Integer)
                mlEvery = lEvery
            End Set
        End Property

        Public Property EndDate() As Date
            Get
                Return mdtEndDate
            End Get
            Set(ByVal dtEndDate As Date)
                mdtEndDate = dtEndDate
            End Set
        End Property

        Public Property GUIOption() As enumCalGUIOptions
            Get
                Return meGUIOption
            End Get
            Set(ByVal eGUIOption As enumCalGUIOptions)
                meGUIOption = eGUIOption
            End Set
        End Property

        Public Property GUIFlags() As enumCalGUIFlags
            Get
                Return meGUIFlags
            End Get
            Set(ByVal eGUIFlag As enumCalGUIFlags)
                meGUIFlags = eGUIFlag
            End Set
        End Property

        Public Property CreatedBy() As Long
            Get
                Return mlCreatedBy
            End Get
            Set(ByVal lCreatedBy As Long)
                mlCreatedBy = lCreatedBy
            End Set
        End Property

        Public Property DeletedBy() As Long
            Get
                Return mlDeletedBy
            End Get
            Set(ByVal lDeletedBy As Long)
                mlDeletedBy = lDeletedBy
            End Set
        End Property

        Public Property DeletedDate() As Date
            Get
                Return mdtDeleted
            End Get
            Set(ByVal dtDeleted As Date)
                mdtDeleted = dtDeleted
            End Set
        End Property

        Public Property DisplayAs() As enumCalDisplayAsCodes
            Get
                Return meDisplayAsCde
            End Get
            Set(ByVal eDisplayAsCde As enumCalDisplayAsCodes)
                meDisplayAsCde = eDisplayAsCde
            End Set
        End Property

        Public Property PrivateInd() As Boolean
            Get
                Return mbPrivateInd
            End Get
            Set(ByVal fPrivateInd As Boolean)
                mbPrivateInd = fPrivateInd
            End Set
        End Property

        Public Property DBFlags() As enumDBFlags
            Get
                Return meDBFlags
            End Get
            Set(ByVal eFlags As enumDBFlags)
                meDBFlags = eFlags
            End Set
        End Property

        Public Property Serialized() As Byte()
            Get
                ' Builds the byte form by first encoding the whole text as ASCII, then overwriting
                ' the first 100 bytes, which start as spaces, with binary fields.
                Dim encoder As System.Text.Encoding
                Dim bytSerialized As Byte()

                encoder = System.Text.Encoding.ASCII
                ' For example, Title "Review" with the other four strings empty gives 100 spaces,
                ' six letters and four Chr(1) separators, 110 bytes in all. A Nothing string joins
                ' as empty. ASCII encoding turns characters outside ASCII into "?", so such text
                ' does not survive the round trip.
                bytSerialized = encoder.GetBytes(Space(SERIAL_LENGTH_SIZE) & Title & Chr(1) & Description & Chr(1) & NotifiedOthersList & Chr(1) & AttendeesList & Chr(1) & Location)

                ' Offsets 0 through 48 hold thirteen 4-byte integers in the order shown. Enum
                ' properties are written as their numeric values.
                CPhxCommUtil.NumberToBytes(AppointmentID, 4, bytSerialized, 0)
                CPhxCommUtil.NumberToBytes(EmployeeID, 4, bytSerialized, 4)
                CPhxCommUtil.NumberToBytes(Duration, 4, bytSerialized, 8)
                CPhxCommUtil.NumberToBytes(ReminderCode, 4, bytSerialized, 12)
                CPhxCommUtil.NumberToBytes(ReminderValue, 4, bytSerialized, 16)
                CPhxCommUtil.NumberToBytes(RecurrenceID, 4, bytSerialized, 20)
                CPhxCommUtil.NumberToBytes(PatternCode, 4, bytSerialized, 24)
                CPhxCommUtil.NumberToBytes(DayFlags, 4, bytSerialized, 28)
                CPhxCommUtil.NumberToBytes(IterationCode, 4, bytSerialized, 32)
                CPhxCommUtil.NumberToBytes(IntervalCode, 4, bytSerialized, 36)
                CPhxCommUtil.NumberToBytes(Every, 4, bytSerialized, 40)
                CPhxCommUtil.NumberToBytes(GUIOption, 4, bytSerialized, 44)
                CPhxCommUtil.NumberToBytes(GUIFlags, 4, bytSerialized, 48)
                ' In Visual Basic CInt(True) is -1, so Math.Abs turns it into 1. Each flag byte at
                ' offsets 52 to 54, 93 and 95 is therefore 0 or 1.
                CPhxCommUtil.NumberToBytes(Math.Abs(CInt(AllDay)), 1, bytSerialized, 52)
                CPhxCommUtil.NumberToBytes(Math.Abs(CInt(Reoccurring)), 1, bytSerialized, 53)
                CPhxCommUtil.NumberToBytes(Math.Abs(CInt(NotifiedOthers)), 1, bytSerialized, 54)
                CPhxCommUtil.NumberToBytes(DayNo, 1, bytSerialized, 55)
                CPhxCommUtil.NumberToBytes(MonthNo, 1, bytSerialized, 56)
                ' Each date gets a 6-byte slot, as the offsets 57, 63, 69 and later 87 show.
                CPhxCommUtil.DateToBytes(StartDate, bytSerialized, 57)
                CPhxCommUtil.DateToBytes(LastReminderDate, bytSerialized, 63)
                CPhxCommUtil.DateToBytes(EndDate, bytSerialized, 69)
                CPhxCommUtil.NumberToBytes(DisplayAs, 4, bytSerialized, 75)
                ' CreatedBy and DeletedBy are Long properties but are narrowed with CInt into 4
                ' bytes. A value outside the Integer range throws an OverflowException here.
                CPhxCommUtil.NumberToBytes(CInt(CreatedBy), 4, bytSerialized, 79)
                CPhxCommUtil.NumberToBytes(CInt(DeletedBy), 4, bytSerialized, 83)
                CPhxCommUtil.DateToBytes(DeletedDate, bytSerialized, 87)
                CPhxCommUtil.NumberToBytes(Math.Abs(CInt(PrivateInd)), 1, bytSerialized, 93)
                CPhxCommUtil.NumberToBytes(DBFlags, 1, bytSerialized, 94)
                CPhxCommUtil.NumberToBytes(Math.Abs(CInt(MeetingInd)), 1, bytSerialized, 95)
                CPhxCommUtil.NumberToBytes(NoteID, 4, bytSerialized, 96)

                Return bytSerialized

            End Get
            Set(ByVal bytSerialized As Byte())
                Dim sDBStrings As String

                ' Reads back the same offsets that Get writes. The array must therefore hold at
                ' least the 100 header bytes, and the two parts of the property must change
                ' together.
                AppointmentID = CPhxCommUtil.BytesToNumber(bytSerialized, 0, 4)
                EmployeeID = CPhxCommUtil.BytesToNumber(bytSerialized, 4, 4)
                Duration = CPhxCommUtil.BytesToNumber(bytSerialized, 8, 4)
                ReminderCode = CPhxCommUtil.BytesToNumber(bytSerialized, 12, 4)
                ReminderValue = CPhxCommUtil.BytesToNumber(bytSerialized, 16, 4)
                RecurrenceID = CPhxCommUtil.BytesToNumber(bytSerialized, 20, 4)
                PatternCode = CPhxCommUtil.BytesToNumber(bytSerialized, 24, 4)
                DayFlags = CPhxCommUtil.BytesToNumber(bytSerialized, 28, 4)
                IterationCode = CPhxCommUtil.BytesToNumber(bytSerialized, 32, 4)
                IntervalCode = CPhxCommUtil.BytesToNumber(bytSerialized, 36, 4)
                Every = CPhxCommUtil.BytesToNumber(bytSerialized, 40, 4)
                GUIOption = CPhxCommUtil.BytesToNumber(bytSerialized, 44, 4)
                GUIFlags = CPhxCommUtil.BytesToNumber(bytSerialized, 48, 4)
                ' Any nonzero byte counts as True, so both 1 and 255 mean the flag is set.
                AllDay = Not (CPhxCommUtil.BytesToNumber(bytSerialized, 52, 1) = 0)
                Reoccurring = Not (CPhxCommUtil.BytesToNumber(bytSerialized, 53, 1) = 0)
                NotifiedOthers = Not (CPhxCommUtil.BytesToNumber(bytSerialized, 54, 1) = 0)
                DayNo = CPhxCommUtil.BytesToNumber(bytSerialized, 55, 1)
                MonthNo = CPhxCommUtil.BytesToNumber(bytSerialized, 56, 1)
                StartDate = CPhxCommUtil.BytesToDate(bytSerialized, 57)
                LastReminderDate = CPhxCommUtil.BytesToDate(bytSerialized, 63)
                EndDate = CPhxCommUtil.BytesToDate(bytSerialized, 69)
                DisplayAs = CPhxCommUtil.BytesToNumber(bytSerialized, 75, 4)
                CreatedBy = CPhxCommUtil.BytesToNumber(bytSerialized, 79, 4)
                DeletedBy = CPhxCommUtil.BytesToNumber(bytSerialized, 83, 4)
                DeletedDate = CPhxCommUtil.BytesToDate(bytSerialized, 87)
                PrivateInd = Not (CPhxCommUtil.BytesToNumber(bytSerialized, 93, 1) = 0)
                DBFlags = CPhxCommUtil.BytesToNumber(bytSerialized, 94, 1)
                MeetingInd = Not (CPhxCommUtil.BytesToNumber(bytSerialized, 95, 1) = 0)
                NoteID = CPhxCommUtil.BytesToNumber(bytSerialized, 96, 4)

                ' Everything after the header is decoded as ASCII text. An array of exactly 100
                ' bytes yields an empty string, so all five text fields come out empty.
                sDBStrings = System.Text.Encoding.ASCII.GetString(bytSerialized, SERIAL_LENGTH_SIZE, CLng(bytSerialized.Length) - SERIAL_LENGTH_SIZE)
                ' The fields are taken by position 1 to 5 around Chr(1). A text value containing
                ' Chr(1) would therefore shift every field after it.
                Title = PhxLibS.MPhxLibraryFunctions.ExtractField(sDBStrings, 1, Chr(1))
                Description = PhxLibS.MPhxLibraryFunctions.ExtractField(sDBStrings, 2, Chr(1))
                NotifiedOthersList = PhxLibS.MPhxLibraryFunctions.ExtractField(sDBStrings, 3, Chr(1))
                AttendeesList = PhxLibS.MPhxLibraryFunctions.ExtractField(sDBStrings, 4, Chr(1))
                Location = PhxLibS.MPhxLibraryFunctions.ExtractField(sDBStrings, 5, Chr(1))

            End Set
        End Property

        Public Property MeetingInd() As Boolean
            Get
                Return mbMeetingInd
            End Get
            Set(ByVal bMeetingInd As Boolean)
                mbMeetingInd = bMeetingInd
            End Set
        End Property

        Public Property AttendeesList() As String
            Get
                Return msAttendeesList
            End Get
            Set(ByVal sAttendeesList As String)
                msAttendeesList = sAttendeesList
            End Set
        End Property

        Public Property Location() As String
            Get
                Return msLocation
            End Get
            Set(ByVal sLocation As String)
                msLocation = sLocation
            End Set
        End Property
        Public Property NoteID() As Integer
            Get
                Return mlNoteID
            End Get
            Set(ByVal lNoteID As Integer)
                mlNoteID = lNoteID
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Inserts the appointment first and then the rows that depend on its new ID: attendees,
    ''' notified employees with their note, and the recurrence. AppointmentID, RecurrenceID and
    ''' possibly NoteID are written back into clsAppointment. The method returns True or throws an
    ''' exception whose message starts with "Unable to insert appointment into the database."
    ''' mclsAgency must already be set.
    ''' </summary>
    Public Function AddAppointment(ByVal clsAppointment As CCalendarAppointment) As Boolean
        Dim sDBCmd As String
        ' Zeroing both IDs ensures they can only come from the inserts below. A non-recurring add
        ' therefore reports RecurrenceID 0.
        clsAppointment.AppointmentID = 0
        clsAppointment.RecurrenceID = 0
        Try
            ' StartDate is converted to UTC and sent quoted in the sortable "s" form
            ' yyyy-MM-ddTHH:mm:ss. LastReminderDate and DeletedDate are also converted to UTC
            ' before DBDate formats them. Booleans go out as 0 or 1 through Math.Abs(CInt(...)).
            With clsAppointment
                'Insert the appointment
                sDBCmd = "exec sCAL_AddAppointment " & _
                    .EmployeeID.ToString() & ",'" & _
                    .StartDate.ToUniversalTime().ToString("s", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                    .Duration.ToString() & "," & _
                    Math.Abs(CInt(.AllDay)).ToString() & "," & _
                    Math.Abs(CInt(.Reoccurring)).ToString() & "," & _
                    CInt(.ReminderCode).ToString() & "," & _
                    CInt(.ReminderValue).ToString() & "," & _
                    DBDate(.LastReminderDate.ToUniversalTime()) & "," & _
                    DBString(.Title, False) & "," & _
                    DBString(.Description, True) & "," & _
                    Math.Abs(CInt(.NotifiedOthers)).ToString() & "," & _
                    CInt(.DisplayAs).ToString() & "," & _
                    Math.Abs(CInt(.PrivateInd)).ToString() & "," & _
                    CInt(.GUIOption).ToString() & "," & _
                    CInt(.GUIFlags).ToString() & "," & _
                    CStr(.CreatedBy) & "," & _
                    CStr(.DeletedBy) & "," & _
                    DBDate(.DeletedDate.ToUniversalTime()) & "," & _
                    Math.Abs(CInt(.MeetingInd)).ToString() & "," & _
                    DBString(.Location, True)
                ' The scalar result is taken as the new appointment's ID. It must be set before
                ' the child rows below are written, because every one of them is keyed by it.
                .AppointmentID = mclsAgency.DatabaseProxy.ExecuteScalar(sDBCmd)

                ' Attendee rows are written only when MeetingInd is set and the list is not empty.
                ' AddEmployees is called without a note ID, and its default of 0 sends each entry
                ' to AddAttendee.
                If .MeetingInd Then
                    'add all the employees into Attendee table Here
                    If .AttendeesList.Length > 0 Then
                        AddEmployees(.AppointmentID, .AttendeesList)
                    End If
                End If

                If .NotifiedOthers Then
                    'add all the employees into notify other table Here
                    If .NotifiedOthersList.Length > 0 Then
                        ' Each add that has notified employees creates a new note titled with the
                        ' appointment's Title. Its ID is passed on so every notify row links to
                        ' that note, and it is returned to the client in the reply.
                        .NoteID = AddNote(.EmployeeID, .Title)
                        AddEmployees(.AppointmentID, .NotifiedOthersList, .NoteID)
                    End If
                End If

                ' The recurrence row is inserted only for recurring appointments. EndDate is
                ' passed to DBDate without the UTC conversion applied to the other dates.
                If .Reoccurring Then

                    'Insert the recurrence
                    sDBCmd = "exec sCAL_AddReccurence " & _
                        .AppointmentID.ToString() & "," & _
                        CInt(.PatternCode).ToString() & "," & _
                        CInt(.DayFlags).ToString() & "," & _
                        CInt(.IterationCode).ToString() & "," & _
                        CInt(.IntervalCode).ToString() & "," & _
                        .DayNo.ToString() & "," & _
                        .MonthNo.ToString() & "," & _
                        .Every.ToString() & "," & _
                        DBDate(.EndDate)

                    .RecurrenceID = mclsAgency.DatabaseProxy.ExecuteScalar(sDBCmd)

                End If

            End With

        Catch ex As Exception
            Throw New Exception("Unable to insert appointment into the database." & vbCrLf & ex.Message)
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Sends the calling employee (miEmployeeID) followed by the appointment ID. Note that
    ''' DeclineMeeting sends the same two values in the opposite order. The method returns True or
    ''' throws.
    ''' </summary>
    Public Function DeleteAppointment(ByVal lAppointmentID As Integer) As Boolean

        Try
            mclsAgency.DatabaseProxy.ExecuteNonQuery("exec sCAL_DeleteAppointment " & miEmployeeID.ToString() & "," & _
                                                                                    lAppointmentID.ToString())
        Catch ex As Exception
            Throw New Exception("Unable to delete appointment from the database." & vbCrLf & ex.Message)
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Rewrites the appointment row and then brings the child data in line with the object. The
    ''' attendee and notified lists are each replaced as a whole, by deleting all rows of that kind
    ''' and adding the list again, but only when their flag is set. The recurrence is updated, or
    ''' added if the appointment has none. The method returns True or throws, and RecurrenceID and
    ''' NoteID on the object reflect any rows it created or removed.
    ''' </summary>
    Public Function UpdateAppointment(ByVal clsAppointment As CCalendarAppointment) As Boolean
        Dim sDBCmd As String
        Try
            With clsAppointment

                ' Uses the same argument order and date and boolean conventions as the insert in
                ' AddAppointment, with AppointmentID added first to identify the row.
                sDBCmd = "exec sCAL_UpdateAppointment " & _
                      .AppointmentID.ToString() & "," & _
                      .EmployeeID.ToString() & ",'" & _
                      .StartDate.ToUniversalTime().ToString("s", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                      .Duration.ToString() & "," & _
                      Math.Abs(CInt(.AllDay)).ToString() & "," & _
                      Math.Abs(CInt(.Reoccurring)).ToString() & "," & _
                      CInt(.ReminderCode).ToString() & "," & _
                      CInt(.ReminderValue).ToString() & "," & _
                      DBDate(.LastReminderDate.ToUniversalTime()) & "," & _
                      DBString(.Title, False) & "," & _
                      DBString(.Description, True) & "," & _
                      Math.Abs(CInt(.NotifiedOthers)).ToString() & "," & _
                      CInt(.DisplayAs).ToString() & "," & _
                      Math.Abs(CInt(.PrivateInd)).ToString() & "," & _
                      CInt(.GUIOption).ToString() & "," & _
                      CInt(.GUIFlags).ToString() & "," & _
                      CStr(.CreatedBy) & "," & _
                      CStr(.DeletedBy) & "," & _
                      DBDate(.DeletedDate.ToUniversalTime()) & "," & _
                      Math.Abs(CInt(.MeetingInd)).ToString() & "," & _
                      DBString(.Location, True)

                mclsAgency.DatabaseProxy.ExecuteNonQuery(sDBCmd)

                If .MeetingInd Then
                    ' DeleteEmployees returns True unless it throws, so the re-add always follows.
                    ' An empty AttendeesList leaves the meeting with no attendee rows.
                    If DeleteEmployees(.AppointmentID, True) Then
                        If .AttendeesList.Length > 0 Then
                            AddEmployees(.AppointmentID, .AttendeesList)
                        End If
                    End If
                End If

                If .NotifiedOthers Then
                    If DeleteEmployees(.AppointmentID, False) Then   '   False=NotifiedOthers
                        If .NotifiedOthersList.Length > 0 Then
                            ' An existing note is reused. A new one is created only when the
                            ' object has no NoteID, for example when notification is being turned
                            ' on for the first time.
                            If .NoteID = 0 Then
                                .NoteID = AddNote(.EmployeeID, .Title)
                            End If
                            AddEmployees(.AppointmentID, .NotifiedOthersList, .NoteID)
                        Else
                            'No NotifiedList, turn off NotifiedOther, and remove the Note.
                            .NotifiedOthers = False
                            ' DeleteNote returns True unless it throws, so NoteID is cleared here.
                            ' Together with NotifiedOthers set to False above, the reply to the
                            ' client then reports NoteID 0.
                            If DeleteNote(.NoteID) Then
                                .NoteID = 0
                            End If

                        End If
                    End If
                End If

                ' The condition reduces to Reoccurring Or RecurrenceID > 0. Recurring with an ID
                ' updates the row. Recurring without an ID adds one. Not recurring with an ID
                ' updates the existing row with the flag off. Not recurring with no ID does
                ' nothing.
                If .Reoccurring Or ((Not .Reoccurring) And (.RecurrenceID > 0)) Then

                    If .RecurrenceID > 0 Then
                        ' The last argument is CStr(CInt(.Reoccurring)), which gives "-1" for True
                        ' and "0" for False rather than the 1 or 0 used elsewhere. When recurrence
                        ' is switched off, the existing row is updated with "0" and is not
                        ' deleted.
                        sDBCmd = "exec sCAL_UpdateReccurence " & _
                        .RecurrenceID.ToString() & "," & _
                        .AppointmentID.ToString() & "," & _
                        CInt(.PatternCode).ToString() & "," & _
                        CInt(.DayFlags).ToString() & "," & _
                        CInt(.IterationCode).ToString() & "," & _
                        CInt(.IntervalCode).ToString() & "," & _
                        .DayNo.ToString() & "," & _
                        .MonthNo.ToString() & "," & _
                        .Every.ToString() & "," & _
                        DBDate(.EndDate) & "," & _
                        CStr(CInt(.Reoccurring))


                        mclsAgency.DatabaseProxy.ExecuteNonQuery(sDBCmd)

                    Else
                        sDBCmd = "exec sCAL_AddReccurence " & _
                        .AppointmentID.ToString() & "," & _
                        CInt(.PatternCode).ToString() & "," & _
                        CInt(.DayFlags).ToString() & "," & _
                        CInt(.IterationCode).ToString() & "," & _
                        CInt(.IntervalCode).ToString() & "," & _
                        .DayNo.ToString() & "," & _
                        .MonthNo.ToString() & "," & _
                        .Every.ToString() & "," & _
                        DBDate(.EndDate)

                        ' The new recurrence ID is stored on the object so that HandleCall's reply
                        ' carries it.
                        .RecurrenceID = mclsAgency.DatabaseProxy.ExecuteScalar(sDBCmd)

                    End If

                End If


            End With

        Catch ex As Exception
            Throw New Exception("Unable to update appointment in the database." & vbCrLf & ex.Message)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Sends the appointment ID followed by the calling employee's ID. The method returns True or
    ''' throws, and HandleCall turns the True into -1.
    ''' </summary>
    Public Function DeclineMeeting(ByVal lAppointmentID As Integer) As Boolean
        Try
            mclsAgency.DatabaseProxy.ExecuteNonQuery("exec sCAL_DeclineMeeting " & lAppointmentID.ToString() & "," & _
                                                     miEmployeeID.ToString())
        Catch ex As Exception
            Throw New Exception("Unable to decline the Meeting." & vbCrLf & ex.Message)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds one fetch command from eLoadType and then fills the attendee and notified-list
    ''' columns of every row. The optional bounds default to a Date literal that has only a time, so
    ''' an omitted bound means noon on the minimum Date. Only calLoadEmployee uses the bounds.
    ''' </summary>
    Private Function GetAppointments(ByVal lObjectID As Long, ByVal eLoadType As enumCalendarLoadType, _
            Optional ByVal dtStart As Date = #12:00:00 PM#, Optional ByVal dtEnd As Date = #12:00:00 PM#) As ADODB.Recordset

        Dim sDBCmd As String
        Dim rsData As ADODB.Recordset = Nothing

        sDBCmd = ""

        Try
            Select Case eLoadType
                Case enumCalendarLoadType.calLoadEmployee
                    ' The bounds are sent as given in the "s" format, with no UTC conversion,
                    ' while the add and update commands store StartDate converted to UTC. The
                    ' employee ID is passed as a quoted string.
                    sDBCmd = "exec sCAL_FetchAppointments '" & dtStart.ToString("s", System.Globalization.CultureInfo.InvariantCulture) & "', '" & dtEnd.ToString("s", System.Globalization.CultureInfo.InvariantCulture) & "', '" & lObjectID.ToString() & "'"
                Case enumCalendarLoadType.calLoadClient
                    sDBCmd = "exec sCAL_FetchAppointmentsByClient " & lObjectID.ToString()
                Case enumCalendarLoadType.calLoadNote
                    sDBCmd = "exec sCAL_FetchAppointmentsByNote " & lObjectID.ToString()
                Case enumCalendarLoadType.calLoadIndividual
                    sDBCmd = "exec sCAL_FetchAppointment " & lObjectID.ToString()
            End Select

            rsData = mclsAgency.DatabaseProxy.OpenADORecordset(sDBCmd, True)
            ' GetEmployeeList writes into the recordset's AttendeesList, NotifiedOthersList,
            ' NotifiedOthersInd and NoteID columns. The fetch procedures must therefore return
            ' those columns along with MeetingInd and AppointmentID.
            GetEmployeeList(rsData)

            Return MelviVan.CDatabase.GetUpdatableRecordSet(rsData, False)

        Catch ex As Exception
            Throw New Exception("Unable to fetch appointment(s): '" & sDBCmd & "'" & vbCrLf & "Reason: " & ex.Message)
        Finally
            ' This only drops the local reference. It runs after the return value has been
            ' produced, so the recordset handed back is not affected.
            If Not (rsData Is Nothing) Then rsData = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recurring appointments of the calling employee, with their employee lists filled in the same
    ''' way as GetAppointments.
    ''' </summary>
    Private Function GetReccuring() As ADODB.Recordset
        Dim rsData As ADODB.Recordset = Nothing

        Try
            rsData = mclsAgency.DatabaseProxy.OpenADORecordset("EXEC sCAL_FetchReccuring '" & miEmployeeID.ToString() & "'", True)
            GetEmployeeList(rsData)

            Return MelviVan.CDatabase.GetUpdatableRecordSet(rsData, False)

        Catch ex As Exception
            Throw New Exception("Unable to fetch recurring appointment(s):" & vbCrLf & "Reason: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reminders for the calling employee. The ID is passed as a quoted string, and the rows get
    ''' the same employee-list filling as the other fetches.
    ''' </summary>
    Private Function GetReminders() As ADODB.Recordset
        Dim rsData As ADODB.Recordset = Nothing

        Try
            rsData = mclsAgency.DatabaseProxy.OpenADORecordset("EXEC sCAL_FetchReminders '" & miEmployeeID.ToString() & "'", True)
            GetEmployeeList(rsData)

            Return MelviVan.CDatabase.GetUpdatableRecordSet(rsData, False)

        Catch ex As Exception
            Throw New Exception("Unable to fetch Reminders for the current day for the current employee:" & vbCrLf & "Reason: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole reader and joins the sFieldName values with commas. For example, rows 5, 7
    ''' and 9 give ",5,7,9", which becomes "5,7,9". With no rows the result is "".
    ''' </summary>
    Private Function BuildEmployeesList(ByVal drEmployees As System.Data.IDataReader, ByVal sFieldName As String, _
                                        ByRef iRefID As Integer, ByVal sRefFieldName As String) As String
        Dim sEmployeesList As String = ""
        While drEmployees.Read()
            sEmployeesList = sEmployeesList & "," & CStr(drEmployees(sFieldName))
            ' iRefID ends up holding the value from the last row read. When there are no rows, it
            ' keeps whatever value the caller passed in.
            iRefID = CInt(drEmployees(sRefFieldName))

        End While
        ' Mid starting at position 2 drops the leading comma added before the first entry.
        If sEmployeesList.Length > 0 Then sEmployeesList = Mid(sEmployeesList, 2)
        Return sEmployeesList
    End Function

    ''' <summary>
    ''' Walks every appointment row. Rows with MeetingInd set get their attendee IDs written into
    ''' AttendeesList. Rows with NotifiedOthersInd set get the notified IDs written into
    ''' NotifiedOthersList, plus the linked NoteID. The recordset is changed in place and is left at
    ''' EOF. Any failure is rethrown with a "Unable to load Notified/Attending Employees" message.
    ''' </summary>
    Private Function GetEmployeeList(ByRef rsAppointments As ADODB.Recordset) As Boolean
        Dim drEmployees As SqlDataReader
        Dim drRegardingEmployees As SqlDataReader
        Dim iNoteID As Integer

        Try
            With rsAppointments
                ' BOF or EOF means the recordset is empty, so nothing is done. Otherwise MoveFirst
                ' makes sure every row is processed, whatever the cursor position was.
                If Not (.BOF Or .EOF) Then
                    .MoveFirst()

                    Do While Not (.EOF)

                        If .Fields("MeetingInd").Value = True Then

                            drEmployees = GetEmployees(CInt(.Fields(FLD_NAME_APPOINTMENTID).Value), True)
                            Try
                                .Fields("AttendeesList").Value = BuildEmployeesList(drEmployees, "EmployeeID", iNoteID, FLD_NAME_APPOINTMENTID)
                            Finally
                                ' Each reader is disposed in Finally, so an exception while
                                ' building one row's list does not leave the reader open.
                                If Not (drEmployees Is Nothing) Then drEmployees.Dispose()
                            End Try

                        End If

                        If (.Fields("NotifiedOthersInd").Value = True) Then

                            drRegardingEmployees = GetEmployees(CInt(.Fields(FLD_NAME_APPOINTMENTID).Value), False)
                            Try
                                .Fields("NotifiedOthersList").Value = BuildEmployeesList(drRegardingEmployees, FLD_NAME_ASSIGNED_EMPLOYEEID, iNoteID, FLD_NAME_NOTEID)
                            Finally
                                If Not (drRegardingEmployees Is Nothing) Then drRegardingEmployees.Dispose()
                            End Try

                            ' An empty notified list clears the flag and sets NoteID to 0.
                            ' Otherwise NoteID takes the last notify row's NoteID. For example,
                            ' rows (5, note 12) and (7, note 12) give "5,7" and NoteID 12.
                            If Len(.Fields("NotifiedOthersList").Value) <= 0 Then
                                .Fields("NotifiedOthersInd").Value = 0
                                iNoteID = 0
                            End If
                            .Fields(FLD_NAME_NOTEID).Value = iNoteID
                        End If

                        .MoveNext()

                    Loop
                End If
            End With
        Catch ex As Exception
            Throw New Exception("Unable to load Notified/Attending Employees:" & vbCrLf & "Reason: " & ex.Message)
        End Try
        Return True
    End Function
    'Return sql dataReader with a list of employees attending or notified of an appointment. 
    ' iAppointmentID - ID of the appointment
    'bAttendee - True returns a list of attendee employees
    '            False returns a list of employees notified of the Appointment.
    Private Function GetEmployees(ByVal iAppointmentID As Integer, ByVal bAttendee As Boolean) As SqlDataReader
        ' The appointment ID is passed as a named parameter rather than joined into the command
        ' text. The caller owns the returned reader and must dispose it, as GetEmployeeList does.
        Dim sSQLCommand As String = ""
        Dim sParms() As String = New String(0) {}
        Dim oParmValues() As Object = New Object(0) {}
        Dim drEmployees As SqlDataReader = Nothing
        Try
            sParms(0) = "@AppointmentID" : oParmValues(0) = iAppointmentID
            If bAttendee Then
                sSQLCommand = "EXEC sCAL_FetchAttendees "
            Else
                sSQLCommand = "EXEC sCAL_FetchNotifyOthers "
            End If
            sSQLCommand = sSQLCommand & "@AppointmentID"
            drEmployees = mclsAgency.DatabaseProxy.ExecuteReader(sSQLCommand, sParms, oParmValues)
        Catch ex As Exception
            Throw New Exception("Unable to Get Employees" & vbCrLf & ex.Message)
        End Try
        Return drEmployees
    End Function
    'AddEmployees ads a list of notifiedOthers or Attendees to be notified of an appointment in the DB
    'iAppointmentID - the ID of the appointment
    'sEmployeesList - a string of comma separated employees IDs
    'iNoteID - if >0 - the list is for Notified Others, =0 - Employees attending the meeting.
    Private Function AddEmployees(ByVal iAppointmentID As Integer, ByVal sEmployeesList As String, Optional ByVal iNoteID As Integer = 0) As Boolean
        Dim aEmployees() As String
        Dim sEmployee As String

        ' Splits the list on commas, so "5,7" becomes two entries. An empty entry, as in "5,,7",
        ' makes CInt throw below. The loop then stops, and the entries before it have already been
        ' added.
        aEmployees = sEmployeesList.Split(",")
        Try
            ' iNoteID 0 selects attendee rows. Any other value adds notify rows that all link to
            ' that note. For example, "5,7" with note 12 makes two AddNotifyOther calls.
            If iNoteID = 0 Then
                For Each sEmployee In aEmployees
                    AddAttendee(iAppointmentID, CInt(sEmployee))
                Next
            Else
                For Each sEmployee In aEmployees
                    AddNotifyOther(iAppointmentID, CInt(sEmployee), iNoteID)
                Next
            End If
        Catch ex As Exception
            ' The Boolean results of AddAttendee and AddNotifyOther are not checked, so this
            ' method returns True whenever no exception occurs.
            Throw New Exception("Unable to add Employees notified of this Appointment " & vbCrLf & ex.Message)
        End Try
        Return True
    End Function
    'AddEmployee ads a notifiedOther or Attendee to be notified of an appointment in the DB
    'iAppointmentID - the ID of the appointment
    'iEmployeeID - employee ID
    'bAttendee -  True = Attendee to be notified of an Appointment
    '          -  False - Notified Other to be notified of an Appointment
    Private Function AddEmployee(ByVal iAppointmentID As Integer, ByVal iEmployeeID As Integer, ByVal bAttendee As Boolean) As Boolean

        Dim sSQLCommand As String = ""
        Dim sParms() As String = New String(1) {}
        Dim oParmValues() As Object = New Object(1) {}
        Try
            sParms(0) = "@AppointmentID" : oParmValues(0) = iAppointmentID
            sParms(1) = "@EmployeeID" : oParmValues(1) = iEmployeeID
            If bAttendee Then
                sSQLCommand = "EXEC sCAL_AddAttendee "
            Else
                sSQLCommand = "EXEC sCAL_AddNotifyOther "
            End If
            sSQLCommand = sSQLCommand & "@AppointmentID, @EmployeeID"
            If (mclsAgency.DatabaseProxy.ExecuteScalar(sSQLCommand, sParms, oParmValues) > 0) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex

        End Try
    End Function

    'DeleteEmployees deletes a list of notifiedOthers or Attendees from
    'the Attendees or NotifiedOthers (corresponding to the value in 'bAttendee' )
    'table for a given appointment (and the corresponding record in sNote if a NotifiedOthers)
    'Parameters: lAppointmentID - ID of the appointment
    '   bAttendee=TRUE for deleting Attendees
    '   bAttendee=FALSE for deleting NotifiedOthers
    Private Function DeleteEmployees_old(ByVal lAppointmentID As Long, ByVal bAttendee As Boolean) As Boolean
        Using drEmployees As SqlDataReader = GetEmployees(CInt(lAppointmentID), bAttendee)
            With drEmployees
                While .Read()
                    If (bAttendee) Then
                        'we delete DeleteAttendee because the employee is an Attendee
                        DeleteAttendee(CInt(.Item("AttendeeID")))
                    Else
                        'we delete DeleteNotifyOther because the employee is NotifyOther
                        DeleteNotifyOther(CInt(.Item("NotifyOtherID")), CInt(.Item(FLD_NAME_NOTEID)))
                    End If
                End While
            End With
        End Using
            Return True
    End Function
    'DeleteNotifyOther deletes a notifiedOther from the employee to be notifed table for
    'an  appointment (and the corresponding record in sNote)
    'Parameters: iNotifyOtherID - ID of the employee
    '            iNoteID - ID of the note
    Private Function DeleteNotifyOther(ByVal iNotifyOtherID As Integer, ByVal iNoteID As Integer) As Boolean
        Dim sSQLCommand As String
        Dim sParms() As String = New String(1) {}
        Dim oParmValues() As Object = New Object(1) {}

        Try
            sParms(0) = "@NotifyOtherID" : oParmValues(0) = iNotifyOtherID
            sParms(1) = "@NoteID" : oParmValues(1) = iNoteID
            sSQLCommand = "EXEC sCAL_DeleteNotifyOther @NotifyOtherID, @NoteID"
            mclsAgency.DatabaseProxy.ExecuteNonQuery(sSQLCommand, sParms, oParmValues)

        Catch ex As Exception
            Throw New Exception("Unable to insert NotifiedOther" & vbCrLf & ex.Message)
        End Try
        Return True
    End Function
    'DeleteAttendee deletes an employee from the list of attendees
    'Parameters: iAttendeeID id of the employee
    Private Function DeleteAttendee(ByVal iAttendeeID As Integer) As Boolean

        Dim sSQLCommand As String
        Dim sParms() As String = New String(0) {}
        Dim oParmValues() As Object = New Object(0) {}
        Try
            sParms(0) = "@AttendeeID" : oParmValues(0) = iAttendeeID
            sSQLCommand = "EXEC sCAL_DeleteAttendee @AttendeeID"
            mclsAgency.DatabaseProxy.ExecuteNonQuery(sSQLCommand, sParms, oParmValues)
        Catch ex As Exception
            Throw New Exception("Unable to Delete Attendee " & vbCrLf & ex.Message)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sends the attendee ID and both bounds, all as quoted text in the "s" format. Unlike
    ''' GetAppointments, it returns the recordset directly, without filling employee lists.
    ''' </summary>
    Private Function GetSchedules(ByVal lAttendeeID As Long, Optional ByVal dtStart As Date = #12:00:00 PM#, Optional ByVal dtEnd As Date = #12:00:00 PM#) As ADODB.Recordset

        Dim sDBCmd As String = ""

        Try

            sDBCmd = "exec sCAL_GetSchedule '" & lAttendeeID.ToString() & "', '" & dtStart.ToString("s", System.Globalization.CultureInfo.InvariantCulture) & "', '" & dtEnd.ToString("s", System.Globalization.CultureInfo.InvariantCulture) & "'"
            Return mclsAgency.DatabaseProxy.OpenADORecordset(sDBCmd, True)

        Catch ex As Exception
            Throw New Exception("Unable to fetch Schedules: '" & sDBCmd & "'" & vbCrLf & "Reason: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Adds one attendee row with named parameters. Returns True when the procedure's scalar result
    ''' is greater than 0, otherwise False.
    ''' </summary>
    Private Function AddAttendee(ByVal iAppointmentID As Integer, ByVal iEmployeeID As Integer) As Boolean
        Dim sSQLCommand As String = "EXEC sCAL_AddAttendee @AppointmentID, @EmployeeID"
        Dim sParms() As String = New String(1) {}
        Dim oParmValues() As Object = New Object(1) {}

        Try
            sParms(0) = "@AppointmentID" : oParmValues(0) = iAppointmentID
            sParms(1) = "@EmployeeID" : oParmValues(1) = iEmployeeID
            If (mclsAgency.DatabaseProxy.ExecuteScalar(sSQLCommand, sParms, oParmValues) > 0) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex

        End Try

    End Function

    ''' <summary>
    ''' Adds one notify row that links employee, appointment and note. Returns True when the scalar
    ''' result is greater than 0.
    ''' </summary>
    Private Function AddNotifyOther(ByVal iAppointmentID As Integer, ByVal iEmployeeID As Integer, ByVal iNoteID As Integer) As Boolean
        Dim sSQLCommand As String = "EXEC sCAL_AddNotifyOther @AppointmentID, @EmployeeID, @NoteID"
        Dim sParms() As String = New String(2) {}
        Dim oParmValues() As Object = New Object(2) {}

        Try
            sParms(0) = "@AppointmentID" : oParmValues(0) = iAppointmentID
            sParms(1) = "@EmployeeID" : oParmValues(1) = iEmployeeID
            sParms(2) = "@NoteID" : oParmValues(2) = iNoteID
            If (mclsAgency.DatabaseProxy.ExecuteScalar(sSQLCommand, sParms, oParmValues) > 0) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex

        End Try

    End Function

    Private Function AddNote(ByVal iEmployeeID As Integer, ByVal sTitle As String) As Integer

        Dim sSQLCommand As String = "EXEC sCAL_AddNote @EmployeeID, @Subtitle"
        Dim sParms() As String = New String(1) {}
        Dim oParmValues() As Object = New Object(1) {}

        Try
            sParms(0) = "@EmployeeID" : oParmValues(0) = iEmployeeID
            sParms(1) = "@Subtitle" : oParmValues(1) = sTitle
            Return mclsAgency.DatabaseProxy.ExecuteScalar(sSQLCommand, sParms, oParmValues)
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    Private Function DeleteNote(ByVal iNoteID As Integer) As Boolean

        Dim sSQLCommand As String = "EXEC sCAL_DeleteNote @EmployeeID"
        Dim sParms() As String = New String(0) {}
        Dim oParmValues() As Object = New Object(0) {}

        Try
            sParms(0) = "@EmployeeID" : oParmValues(0) = iNoteID
            mclsAgency.DatabaseProxy.ExecuteScalar(sSQLCommand, sParms, oParmValues)
        Catch ex As Exception
            Throw ex
        End Try
        Return True
    End Function
    'DeleteEmployees deletes a list of notifiedOthers or Attendees to
    'the Attendees or NotifiedOthers (corresponding to the value in 'bAttendee' )
    'table for a given appointment (and the corresponding record in sNote if notifiedOthers)
    'Parameters: lAppointmentID - ID of the appointment
    '   bAttendee=TRUE for deleting Attendees
    '   bAttendee=FALSE for deleting NotifiedOthers
    Private Function DeleteEmployees(ByVal lAppointmentID As Long, ByVal bAttendee As Boolean) As Boolean

        ' Removes every attendee row, or every notify row, of the appointment in a single call.
        ' UpdateAppointment relies on this before it re-adds the current list. Returns True or
        ' throws.
        Dim sSQLCommand As String = ""
        Dim sParms() As String = New String(0) {}
        Dim oParmValues() As Object = New Object(0) {}

        Try
            sParms(0) = "@AppointmentID" : oParmValues(0) = lAppointmentID
            If bAttendee Then
                sSQLCommand = "EXEC sCAL_DeleteAttendees "
            Else
                sSQLCommand = "EXEC sCAL_DeleteNotifyOthers "
            End If
            sSQLCommand = sSQLCommand & "@AppointmentID"
            mclsAgency.DatabaseProxy.ExecuteNonQuery(sSQLCommand, sParms, oParmValues)

        Catch ex As Exception
            Throw New Exception("Unable to insert NotifiedOther" & vbCrLf & ex.Message)
        End Try
        Return True
    End Function

End Class
