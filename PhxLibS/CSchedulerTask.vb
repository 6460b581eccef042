''' <summary>
''' Holds one scheduled process read from a data row and decides whether it should start within a
''' given time window. Load must run first: it copies the row into fields, reads the recurrence
''' columns only when a recurrence exists, and expands DayFlags into a per-weekday table. IsDue
''' checks the window from the last recorded run up to now, and IsDueInInterval hands the window to
''' one routine per pattern code. Each routine clips the window to the task's start and end dates,
''' walks candidate days or months, attaches the task's time of day with AddTimeToDate, and returns
''' True at the first occurrence strictly after the window start and no later than its end.
''' CalcIntervalDay turns rules such as "second weekday" or "last Thursday" into a date in a given
''' month.
''' </summary>
Public Class CSchedulerTask
    ''' <summary>
    ''' Column names Load reads from the reader's current row; LastRunTime is read by its literal
    ''' name instead of through a constant.
    ''' </summary>
    Private Const CST_FIELD_ProcessName As String = "ProcessName"
    Private Const CST_FIELD_ClassName As String = "ClassName"
    Private Const CST_FIELD_StartTime As String = "StartTime"
    Private Const CST_FIELD_RecurrenceID As String = "SCHRecurrenceID"
    Private Const CST_FIELD_ProcessID As String = "SCHProcessesID"
    Private Const CST_FIELD_ScheduleID As String = "SCHSchedulesID"
    Private Const CST_FIELD_EmployeeID As String = "EmployeeID"
    Private Const CST_FIELD_PatternCode As String = "PatternCde"
    Private Const CST_FIELD_DayFlags As String = "DayFlags"
    Private Const CST_FIELD_IterationCode As String = "IterationCde"
    Private Const CST_FIELD_IntervalCode As String = "IntervalCde"
    Private Const CST_FIELD_DayNo As String = "DayNo"
    Private Const CST_FIELD_MonthNo As String = "MonthNo"
    Private Const CST_FIELD_Every As String = "Every"
    Private Const CST_FIELD_StartDate As String = "StartDt"
    Private Const CST_FIELD_EndDate As String = "EndDt"
    Private Const CST_FIELD_InitParameters As String = "InitParameters"
    ''' <summary>
    ''' Base date for time-of-day values: AddTimeToDate subtracts it from StartTime to get the time
    ''' offset. The repeat routines treat an EndDt equal to it as open-ended and replace it with
    ''' Date.MaxValue.
    ''' </summary>
    Private Const CST_NULL_DATE As Date = #1/1/1900#

    Private miAgencyId As Integer
    Private msProcessName As String
    Private msClassName As String
    Private mlRecurrenceID As Integer
    Private mlProcessID As Integer
    Private mlScheduleID As Integer
    Private mlEmployeeID As Integer
    Private mdtStartTime As Date
    Private mdtStartDate As Date
    Private mdtEndDate As Date
    Private mePatternCode As enumCalPatternCode
    Private meDayFlags As enumCalDayFlags
    Private meIterationCode As enumCalIterationCode
    Private meIntervalCode As enumCalIntervalCode
    ''' <summary>
    ''' Day of month for monthly and yearly patterns; 0 means the day is worked out by
    ''' CalcIntervalDay from the iteration and interval codes.
    ''' </summary>
    Private mbytDayNo As Byte
    ''' <summary>
    ''' Month compared against each candidate month by the yearly pattern only.
    ''' </summary>
    Private mbytMonthNo As Byte
    ''' <summary>
    ''' Repeat step in days, weeks or months. For the daily pattern, 0 switches to weekday-flag
    ''' mode. The weekly and monthly patterns use it as a Mod divisor, so it must be non-zero there.
    ''' </summary>
    Private miEvery As Integer
    ''' <summary>
    ''' Sized 0 to 7 so the 1 to 7 result of Weekday can index it directly. CalculateDayBits
    ''' fills slots 1 to 7.
    ''' </summary>
    Private mbaDayBit() As Boolean = New Boolean(7) {}
    Private msDayFound As String = ""
    Private mbAllDay As Boolean = False
    Private mbReoccuring As Boolean = True
    Private mlDuration As Integer = 1
    Private msInitParameters As String
    ''' <summary>
    ''' Date.MinValue when the task has no recorded run, so IsDue then checks every occurrence from
    ''' the earliest date up to now.
    ''' </summary>
    Private mdtLastRunTime As Date

    ''' <summary>
    ''' Copies the reader's current row into the fields, so the caller must already have called
    ''' Read. The agency ID is kept so the manager can route the run record back; the manager uses 0
    ''' for the system database.
    ''' </summary>
    Friend Sub Load(ByVal drReader As IDataReader, ByVal iAgencyId As Integer)
        Dim lIndex As Integer

        miAgencyId = iAgencyId

        With drReader
            msProcessName = .GetString(.GetOrdinal(CST_FIELD_ProcessName))
            msClassName = .GetString(.GetOrdinal(CST_FIELD_ClassName))

            ' A null recurrence ID marks a one-off task. The recurrence columns are skipped and
            ' the pattern becomes calNoRepeat, so the other recurrence fields keep their defaults.
            lIndex = .GetOrdinal(CST_FIELD_RecurrenceID)
            If .IsDbNull(lIndex) = False Then
                mlRecurrenceID = .GetInt32(lIndex)
                mePatternCode = .GetByte(.GetOrdinal(CST_FIELD_PatternCode))
                meDayFlags = .GetByte(.GetOrdinal(CST_FIELD_DayFlags))
                miEvery = .GetByte(.GetOrdinal(CST_FIELD_Every))
                ' Must follow the DayFlags read, because it expands meDayFlags into mbaDayBit.
                CalculateDayBits()
                meIterationCode = .GetByte(.GetOrdinal(CST_FIELD_IterationCode))
                meIntervalCode = .GetByte(.GetOrdinal(CST_FIELD_IntervalCode))
                mbytDayNo = .GetByte(.GetOrdinal(CST_FIELD_DayNo))
                mbytMonthNo = .GetByte(.GetOrdinal(CST_FIELD_MonthNo))
            Else
                'no repeat
                mePatternCode = enumCalPatternCode.calNoRepeat
            End If

            ' A null start or end date falls back to today. The repeat routines treat only an
            ' EndDt of 1/1/1900 as open-ended, so a null EndDt ends a repeating schedule today.
            lIndex = .GetOrdinal(CST_FIELD_StartDate)
            If .IsDbNull(lIndex) = False Then
                mdtStartDate = .GetDateTime(lIndex)
            Else
                mdtStartDate = Date.Today
            End If

            lIndex = .GetOrdinal(CST_FIELD_EndDate)
            If .IsDbNull(lIndex) = False Then
                mdtEndDate = .GetDateTime(lIndex)
            Else
                mdtEndDate = Date.Today
            End If


            mlProcessID = .GetInt32(.GetOrdinal(CST_FIELD_ProcessID))
            mlScheduleID = .GetInt32(.GetOrdinal(CST_FIELD_ScheduleID))
            ' Read as a 16-bit value, so the column must hold a 16-bit integer; the result is
            ' widened into an Integer field.
            mlEmployeeID = .GetInt16(.GetOrdinal(CST_FIELD_EmployeeID))
            mdtStartTime = .GetDateTime(.GetOrdinal(CST_FIELD_StartTime))
            msInitParameters = .GetString(.GetOrdinal(CST_FIELD_InitParameters))


            ' A null LastRunTime maps to Date.MinValue, which makes IsDue's window start at the
            ' earliest possible date.
            lIndex = .GetOrdinal("LastRunTime")
            If .IsDbNull(lIndex) = False Then
                mdtLastRunTime = .GetDateTime(lIndex)
            Else
                mdtLastRunTime = Date.MinValue
            End If
        End With
    End Sub

    ''' <summary>
    ''' 0 for tasks read from the system database; otherwise the agency ID passed to Load.
    ''' </summary>
    Public ReadOnly Property AgencyID() As Integer
        Get
            AgencyID = miAgencyId
        End Get
    End Property

    Public ReadOnly Property ProcessID() As Integer
        Get
            ProcessID = mlProcessID
        End Get
    End Property

    Public ReadOnly Property ProcessName() As String
        Get
            ProcessName = msProcessName
        End Get
    End Property

    Public ReadOnly Property ClassName() As String
        Get
            ClassName = msClassName
        End Get
    End Property

    Public ReadOnly Property PatternCode() As enumCalPatternCode
        Get
            PatternCode = mePatternCode
        End Get
    End Property

    Public ReadOnly Property IterationCode() As enumCalIterationCode
        Get
            IterationCode = meIterationCode
        End Get
    End Property

    Public ReadOnly Property IntervalCode() As enumCalIntervalCode
        Get
            IntervalCode = meIntervalCode
        End Get
    End Property

    Public ReadOnly Property DayNo() As Byte
        Get
            DayNo = mbytDayNo
        End Get
    End Property

    Public ReadOnly Property MonthNo() As Byte
        Get
            MonthNo = mbytMonthNo
        End Get
    End Property

    Public ReadOnly Property StartDate() As Date
        Get
            Return mdtStartDate
        End Get
    End Property

    Public ReadOnly Property StartTime() As Date
        Get
            Return mdtStartTime
        End Get
    End Property

    Public ReadOnly Property EndDate() As Date
        Get
            Return mdtEndDate
        End Get
    End Property


    Public ReadOnly Property InitParameters() As String
        Get
            InitParameters = msInitParameters
        End Get
    End Property

    ''' <summary>
    ''' The window excludes the last run time and includes now. An occurrence already at or before
    ''' the recorded run is therefore not reported again, while any occurrence since then makes the
    ''' task due.
    ''' </summary>
    Public Function IsDue() As Boolean
        Dim dtNow As Date
        Dim dtDate As Date

        dtNow = Date.Now
        dtDate = mdtLastRunTime

        IsDue = IsDueInInterval(dtDate, dtNow)
    End Function

    ''' <summary>
    ''' A pattern code that matches none of the five cases falls out of the Select and returns
    ''' False, the Boolean default.
    ''' </summary>
    Public Function IsDueInInterval(ByVal dtIntervalStart As Date, ByVal dtIntervalEnd As Date) As Boolean
        'we are checking to see whether the task is due to commence during the interval specified by the start and end times
        'passed in to the function

        Select Case mePatternCode
            Case enumCalPatternCode.calNoRepeat
                Return IsDueInIntervalNoRepeat(dtIntervalStart, dtIntervalEnd)
            Case enumCalPatternCode.calRepeatDaily
                Return IsDueInIntervalRepeatDaily(dtIntervalStart, dtIntervalEnd)
            Case enumCalPatternCode.calRepeatWeekly
                Return IsDueInIntervalRepeatWeekly(dtIntervalStart, dtIntervalEnd)
            Case enumCalPatternCode.calRepeatMonthly
                Return IsDueInIntervalRepeatMonthly(dtIntervalStart, dtIntervalEnd)
            Case enumCalPatternCode.calRepeatYearly
                Return IsDueInIntervalRepeatYearly(dtIntervalStart, dtIntervalEnd)
        End Select
    End Function

    ''' <summary>
    ''' Due when StartDt plus StartTime lies in the half-open window. Example: StartDt 3 May,
    ''' StartTime 09:00, window 08:55 to 09:05 gives True; the next window, 09:05 to 09:15, gives
    ''' False, so the task fires once.
    ''' </summary>
    Private Function IsDueInIntervalNoRepeat(ByVal dtIntervalStart As Date, ByVal dtIntervalEnd As Date) As Boolean
        Dim dtDateTime As Date

        dtDateTime = AddTimeToDate(mdtStartDate, mdtStartTime)

        If dtDateTime > dtIntervalStart AndAlso dtDateTime <= dtIntervalEnd Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function IsDueInIntervalRepeatDaily(ByVal dtIntervalStart As Date, ByVal dtIntervalEnd As Date) As Boolean
        Dim dtIterateDate As Date
        Dim dtEndDate As Date
        Dim dtBeginDate As Date
        Dim l As Integer
        Dim iDayIndex As Integer
        Dim tpsDifference As TimeSpan
        Dim tpsFromFirst As TimeSpan

        'An interval may only span a maximum of one day, therefore we will preserve processing cycles for other tasks
        'by saying that this is not a match
        'MonthVIEW Dates start at midnight
        If dtIntervalEnd.Date.Equals(dtIntervalStart.Date) Then Return False

        ' Moves the window start to the task's time on the window's first day. That day's
        ' occurrence equals the new start and fails the strict > test, which is why the scan below
        ' begins on the next day. Example: last run 3 May 10:00, now 4 May 09:30, task time 09:00
        ' gives a start of 3 May 09:00; 4 May 09:00 falls inside, so the result is True.
        dtIntervalStart = AddTimeToDate(dtIntervalStart.Date, mdtStartTime)

        If mdtEndDate = CST_NULL_DATE Then
            dtEndDate = Date.MaxValue
        Else
            dtEndDate = mdtEndDate
        End If

        ' Quick reject when the schedule ended before the window's first day or begins after its
        ' last day.
        If dtEndDate < dtIntervalStart.Date Or mdtStartDate > dtIntervalEnd.Date Then Return False

        ' The scan starts on the day after the window's first day, or on StartDt if that is later.
        If dtIntervalStart > mdtStartDate Then
            dtBeginDate = dtIntervalStart.Date.AddDays(1)
        Else
            dtBeginDate = mdtStartDate
        End If

        ' The scan stops at whichever comes first, the window's last day or the schedule's end
        ' date.
        If dtIntervalEnd < dtEndDate Then
            dtEndDate = dtIntervalEnd.Date
        End If

        ' The loop below runs from 0 to Days inclusive; when the end is before the begin, Days is
        ' negative and no day is tested.
        tpsDifference = dtEndDate - dtBeginDate

        ' Weekday-flag mode: each day whose mbaDayBit slot is set is a candidate.
        If miEvery = 0 Then
            'daily but not every n days

            For l = 0 To tpsDifference.Days
                dtIterateDate = dtBeginDate.AddDays(l)
                dtIterateDate = AddTimeToDate(dtIterateDate, mdtStartTime)
                ' Sunday-first numbering gives 1 to 7, which is used straight as the mbaDayBit
                ' index.
                iDayIndex = Weekday(dtIterateDate, FirstDayOfWeek.Sunday)

                'is day in day flag?
                If mbaDayBit(iDayIndex) = True Then
                    'time fall within interval?
                    If dtIterateDate > dtIntervalStart AndAlso dtIterateDate <= dtIntervalEnd Then
                        Return True
                    End If
                End If
            Next l
        Else
            For l = 0 To tpsDifference.Days
                dtIterateDate = dtBeginDate.AddDays(l)
                ' Every-n-days mode counts whole days from StartDt. Example: StartDt 1 May with
                ' every 3 accepts 1, 4 and 7 May; on 4 May the count is 3, and 3 Mod 3 = 0.
                tpsFromFirst = dtIterateDate - mdtStartDate

                If tpsFromFirst.Days Mod miEvery = 0 Then
                    dtIterateDate = AddTimeToDate(dtIterateDate, mdtStartTime)

                    'time fall within interval?
                    If dtIterateDate > dtIntervalStart AndAlso dtIterateDate <= dtIntervalEnd Then
                        Return True
                    End If
                End If
            Next l
        End If

        Return False
    End Function

    ''' <summary>
    ''' Tests each day of the clipped window whose weekday flag is set, then keeps it only if the
    ''' whole weeks since StartDt are a multiple of miEvery. Weeks are counted from StartDt, not
    ''' from calendar week boundaries.
    ''' </summary>
    Private Function IsDueInIntervalRepeatWeekly(ByVal dtIntervalStart As Date, ByVal dtIntervalEnd As Date) As Boolean
        Dim dtIterateDate As Date
        Dim dtEndDate As Date
        Dim dtBeginDate As Date
        Dim l As Integer
        Dim iDayIndex As Integer
        Dim tpsDifference As TimeSpan
        Dim lWeek As Long
        Dim tpsSpan As TimeSpan

        If mdtEndDate = CST_NULL_DATE Then
            dtEndDate = Date.MaxValue
        Else
            dtEndDate = mdtEndDate
        End If

        If dtEndDate < dtIntervalStart.Date Or mdtStartDate > dtIntervalEnd.Date Then Return False

        ' Unlike the daily routine, the scan begins on the window's first day. The original window
        ' start time is kept here, and the strict > test already excludes an occurrence at or
        ' before it.
        If dtIntervalStart > mdtStartDate Then
            dtBeginDate = dtIntervalStart.Date
        Else
            dtBeginDate = mdtStartDate
        End If

        If dtIntervalEnd < dtEndDate Then
            dtEndDate = dtIntervalEnd.Date
        End If

        tpsDifference = dtEndDate - dtBeginDate

        'iterate through interval concerned
        For l = 0 To tpsDifference.Days
            dtIterateDate = dtBeginDate.AddDays(l)
            'adjust for whatever time of day for this task. Set.
            dtIterateDate = AddTimeToDate(dtIterateDate, mdtStartTime)
            'get day index for day concerned
            iDayIndex = Weekday(dtIterateDate, FirstDayOfWeek.Sunday)

            If mbaDayBit(iDayIndex) = True Then
                If dtIterateDate > dtIntervalStart AndAlso dtIterateDate <= dtIntervalEnd Then
                    tpsSpan = dtIterateDate - mdtStartDate
                    ' Example: StartDt Wed 1 May, every 2, Monday flag. Mon 6 May 09:00 is 5 days
                    ' on and gives week 0, which is accepted. Mon 13 May gives 12 \ 7 = 1 and is
                    ' rejected. Mon 20 May gives 19 \ 7 = 2 and is accepted.
                    lWeek = tpsSpan.Days \ 7

                    If lWeek Mod miEvery = 0 Then
                        Return True
                    End If
                End If
            End If
        Next l

        Return False
    End Function

    ''' <summary>
    ''' Walks month by month from the first of the month holding the later of the window start and
    ''' StartDt. Only months whose distance from StartDt's month is a multiple of miEvery are
    ''' tested.
    ''' </summary>
    Private Function IsDueInIntervalRepeatMonthly(ByVal dtIntervalStart As Date, ByVal dtIntervalEnd As Date) As Boolean
        Dim dtEndDate As Date
        Dim dtBeginDate As Date
        Dim dtIterateDate As Date
        Dim dtIterateBegin As Date

        If mdtEndDate = CST_NULL_DATE Then
            dtEndDate = Date.MaxValue
        Else
            dtEndDate = mdtEndDate
        End If

        If dtEndDate < dtIntervalStart.Date Or mdtStartDate > dtIntervalEnd.Date Then Return False

        If dtIntervalStart > mdtStartDate Then
            dtIterateBegin = dtIntervalStart.Date
        Else
            dtIterateBegin = mdtStartDate
        End If

        If dtIntervalEnd < dtEndDate Then
            dtEndDate = dtIntervalEnd.Date
        End If

        dtBeginDate = DateSerial(Year(dtIterateBegin), Month(dtIterateBegin), 1)

        Do
            ' Month distance on a year*12 + month scale. Example: StartDt March 2024, every 2: May
            ' 2024 gives (5 + 24288) - (3 + 24288) = 2, and 2 Mod 2 = 0, so May qualifies.
            If (Month(dtBeginDate) + 12 * Year(dtBeginDate) - (Month(mdtStartDate) + 12 * Year(mdtStartDate))) Mod miEvery = 0 Then
                If mbytDayNo = 0 Then
                    'INTERVAL!!
                    dtIterateDate = CalcIntervalDay(Month(dtBeginDate), Year(dtBeginDate))
                Else
                    ' DateSerial rolls an out-of-range day into the next month, so DayNo 31 in
                    ' April gives 1 May.
                    dtIterateDate = DateSerial(Year(dtBeginDate), Month(dtBeginDate), mbytDayNo)
                End If

                dtIterateDate = AddTimeToDate(dtIterateDate, mdtStartTime)

                ' The occurrence must not precede StartDt, must not fall after the clipped end
                ' date, and must lie inside the half-open window.
                If dtIterateDate >= mdtStartDate AndAlso dtIterateDate.Date <= dtEndDate AndAlso dtIterateDate > dtIntervalStart AndAlso dtIterateDate <= dtIntervalEnd Then
                    Return True
                End If
            End If

            ' The Do loop tests at least one month. It ends after the month that contains the
            ' clipped end date, because the first of the following month is later than that date.
            dtBeginDate = DateAdd("m", 1, dtBeginDate)
        Loop While dtBeginDate <= dtEndDate
        Return False
    End Function

    ''' <summary>
    ''' Walks months like the monthly routine, but tests only the month equal to MonthNo, which
    ''' gives one candidate date per year. miEvery is not consulted here.
    ''' </summary>
    Private Function IsDueInIntervalRepeatYearly(ByVal dtIntervalStart As Date, ByVal dtIntervalEnd As Date) As Boolean
        Dim dtIterateDate As Date
        Dim dtEndDate As Date
        Dim dtBeginDate As Date
        Dim dtIterateBegin As Date

        If mdtEndDate = CST_NULL_DATE Then
            dtEndDate = Date.MaxValue
        Else
            dtEndDate = mdtEndDate
        End If

        If dtEndDate < dtIntervalStart.Date Or mdtStartDate > dtIntervalEnd.Date Then Return False

        If dtIntervalStart > mdtStartDate Then
            dtIterateBegin = dtIntervalStart.Date
        Else
            dtIterateBegin = mdtStartDate
        End If

        If dtIntervalEnd < dtEndDate Then
            dtEndDate = dtIntervalEnd.Date
        End If

        dtBeginDate = DateSerial(Year(dtIterateBegin), Month(dtIterateBegin), 1)

        Do
            If Month(dtBeginDate) = mbytMonthNo Then
                If mbytDayNo = 0 Then
                    dtIterateDate = CalcIntervalDay(mbytMonthNo, Year(dtBeginDate))
                Else
                    dtIterateDate = DateSerial(Year(dtBeginDate), mbytMonthNo, mbytDayNo)
                End If

                dtIterateDate = AddTimeToDate(dtIterateDate, mdtStartTime)

                If dtIterateDate >= mdtStartDate AndAlso dtIterateDate.Date <= dtEndDate AndAlso dtIterateDate > dtIntervalStart AndAlso dtIterateDate <= dtIntervalEnd Then
                    Return True
                End If
            End If
            dtBeginDate = DateAdd("m", 1, dtBeginDate)
        Loop While dtBeginDate <= dtEndDate
        Return False
    End Function

    ''' <summary>
    ''' The iteration code picks first to fourth or last, and the interval code picks what is
    ''' counted: a day number, a Monday-to-Friday day, a weekend day, or the single weekday named by
    ''' DayFlags. Codes that match no case leave dtDate at its default value, Date.MinValue.
    ''' </summary>
    Private Function CalcIntervalDay(ByVal lMonth As Long, ByVal lYear As Long) As Date
        Dim dtDate As Date
        Dim dtWork As Date
        Dim lWeekday As Long
        Dim lEndDay As Long

        'calculates date based on interval code (eg. 4th thursday)
        'for a given month
        '*does not take into consideration start / end date

        If lMonth = 0 Then lMonth = 12

        Select Case meIntervalCode
            Case enumCalIntervalCode.calIntervalDayNumber
                'eg 2nd, 16th, 17th

                Select Case meIterationCode
                    Case enumCalIterationCode.calIterationFirst
                        dtDate = DateSerial(lYear, lMonth, 1)
                    Case enumCalIterationCode.calIterationSecond
                        dtDate = DateSerial(lYear, lMonth, 2)
                    Case enumCalIterationCode.calIterationThird
                        dtDate = DateSerial(lYear, lMonth, 3)
                    Case enumCalIterationCode.calIterationFourth
                        dtDate = DateSerial(lYear, lMonth, 4)
                    Case enumCalIterationCode.calIterationLast
                        ' Day 0 of the next month is the last day of this month, so
                        ' DateSerial(2024, 3, 0) gives 29 Feb 2024. For December, month 13 rolls
                        ' over into January of the next year.
                        dtDate = DateSerial(lYear, lMonth + 1, 0)
                End Select

            Case enumCalIntervalCode.calIntervalWeekday
                'eg first weekday

                If meIterationCode = enumCalIterationCode.calIterationLast Then
                    ' Last weekday of the month: a Sunday steps back 2 days and a Saturday back 1.
                    ' Example: 30 June 2024 is a Sunday, so the result is Friday 28 June.
                    dtWork = DateSerial(lYear, lMonth + 1, 0)
                    Select Case Weekday(dtWork, FirstDayOfWeek.Sunday)
                        Case vbSunday
                            dtDate = dtWork.AddDays(-2)
                        Case vbSaturday
                            dtDate = dtWork.AddDays(-1)
                        Case Else
                            dtDate = dtWork
                    End Select
                Else
                    dtWork = DateSerial(lYear, lMonth, 1)
                    'adjust for the first weekday basis
                    lEndDay = Weekday(dtWork, FirstDayOfWeek.Sunday)

                    ' A month starting on a weekend moves to its first Monday, and lEndDay is set
                    ' to 2 to match.
                    Select Case lEndDay
                        Case vbSunday 'day 1 is sunday
                            dtWork = dtWork.AddDays(1)
                            lEndDay = 2
                        Case vbSaturday '7 day 1 is saturday
                            dtWork = dtWork.AddDays(2)
                            lEndDay = 2
                        Case Else 'anyday from monday to friday is first weekday

                    End Select

                    Select Case meIterationCode
                        Case enumCalIterationCode.calIterationFirst
                            dtDate = dtWork
                        Case enumCalIterationCode.calIterationSecond
                            ' CInt(True) is -1, so each offset gains 2 days when the count would
                            ' cross a weekend. Example: first weekday Thursday (5): second is +1
                            ' (Friday), third is 2 + 2 = +4 (Monday), fourth is 3 + 2 = +5
                            ' (Tuesday).
                            dtDate = dtWork.AddDays(1 - 2 * CInt(lEndDay >= 6))
                        Case enumCalIterationCode.calIterationThird
                            dtDate = dtWork.AddDays(2 - 2 * CInt(lEndDay >= 5))
                        Case enumCalIterationCode.calIterationFourth
                            dtDate = dtWork.AddDays(3 - 2 * CInt(lEndDay >= 4))
                    End Select
                End If
                'end weekday
            Case enumCalIntervalCode.calIntervalWeekendDay
                'eg first weekend day
                If meIterationCode = enumCalIterationCode.calIterationLast Then
                    ' The month's last day is kept if it is a Saturday or Sunday. Otherwise the
                    ' code steps back lEndDay - 1 days to the preceding Sunday; for example, a
                    ' Wednesday (4) steps back 3 days.
                    dtWork = DateSerial(lYear, lMonth + 1, 0)
                    lEndDay = Weekday(dtWork, FirstDayOfWeek.Sunday)

                    Select Case Weekday(dtWork, FirstDayOfWeek.Sunday)
                        Case vbSunday, vbSaturday
                            dtDate = dtWork
                        Case Else
                            dtDate = dtWork.AddDays(-1 * (lEndDay - 1))
                    End Select
                Else
                    dtWork = DateSerial(lYear, lMonth, 1)
                    'adjust for the first weekend day basis
                    lEndDay = Weekday(dtWork, FirstDayOfWeek.Sunday)

                    ' A month starting on a weekday moves ahead to its first Saturday. Later
                    ' iterations add whole weeks, so they land on the same weekday as the first
                    ' one.
                    Select Case lEndDay
                        Case vbSaturday, vbSunday

                        Case Else 'anyday from monday to friday is first weekday
                            dtWork = dtWork.AddDays(7 - lEndDay)
                            lEndDay = 7
                    End Select
                    Select Case meIterationCode
                        Case enumCalIterationCode.calIterationFirst
                            dtDate = dtWork
                        Case enumCalIterationCode.calIterationSecond
                            dtDate = dtWork.AddDays(7)
                        Case enumCalIterationCode.calIterationThird
                            dtDate = dtWork.AddDays(14)
                        Case enumCalIterationCode.calIterationFourth
                            dtDate = dtWork.AddDays(21)
                    End Select
                End If
                'end weekend
            Case enumCalIntervalCode.calIntervalDayMask
                'eg first tuesday
                If meIterationCode = enumCalIterationCode.calIterationLast Then
                    dtWork = DateSerial(lYear, lMonth + 1, 0)
                    lEndDay = Weekday(dtWork, FirstDayOfWeek.Sunday)

                    'Let's look for the specified day
                    Select Case meDayFlags
                        Case enumCalDayFlags.calDaySunday : lWeekday = vbSunday
                        Case enumCalDayFlags.calDayMonday : lWeekday = vbMonday
                        Case enumCalDayFlags.calDayTuesday : lWeekday = vbTuesday
                        Case enumCalDayFlags.calDayWednsday : lWeekday = vbWednesday
                        Case enumCalDayFlags.calDayThursday : lWeekday = vbThursday
                        Case enumCalDayFlags.calDayFriday : lWeekday = vbFriday
                        Case enumCalDayFlags.calDaySaturday : lWeekday = vbSaturday
                    End Select


                    ' Steps back from the month's last day to the last occurrence of the wanted
                    ' weekday. Example: last day Tuesday (3), wanted Thursday (5): -7 + 2 = -5
                    ' days. Wanted Monday (2): back 1 day.
                    If lWeekday > lEndDay Then
                        dtWork = dtWork.AddDays(-7 + (lWeekday - lEndDay))
                    Else
                        dtWork = dtWork.AddDays(-1 * (lEndDay - lWeekday))
                    End If
                    dtDate = dtWork

                Else
                    dtWork = DateSerial(lYear, lMonth, 1)
                    lEndDay = Weekday(dtWork, FirstDayOfWeek.Sunday)

                    Select Case meDayFlags
                        Case enumCalDayFlags.calDaySunday : lWeekday = vbSunday
                        Case enumCalDayFlags.calDayMonday : lWeekday = vbMonday
                        Case enumCalDayFlags.calDayTuesday : lWeekday = vbTuesday
                        Case enumCalDayFlags.calDayWednsday : lWeekday = vbWednesday
                        Case enumCalDayFlags.calDayThursday : lWeekday = vbThursday
                        Case enumCalDayFlags.calDayFriday : lWeekday = vbFriday
                        Case enumCalDayFlags.calDaySaturday : lWeekday = vbSaturday
                    End Select

                    ' Steps forward to the first occurrence of the wanted weekday. Example: the
                    ' 1st is Wednesday (4), wanted Monday (2): 7 + 2 - 4 = 5, giving Monday the
                    ' 6th; later iterations then add 7, 14 or 21 days.
                    If lWeekday < lEndDay Then
                        dtWork = dtWork.AddDays(7 + lWeekday - lEndDay)
                    Else
                        dtWork = dtWork.AddDays(lWeekday - lEndDay)
                    End If

                    Select Case meIterationCode
                        Case enumCalIterationCode.calIterationFirst
                            dtDate = dtWork
                        Case enumCalIterationCode.calIterationSecond
                            dtDate = dtWork.AddDays(7)
                        Case enumCalIterationCode.calIterationThird
                            dtDate = dtWork.AddDays(14)
                        Case enumCalIterationCode.calIterationFourth
                            dtDate = dtWork.AddDays(21)
                    End Select
                End If
        End Select

        Return dtDate
    End Function

    ''' <summary>
    ''' dtDate must be at midnight and dtTime's date part must be 1/1/1900; otherwise the extra days
    ''' or hours are added too. Example: 3 May 00:00 plus (1/1/1900 09:30 minus 1/1/1900) gives 3
    ''' May 09:30.
    ''' </summary>
    Private Function AddTimeToDate(ByVal dtDate As Date, ByVal dtTime As Date) As Date
        'Should be called when we determine the date for
        'this task to be processed - the date portion does not need
        'knowledge of the time

        'this function adds the separate TIME portion to the date
        'portion

        Dim tpsTime As TimeSpan

        tpsTime = dtTime - CST_NULL_DATE

        AddTimeToDate = dtDate + tpsTime
    End Function

    ''' <summary>
    ''' Reads only the low seven bits of DayFlags, with masks 1 to 64; higher bits are ignored.
    ''' Tasks without a recurrence never call it, so all their slots stay False.
    ''' </summary>
    Private Sub CalculateDayBits()
        Dim iValue As Integer
        Dim i As Integer

        iValue = 1
        For i = 0 To 6
            ' Bit i of DayFlags sets slot i + 1. For example, DayFlags 5 (Sunday and Tuesday) sets
            ' slots 1 and 3.
            mbaDayBit(i + 1) = CBool(meDayFlags And iValue) 'if =0 then false else true
            iValue = iValue * 2
        Next i
    End Sub
End Class
