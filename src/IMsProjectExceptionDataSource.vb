''' <summary>
''' Read-only contract for one calendar exception. It exposes a name, start and end dates, and a
''' repeat count with a flag. Its repeat settings cover the skip period, weekdays, month parts and
''' repeat type, each typed by an enum nested in MsProjectException.
''' </summary>
Public Interface IMsProjectExceptionDataSource
    Inherits IMsProjectChildDataSource
    ReadOnly Property RepeatsByCount() As Boolean
    ReadOnly Property StartDate() As DateTime
    ReadOnly Property EndDate() As DateTime
    ReadOnly Property RepeatCount() As Integer

    ReadOnly Property Name As String
    ReadOnly Property PeriodSkip() As Integer
    ReadOnly Property DaysOfWeek() As MsProjectException.DaysOfWeekEnum
    ReadOnly Property MonthItem() As MsProjectException.MonthItemEnum
    ReadOnly Property MonthPosition() As MsProjectException.MonthPositionEnum
    ReadOnly Property Month() As MsProjectException.MonthEnum
    ReadOnly Property MonthDay() As Integer
    ReadOnly Property RepeatType() As MsProjectException.RepeatType
End Interface
