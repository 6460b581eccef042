''' <summary>
''' Declares calendar recurrence codes: the repeat pattern, the iteration within a period, the
''' interval kind and day-of-week flags.
''' </summary>
Public Enum enumCalIntervalCode
    calIntervalDayNumber = 1
    calIntervalWeekday = 2
    calIntervalWeekendDay = 3
    calIntervalDayMask = 4
End Enum

Public Enum enumCalIterationCode
    calIterationFirst = 1
    calIterationSecond = 2
    calIterationThird = 3
    calIterationFourth = 4
    calIterationLast = 5
End Enum

Public Enum enumCalPatternCode
    calNoRepeat = 0
    calRepeatDaily = 1
    calRepeatWeekly = 2
    calRepeatMonthly = 3
    calRepeatYearly = 4
End Enum

Public Enum enumCalDayFlags
    calDaySunday = 1
    calDayMonday = 2
    calDayTuesday = 4
    calDayWednsday = 8
    calDayThursday = 16
    calDayFriday = 32
    calDaySaturday = 64
    ''' <summary>
    ''' Weekend joins bits 1 and 64, giving 65. Weekdays join 2, 4, 8, 16 and 32, giving 62.
    ''' </summary>
    calDayWeekend = calDaySunday Or calDaySaturday
    calDayWeekdays = calDayMonday Or calDayTuesday Or calDayWednsday Or calDayThursday Or calDayFriday
End Enum
