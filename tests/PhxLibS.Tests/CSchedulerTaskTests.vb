Imports PhxLibS
Imports Xunit

''' <summary>
''' When a scheduled task (a row of sSCH_GetScheduledTasks) comes due: the task is loaded from a
''' row as the task manager loads it and asked about a window from its last run to now.
''' </summary>
Public Class CSchedulerTaskTests

    ''' <summary>A task with a recurrence, open-ended unless an end date is given, run at 08:00 unless told.</summary>
    Private Function Task(ByVal ePattern As enumCalPatternCode, ByVal eDayFlags As enumCalDayFlags, ByVal iEvery As Byte, ByVal iDayNo As Byte, _
            ByVal iMonthNo As Byte, ByVal dtStart As Date, Optional ByVal iHour As Integer = 8, Optional ByVal dtEnd As Date = #1/1/1900#) As CSchedulerTask
        Dim tblRow As New DataTable
        Dim oaValues As New List(Of Object)
        For Each oaColumn As Object() In {New Object() {"ProcessName", "Nightly"}, New Object() {"ClassName", "SELRENORTasks.CTestTask"}, _
                New Object() {"SCHRecurrenceID", 1}, New Object() {"PatternCde", CByte(ePattern)}, New Object() {"DayFlags", CByte(eDayFlags)}, _
                New Object() {"Every", iEvery}, New Object() {"IterationCde", CByte(0)}, New Object() {"IntervalCde", CByte(0)}, _
                New Object() {"DayNo", iDayNo}, New Object() {"MonthNo", iMonthNo}, New Object() {"StartDt", dtStart}, New Object() {"EndDt", dtEnd}, _
                New Object() {"SCHProcessesID", 1}, New Object() {"SCHSchedulesID", 1}, New Object() {"EmployeeID", 1S}, _
                New Object() {"StartTime", #1/1/1900#.AddHours(iHour)}, New Object() {"InitParameters", ""}, New Object() {"LastRunTime", DBNull.Value}}
            tblRow.Columns.Add(CStr(oaColumn(0)), If(TypeOf oaColumn(1) Is DBNull, GetType(Date), oaColumn(1).GetType()))
            oaValues.Add(oaColumn(1))
        Next
        tblRow.Rows.Add(oaValues.ToArray())
        Dim clsTask As New CSchedulerTask
        Using drReader As DataTableReader = tblRow.CreateDataReader()
            drReader.Read()
            clsTask.Load(drReader, 1)
        End Using
        Return clsTask
    End Function

    <Fact>
    Public Sub DailyTaskOfChosenDaysRunsOnThoseWeekdays()
        ' Sunday, 11 January 2026, is the only day chosen.
        Dim clsTask As CSchedulerTask = Task(enumCalPatternCode.calRepeatDaily, enumCalDayFlags.calDaySunday, 0, 0, 0, #1/1/2026#)

        Assert.True(clsTask.IsDueInInterval(#1/10/2026 9:00:00 AM#, #1/11/2026 9:00:00 AM#))
        Assert.False(clsTask.IsDueInInterval(#1/11/2026 9:00:00 AM#, #1/12/2026 9:00:00 AM#))
    End Sub

    <Fact>
    Public Sub WeeklyTaskOfEverySecondWeekCountsWholeDaysFromItsStart()
        ' Mondays at 15:00, every second week from Tuesday 6 January 2026: the 12th is in week 0, the 19th in week 1.
        Dim clsTask As CSchedulerTask = Task(enumCalPatternCode.calRepeatWeekly, enumCalDayFlags.calDayMonday, 2, 0, 0, #1/6/2026#, 15)

        Assert.True(clsTask.IsDueInInterval(#1/11/2026 11:00:00 PM#, #1/12/2026 11:00:00 PM#))
        Assert.False(clsTask.IsDueInInterval(#1/18/2026 11:00:00 PM#, #1/19/2026 11:00:00 PM#))
    End Sub

    <Fact>
    Public Sub MonthlyAndYearlyTasksAreDueOnTheirDayAfterTheLastRun()
        ' On the 5th, last run on 20 January: due on 5 February, not on 5 March once it has ended on the 1st.
        Assert.True(Task(enumCalPatternCode.calRepeatMonthly, 0, 1, 5, 0, #1/1/2026#).IsDueInInterval(#1/20/2026 8:00:00 AM#, #2/6/2026#))
        Assert.False(Task(enumCalPatternCode.calRepeatMonthly, 0, 1, 5, 0, #1/1/2026#, dtEnd:=#3/1/2026#).IsDueInInterval(#2/5/2026 8:00:00 AM#, #3/10/2026#))
        ' On the 1st, last run on 1 January: due on 1 February, on that day.
        Assert.True(Task(enumCalPatternCode.calRepeatMonthly, 0, 1, 1, 0, #1/1/2026#).IsDueInInterval(#1/1/2026 8:00:00 AM#, #2/1/2026 9:00:00 AM#))
        ' On 5 March each year, last run on 20 February.
        Assert.True(Task(enumCalPatternCode.calRepeatYearly, 0, 1, 5, 3, #1/1/2025#).IsDueInInterval(#2/20/2026 8:00:00 AM#, #3/6/2026#))
    End Sub

    <Fact>
    Public Sub MonthlyAndYearlyTasksNeverRunAreNotDueBeforeTheirStart()
        ' Starting on the 20th, for the 5th: the first run is on the 5th of the next month.
        Dim clsMonthly As CSchedulerTask = Task(enumCalPatternCode.calRepeatMonthly, 0, 1, 5, 0, #1/20/2026#)
        Assert.False(clsMonthly.IsDueInInterval(Date.MinValue, #1/25/2026#))
        Assert.True(clsMonthly.IsDueInInterval(Date.MinValue, #2/6/2026#))
        Assert.False(Task(enumCalPatternCode.calRepeatYearly, 0, 1, 5, 3, #3/20/2026#).IsDueInInterval(Date.MinValue, #3/25/2026#))
    End Sub

End Class
