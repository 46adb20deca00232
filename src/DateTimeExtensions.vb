' Date helpers for stepping and counting Monday-to-Friday days, ordering two dates, and end-of-day
' rounding. AddWeekDays and DifferenceInWeekDays both rely on IsWeekday, which counts every day
' except Saturday and Sunday.
Option Strict On
Option Explicit On

Public Module DateTimeExtensions

    ''' <summary>
    ''' Moves one calendar day at a time and reduces the count only when it lands on a weekday, so
    ''' Friday plus 1 gives Monday. Saturday plus 0 returns Saturday unchanged because neither loop
    ''' runs. The time of day is kept.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function AddWeekDays(thisDate As Date, days As Integer) As Date
        Dim ret As Date = thisDate
        If days < 0 Then
            Do While days < 0
                ret = ret.AddDays(-1)
                If IsWeekday(ret) Then
                    days += 1
                End If
            Loop
        Else
            Do While days > 0
                ret = ret.AddDays(1)
                If IsWeekday(ret) Then
                    days -= 1
                End If
            Loop
        End If
        Return ret
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function Between(thisDate As Date, beginDate As Date, endDate As Date) As Boolean
        ' The bounds are ordered first, so reversed arguments give the same result. Both ends are
        ' inclusive.
        Dim lesserDate As Date = GetLesser(beginDate, endDate)
        Dim greaterDate As Date = GetGreater(endDate, beginDate)
        Return thisDate >= lesserDate And thisDate <= greaterDate
    End Function

    ''' <summary>
    ''' Only the date parts are compared. Each weekday stepped onto is counted, but the start day is
    ''' not: Friday to the next Monday steps Sat, Sun, Mon and gives 1, the reverse gives -1, and
    ''' the same day gives 0.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function DifferenceInWeekDays(thisDate As Date, otherDate As Date) As Integer
        Dim ret As Integer = 0
        Dim d As Date = thisDate.Date
        If otherDate.Date > thisDate.Date Then
            Do While d < otherDate.Date
                d = d.AddDays(1)
                If IsWeekday(d) Then
                    ret += 1
                End If
            Loop
        Else
            Do While d > otherDate.Date
                d = d.AddDays(-1)
                If IsWeekday(d) Then
                    ret -= 1
                End If
            Loop
        End If
        Return ret
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function GetGreater(thisDate As Date, otherDate As Date) As Date
        If thisDate > otherDate Then
            Return thisDate
        Else
            Return otherDate
        End If
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function GetLesser(thisDate As Date, otherDate As Date) As Date
        If thisDate < otherDate Then
            Return thisDate
        Else
            Return otherDate
        End If
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function IsWeekday(thisDate As Date) As Boolean
        Return Not IsWeekend(thisDate)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function IsWeekend(thisDate As Date) As Boolean
        Return thisDate.DayOfWeek = DayOfWeek.Saturday Or thisDate.DayOfWeek = DayOfWeek.Sunday
    End Function

    ''' <summary>
    ''' Gives the last tick of the same calendar day, one tick before the next midnight. The
    ''' constructor drops the input's Kind, so the result is Unspecified.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function EndOfDay(thisDate As Date) As Date
        ' Ticks are hundred-nanoseconds (fractions of a millisecond)
        Return New Date(thisDate.Year, thisDate.Month, thisDate.Day, 23, 59, 59, 999).AddTicks(9999)
    End Function

    ''' <summary>
    ''' Returns the ticks within the current millisecond, 0 to 9999, each tick being 100
    ''' nanoseconds.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function Microsecond(thisDate As Date) As Integer
        Return CInt(thisDate.Ticks Mod 10000)
    End Function

End Module
