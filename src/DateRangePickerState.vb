' Models a date filter choice and turns it into concrete bounds, readable text and a SQL
' condition. Each setter stores its value, recomputes a start-after-end warning and raises change
' notices for itself and for the two friendly text properties, since both are derived from every
' setting. StartDate and EndDate are recomputed from Date.Now on every read, so all results move
' with the clock; FriendlyDescription, FriendlyDateRange, IsValidDate and GetSqlDateQuery all read
' them. While Active is False, StartDate, EndDate, FriendlyDescription and GetSqlDateQuery give
' Nothing and IsValidDate accepts any date. Serialise writes to XML only the fields that the
' current DateType uses, and Deserialise and Clone rebuild an instance from that XML.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization

''' <summary>
''' Inherits BusinessEntityBase, which supplies OnPropertyChanging, OnPropertyChanged, SetWarning
''' and Validate, the notification and warning calls that every setter below relies on.
''' </summary>
Public Class DateRangePickerState
	Inherits BusinessEntityBase

	''' <summary>
	''' Controls the options on what date to use to filter against.
	''' </summary>
	Public Enum DateTypeEnum
		OnOrBeforeToday
		OnOrAfterToday

		OnOrBeforeDate
		OnOrAfterDate

		BeforeToday
		AfterToday

		BetweenTodayAndDate
		BetweenDateAndToday
		BetweenDateAndDate

		''' <summary>
		''' The period-based members share their names with PeriodIntervalEnum, and
		''' FriendlyDescription maps each one to the interval value of the same name.
		''' </summary>
		ThisPeriod
		LastPeriod
		NextPeriod
		WithinTheLastPeriod
		WithinTheNextPeriod
		ElapsedThisPeriod
		RemainingThisPeriod

		''' <summary>
		''' NoEnteredDate and AnyEnteredDate have no bounds: StartDate and EndDate return Nothing
		''' for them, and IsValidDate and GetSqlDateQuery test only whether a value is present.
		''' </summary>
		NoEnteredDate
		AnyEnteredDate
		''' <summary>
		''' BetweenTwoPeriods takes its start from PeriodType, PeriodInterval and PeriodDuration and
		''' its end from the matching Second settings.
		''' </summary>
		<[Description]("Between 2 Periods")>
		BetweenTwoPeriods
	End Enum

	''' <summary>
	''' SafelyAddPeriodToDate reduces Year and Quarter to months, Week to days and Hour to minutes;
	''' GetStartOfWeek treats Monday as the first day.
	''' </summary>
	Public Enum PeriodEnum
		Day
		Week
		Month
		Quarter
		Year

		Hour
		Minute
	End Enum

	''' <summary>
	''' The period-relative choices on their own. BetweenTwoPeriods uses one of them for each end,
	''' and CalculateGenericPeriodDescription builds its wording from one.
	''' </summary>
	Public Enum PeriodIntervalEnum
		ThisPeriod
		LastPeriod
		NextPeriod
		WithinTheLastPeriod
		WithinTheNextPeriod
		ElapsedThisPeriod
		RemainingThisPeriod
	End Enum

	''' <summary>
	''' Each descriptor is taken from a lambda over the matching property and identifies that
	''' property when change notices are raised, warnings are set and the data key is built.
	''' </summary>
	Public Shared ReadOnly DateTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DateRangePickerState, DateTypeEnum)(Function(s) s.DateType)
	Public Shared ReadOnly Date1Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DateRangePickerState, Date)(Function(s) s.Date1)
	Public Shared ReadOnly Date2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DateRangePickerState, Date)(Function(s) s.Date2)
	Public Shared ReadOnly IncludeTimeComponentDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DateRangePickerState, Boolean)(Function(s) s.IncludeTimeComponent)
	Public Shared ReadOnly PeriodIntervalDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DateRangePickerState, PeriodIntervalEnum)(Function(s) s.PeriodInterval)
	Public Shared ReadOnly PeriodDurationDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DateRangePickerState, Integer)(Function(s) s.PeriodDuration)
	Public Shared ReadOnly PeriodTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DateRangePickerState, PeriodEnum)(Function(s) s.PeriodType)
	Public Shared ReadOnly SecondPeriodTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DateRangePickerState, PeriodEnum)(Function(s) s.SecondPeriodType)
	Public Shared ReadOnly SecondPeriodDurationDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DateRangePickerState, Integer)(Function(s) s.SecondPeriodDuration)
	Public Shared ReadOnly SecondPeriodIntervalDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DateRangePickerState, PeriodIntervalEnum)(Function(s) s.SecondPeriodInterval)
	Public Shared ReadOnly ActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DateRangePickerState, Boolean)(Function(s) s.Active)

	''' <summary>
	''' The derived text properties also get descriptors, so every setter can announce that they
	''' changed and ValidateFriendlyDescriptionAndFriendlyDateRange can attach warnings to them.
	''' </summary>
	Public Shared ReadOnly FriendlyDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DateRangePickerState, String)(Function(x) x.FriendlyDescription)
	Public Shared ReadOnly FriendlyDateRangeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DateRangePickerState, String)(Function(x) x.FriendlyDateRange)

	''' <summary>
	''' The defaults describe this week with a duration of 1. m_Active starts False, so a new
	''' instance gives no bounds until Active is set, and Date1 and Date2 take the clock time at
	''' construction.
	''' </summary>
	Private m_DateType As DateTypeEnum = DateTypeEnum.ThisPeriod
	Private m_Date1 As Date = Date.Now
	Private m_Date2 As Date = Date.Now
	Private m_IncludeTimeComponent As Boolean
	Private m_PeriodInterval As PeriodIntervalEnum = PeriodIntervalEnum.ThisPeriod
	Private m_PeriodDuration As Integer = 1
	Private m_PeriodType As PeriodEnum = PeriodEnum.Week
	Private m_SecondPeriodType As PeriodEnum = PeriodEnum.Week
	Private m_SecondPeriodDuration As Integer = 1
	Private m_SecondPeriodInterval As PeriodIntervalEnum = PeriodIntervalEnum.ThisPeriod
	Private m_Active As Boolean

	''' <summary>
	''' Builds a single-element Guid key against Date1Descriptor, with a fresh Guid on each call.
	''' </summary>
	Protected Overrides Function GetNewDataKey() As DataKey
		Dim Result As New DataKey(Of Guid)
		Result.Element1 = Result.GetNewElement(Date1Descriptor, Guid.NewGuid)
		Return Result
	End Function

	<BusinessEntityPropertyDescriptor()>
	Public Property DateType As DateTypeEnum
		<DebuggerStepThrough()>
		Get
			Return m_DateType
		End Get
		Set
			' Every setter follows the same order. It skips unchanged values so a repeated value
			' raises no notices, raises changing before storing, refreshes warnings before raising
			' changed so listeners read current warnings, and then announces the property and both
			' friendly texts.
			If Not Object.Equals(Value, m_DateType) Then
				OnPropertyChanging()
				m_DateType = Value
				ValidateFriendlyDescriptionAndFriendlyDateRange()
				OnPropertyChanged(DateTypeDescriptor)
				OnPropertyChanged(FriendlyDescriptionDescriptor)
				OnPropertyChanged(FriendlyDateRangeDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor()>
	Public Property Date1 As Date
		<DebuggerStepThrough()>
		Get
			Return m_Date1
		End Get
		Set
			' Date.Equals compares ticks only, so a value that differs only in Kind counts as
			' unchanged and raises no notices.
			If Not Date.Equals(Value, m_Date1) Then
				OnPropertyChanging()
				m_Date1 = Value
				ValidateFriendlyDescriptionAndFriendlyDateRange()
				OnPropertyChanged(Date1Descriptor)
				OnPropertyChanged(FriendlyDescriptionDescriptor)
				OnPropertyChanged(FriendlyDateRangeDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor()>
	Public Property Date2 As Date
		<DebuggerStepThrough()>
		Get
			Return m_Date2
		End Get
		Set
			If Not Date.Equals(Value, m_Date2) Then
				OnPropertyChanging()
				m_Date2 = Value
				ValidateFriendlyDescriptionAndFriendlyDateRange()
				OnPropertyChanged(Date2Descriptor)
				OnPropertyChanged(FriendlyDescriptionDescriptor)
				OnPropertyChanged(FriendlyDateRangeDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor()>
	Public Property IncludeTimeComponent As Boolean
		<DebuggerStepThrough()>
		Get
			Return m_IncludeTimeComponent
		End Get
		Set
			If Not Object.Equals(Value, m_IncludeTimeComponent) Then
				OnPropertyChanging()
				m_IncludeTimeComponent = Value
				ValidateFriendlyDescriptionAndFriendlyDateRange()
				OnPropertyChanged(IncludeTimeComponentDescriptor)
				OnPropertyChanged(FriendlyDescriptionDescriptor)
				OnPropertyChanged(FriendlyDateRangeDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor()>
	Public Property PeriodInterval As PeriodIntervalEnum
		Get
			Return m_PeriodInterval
		End Get
		Set
			If Not Object.Equals(Value, m_PeriodInterval) Then
				OnPropertyChanging()
				m_PeriodInterval = Value
				ValidateFriendlyDescriptionAndFriendlyDateRange()
				OnPropertyChanged(PeriodIntervalDescriptor)
				OnPropertyChanged(FriendlyDescriptionDescriptor)
				OnPropertyChanged(FriendlyDateRangeDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor()>
	Public Property PeriodDuration As Integer
		<DebuggerStepThrough()>
		Get
			Return m_PeriodDuration
		End Get
		Set
			If Not Object.Equals(Value, m_PeriodDuration) Then
				OnPropertyChanging()
				m_PeriodDuration = Value
				ValidateFriendlyDescriptionAndFriendlyDateRange()
				OnPropertyChanged(PeriodDurationDescriptor)
				OnPropertyChanged(FriendlyDescriptionDescriptor)
				OnPropertyChanged(FriendlyDateRangeDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor()>
	Public Property PeriodType As PeriodEnum
		<DebuggerStepThrough()>
		Get
			Return m_PeriodType
		End Get
		Set
			If Not Object.Equals(Value, m_PeriodType) Then
				OnPropertyChanging()
				m_PeriodType = Value
				ValidateFriendlyDescriptionAndFriendlyDateRange()
				OnPropertyChanged(PeriodTypeDescriptor)
				OnPropertyChanged(FriendlyDescriptionDescriptor)
				OnPropertyChanged(FriendlyDateRangeDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor()>
	Public Property SecondPeriodType As PeriodEnum
		Get
			Return m_SecondPeriodType
		End Get
		Set
			If Not Object.Equals(Value, m_SecondPeriodType) Then
				OnPropertyChanging()
				m_SecondPeriodType = Value
				ValidateFriendlyDescriptionAndFriendlyDateRange()
				OnPropertyChanged(SecondPeriodTypeDescriptor)
				OnPropertyChanged(FriendlyDescriptionDescriptor)
				OnPropertyChanged(FriendlyDateRangeDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor()>
	Public Property SecondPeriodDuration As Integer
		Get
			Return m_SecondPeriodDuration
		End Get
		Set
			If Not Object.Equals(Value, m_SecondPeriodDuration) Then
				OnPropertyChanging()
				m_SecondPeriodDuration = Value
				ValidateFriendlyDescriptionAndFriendlyDateRange()
				OnPropertyChanged(SecondPeriodDurationDescriptor)
				OnPropertyChanged(FriendlyDescriptionDescriptor)
				OnPropertyChanged(FriendlyDateRangeDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor()>
	Public Property SecondPeriodInterval As PeriodIntervalEnum
		Get
			Return m_SecondPeriodInterval
		End Get
		Set
			If Not Object.Equals(Value, m_SecondPeriodInterval) Then
				OnPropertyChanging()
				m_SecondPeriodInterval = Value
				ValidateFriendlyDescriptionAndFriendlyDateRange()
				OnPropertyChanged(SecondPeriodIntervalDescriptor)
				OnPropertyChanged(FriendlyDescriptionDescriptor)
				OnPropertyChanged(FriendlyDateRangeDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor()>
	Public Property Active As Boolean
		<DebuggerStepThrough()>
		Get
			Return m_Active
		End Get
		Set
			If Not Object.Equals(Value, m_Active) Then
				OnPropertyChanging()
				m_Active = Value
				ValidateFriendlyDescriptionAndFriendlyDateRange()
				OnPropertyChanged(ActiveDescriptor)
				OnPropertyChanged(FriendlyDescriptionDescriptor)
				OnPropertyChanged(FriendlyDateRangeDescriptor)
			End If
		End Set
	End Property

	''' <summary>
	''' Only SqlStartDate and SqlEndDate read this. It is not serialised, so Clone and Deserialise
	''' leave it False.
	''' </summary>
	Public Property IsUTCDate As Boolean

	Public ReadOnly Property StartDate As Date?

		Get
			If Active = False Then
				Return Nothing
			Else

				' Shifts now by whole periods, forward or back, clamped by SafelyAddPeriodToDate,
				' and then snaps to the start of the period it lands in. Example: Month moved back
				' 3 from the middle of month 5 lands in month 2 and returns its first day at
				' midnight.
				Dim AddPeriodToDate As Func(Of PeriodEnum, Boolean, Integer, Date) =
					Function(periodType, addPeriod, numberOfPeriods)
						Dim periodDelta As Integer = If(
								addPeriod = True,
								1,
								-1
								)
						Return GetStartOfPeriod(SafelyAddPeriodToDate(Date.Now, (1 * periodDelta * numberOfPeriods), periodType), periodType)
					End Function

				Select Case DateType

					' Today is midnight today. Date1 is the far end, cut to whole days unless
					' IncludeTimeComponent is set.
					Case DateTypeEnum.BetweenTodayAndDate
						Return Date.Today

					Case DateTypeEnum.BetweenDateAndToday
						Return GetTimeOrStartOfDay(Date1)

					Case DateTypeEnum.BetweenDateAndDate
						Return GetTimeOrStartOfDay(Date1)

					Case DateTypeEnum.OnOrAfterToday
						Return Date.Today

					' Open-ended types return Nothing for the side with no limit, and
					' GetSqlDateQuery then leaves out that comparison.
					Case DateTypeEnum.OnOrBeforeToday
						Return Nothing

					Case DateTypeEnum.OnOrAfterDate
						Return If(IncludeTimeComponent = True, Date1, GetStartOfDay(Date1))

					Case DateTypeEnum.OnOrBeforeDate
						Return Nothing

					' Starts at tomorrow's midnight, so nothing from today falls inside.
					Case DateTypeEnum.AfterToday
						Return Date.Today.AddDays(1)

					Case DateTypeEnum.BeforeToday
						Return Nothing

					Case DateTypeEnum.LastPeriod
						' LastPeriod selects one whole period PeriodDuration periods back, not a
						' span: Week with 2 gives the full week two weeks ago.
						Return AddPeriodToDate(PeriodType, False, PeriodDuration)

					Case DateTypeEnum.ThisPeriod
						Return GetStartOfPeriod(Date.Now, PeriodType)

					Case DateTypeEnum.NextPeriod
						Return AddPeriodToDate(PeriodType, True, PeriodDuration)
					Case DateTypeEnum.WithinTheLastPeriod
						' Spans back from now, or from today's midnight without time, by
						' PeriodDuration periods without snapping to a period start. For example,
						' 7 Days gives midnight seven days earlier.
						Return SafelyAddPeriodToDate(GetTimeOrStartOfDay(Date.Now), -PeriodDuration, PeriodType)
					Case DateTypeEnum.WithinTheNextPeriod
						' WithinTheNextPeriod and RemainingThisPeriod start at the present moment,
						' or at today's midnight when time is excluded.
						Return GetTimeOrStartOfDay(Date.Now)

					Case DateTypeEnum.ElapsedThisPeriod
						Return GetStartOfPeriod(Date.Now, PeriodType)

					Case DateTypeEnum.RemainingThisPeriod
						Return GetTimeOrStartOfDay(Date.Now)


					Case DateTypeEnum.BetweenTwoPeriods

						' The first end reuses the single-period rules with PeriodType and
						' PeriodDuration. ThisPeriod and ElapsedThisPeriod both start at the start
						' of the current period, and the forward-looking intervals start now.
						Select Case PeriodInterval
							Case PeriodIntervalEnum.ThisPeriod, PeriodIntervalEnum.ElapsedThisPeriod
								Return GetStartOfPeriod(Date.Now, PeriodType)
							Case PeriodIntervalEnum.LastPeriod
								Return AddPeriodToDate(PeriodType, False, PeriodDuration)
							Case PeriodIntervalEnum.NextPeriod
								Return AddPeriodToDate(PeriodType, True, PeriodDuration)
							Case PeriodIntervalEnum.WithinTheLastPeriod
								Return SafelyAddPeriodToDate(GetTimeOrStartOfDay(Date.Now), -PeriodDuration, PeriodType)
							Case PeriodIntervalEnum.WithinTheNextPeriod, PeriodIntervalEnum.RemainingThisPeriod
								Return GetTimeOrStartOfDay(Date.Now)
						End Select

				End Select

			End If

			' Reached for AnyEnteredDate and NoEnteredDate, which have no bounds.
			Return Nothing

		End Get

	End Property

	''' <summary>
	''' Mirrors StartDate but snaps to period ends, and for BetweenTwoPeriods it reads the Second
	''' settings instead of the first ones.
	''' </summary>
	Public ReadOnly Property EndDate As Date?

		Get
			If Active = False Then
				Return Nothing
			Else

				' Here the shifted date snaps to the last moment of its period, so LastPeriod and
				' NextPeriod each cover exactly one whole period.
				Dim AddPeriodToDate As Func(Of PeriodEnum, Boolean, Integer, Date) =
					Function(periodType, addPeriod, numberOfPeriods)
						Dim periodDelta As Integer = If(
								addPeriod = True,
								1,
								-1
								)
						Return GetEndOfPeriod(SafelyAddPeriodToDate(Date.Now, (1 * periodDelta * numberOfPeriods), periodType), periodType)
					End Function

				Select Case DateType

					Case DateTypeEnum.BetweenTodayAndDate
						Return GetTimeOrEndOfDay(Date1)

					Case DateTypeEnum.BetweenDateAndToday
						' BetweenDateAndToday and OnOrBeforeToday end at today's EndOfDay whatever
						' IncludeTimeComponent says.
						Return Now.EndOfDay

					Case DateTypeEnum.BetweenDateAndDate
						Return GetTimeOrEndOfDay(Date2)

					Case DateTypeEnum.OnOrAfterToday
						Return Nothing

					Case DateTypeEnum.OnOrBeforeToday
						Return Now.EndOfDay

					Case DateTypeEnum.OnOrAfterDate
						Return Nothing

					Case DateTypeEnum.OnOrBeforeDate
						Return GetTimeOrEndOfDay(Date1)

					Case DateTypeEnum.AfterToday
						Return Nothing

					Case DateTypeEnum.BeforeToday
						' BeforeToday ends at the end of yesterday, mirroring AfterToday's start
						' at tomorrow.
						Return Today.AddDays(-1).EndOfDay

					Case DateTypeEnum.LastPeriod
						Return AddPeriodToDate(PeriodType, False, PeriodDuration)

					Case DateTypeEnum.ThisPeriod
						' StartDate always has a value here, because Active is True and ThisPeriod
						' returns a period start.
						Return GetEndOfPeriod(StartDate.Value, PeriodType)

					Case DateTypeEnum.NextPeriod
						Return AddPeriodToDate(PeriodType, True, PeriodDuration)

					Case DateTypeEnum.WithinTheLastPeriod
						' WithinTheLastPeriod ends now, or at midnight at the start of today when
						' time is excluded.
						Return GetTimeOrStartOfDay(Date.Now)
					Case DateTypeEnum.WithinTheNextPeriod
						Return SafelyAddPeriodToDate(GetTimeOrStartOfDay(Date.Now), PeriodDuration, PeriodType)

					Case DateTypeEnum.ElapsedThisPeriod
						' Without time this ends at the end of yesterday. On the first day of a
						' period that is before StartDate, which FriendlyDateRange and the warning
						' report as "Nothing has elapsed this ...".
						Return If(IncludeTimeComponent = True, Date.Now, Date.Today.AddDays(-1).EndOfDay)

					Case DateTypeEnum.RemainingThisPeriod
						Return GetEndOfPeriod(Date.Now, PeriodType)

					Case DateTypeEnum.BetweenTwoPeriods

						' The second end uses SecondPeriodType and SecondPeriodDuration.
						' ThisPeriod and RemainingThisPeriod both end at the end of the current
						' period of that type, and WithinTheLastPeriod ends now.
						Select Case SecondPeriodInterval
							Case PeriodIntervalEnum.ElapsedThisPeriod
								Return If(IncludeTimeComponent = True, Date.Now, Date.Today.AddDays(-1).EndOfDay)
							Case PeriodIntervalEnum.ThisPeriod
								Return GetEndOfPeriod(Date.Now, SecondPeriodType)
							Case PeriodIntervalEnum.LastPeriod
								Return AddPeriodToDate(SecondPeriodType, False, SecondPeriodDuration)
							Case PeriodIntervalEnum.NextPeriod
								Return AddPeriodToDate(SecondPeriodType, True, SecondPeriodDuration)
							Case PeriodIntervalEnum.WithinTheLastPeriod
								Return GetTimeOrStartOfDay(Date.Now)
							Case PeriodIntervalEnum.WithinTheNextPeriod
								Return SafelyAddPeriodToDate(GetTimeOrStartOfDay(Date.Now), SecondPeriodDuration, SecondPeriodType)
							Case PeriodIntervalEnum.RemainingThisPeriod
								Return GetEndOfPeriod(Date.Now, SecondPeriodType)
						End Select

				End Select
			End If

			Return Nothing
		End Get

	End Property

	Private ReadOnly Property SqlStartDate As Date?
		Get
			Dim DateToUse As Date? = StartDate
			' Converts only when a bound exists and IsUTCDate is set. ToUniversalTime treats a
			' Local or Unspecified bound as local time.
			If DateToUse.HasValue And IsUTCDate Then DateToUse = DateToUse.Value.ToUniversalTime
			Return DateToUse
		End Get
	End Property

	Private ReadOnly Property SqlEndDate As Date?
		Get
			Dim DateToUse As Date? = EndDate
			If DateToUse.HasValue And IsUTCDate Then DateToUse = DateToUse.Value.ToUniversalTime
			Return DateToUse
		End Get
	End Property

	<BusinessEntityPropertyDescriptor()>
	Public ReadOnly Property FriendlyDescription As String
		Get

			' Returns Nothing when Active is False, before the custom function is consulted.
			If Active = False Then
				Return Nothing
			Else

				' A custom function takes over only when it returns non-empty text; Nothing or an
				' empty string falls back to the built-in wording.
				If CustomFriendlyDescriptionFunction IsNot Nothing Then
					Dim customFriendlyDescriptionFunctionResult As String = CustomFriendlyDescriptionFunction(Me)
					If Not String.IsNullOrEmpty(customFriendlyDescriptionFunctionResult) Then Return customFriendlyDescriptionFunctionResult
				End If

				' Period-based types only choose an interval here and share the wording built
				' after the Select.
				Dim PeriodIntervalToUse As PeriodIntervalEnum

				Select Case DateType

					Case DateTypeEnum.OnOrBeforeToday
						Return "On or Before Today"

					Case DateTypeEnum.OnOrAfterToday
						Return "On or After Today"

					Case DateTypeEnum.OnOrBeforeDate
						' FriendlyEndDate and FriendlyStartDate format the computed bounds, so the
						' text matches what filtering uses.
						Return "On or Before " & FriendlyEndDate

					Case DateTypeEnum.OnOrAfterDate
						Return "On or After " & FriendlyStartDate

					Case DateTypeEnum.BetweenTodayAndDate
						Return "Between Today and " & FriendlyEndDate

					Case DateTypeEnum.BetweenDateAndToday
						Return "Between " & FriendlyStartDate & " and Today"

					Case DateTypeEnum.BetweenDateAndDate
						Return "Between " & FriendlyStartDate & " and " & FriendlyEndDate

					Case DateTypeEnum.AnyEnteredDate
						Return "Any entered date"

					Case DateTypeEnum.NoEnteredDate
						Return "No entered date"

					Case DateTypeEnum.BeforeToday
						Return "Before Today"

					Case DateTypeEnum.AfterToday
						Return "After Today"

					Case DateTypeEnum.ThisPeriod
						PeriodIntervalToUse = PeriodIntervalEnum.ThisPeriod

					Case DateTypeEnum.LastPeriod
						PeriodIntervalToUse = PeriodIntervalEnum.LastPeriod

					Case DateTypeEnum.NextPeriod
						PeriodIntervalToUse = PeriodIntervalEnum.NextPeriod

					Case DateTypeEnum.WithinTheLastPeriod
						PeriodIntervalToUse = PeriodIntervalEnum.WithinTheLastPeriod
					Case DateTypeEnum.WithinTheNextPeriod
						PeriodIntervalToUse = PeriodIntervalEnum.WithinTheNextPeriod

					Case DateTypeEnum.ElapsedThisPeriod
						PeriodIntervalToUse = PeriodIntervalEnum.ElapsedThisPeriod

					Case DateTypeEnum.RemainingThisPeriod
						PeriodIntervalToUse = PeriodIntervalEnum.RemainingThisPeriod

					Case DateTypeEnum.BetweenTwoPeriods
						Return GetBetweenTwoPeriodFriendlyDescription()

					Case Else
						' Every named DateTypeEnum member is handled above, so this is reached
						' only by a value outside the enum, such as one cast from an integer.
						Throw New NotImplementedException("DateTypeEnum value """ & DateType.ToString & " not supported.")

				End Select

				' For example, ThisPeriod with Day and duration 1 returns "Today".
				Return CalculateGenericPeriodDescription(PeriodType, PeriodIntervalToUse, PeriodDuration)

			End If

		End Get
	End Property

	<BusinessEntityPropertyDescriptor()>
	Public ReadOnly Property FriendlyDateRange As String
		Get
			' Unlike FriendlyDescription this does not test Active. An inactive instance has no
			' bounds, so it gives Nothing unless DateType is AnyEnteredDate or NoEnteredDate.
			Dim StartDateToUse As Date? = StartDate, EndDateToUse As Date? = EndDate

			If StartDateToUse.HasValue And EndDateToUse.HasValue Then

				' Reversed bounds produce the same text that
				' ValidateFriendlyDescriptionAndFriendlyDateRange sets as the warning.
				If StartDateToUse.Value > EndDateToUse.Value Then
					Return If(
						DateType = DateTypeEnum.ElapsedThisPeriod,
						"Nothing has elapsed this " & PeriodType.ToString,
						"Start Date is after End Date")
				ElseIf StartDateToUse.Value.Date = EndDateToUse.Value.Date Then
					'If the period difference is on a single day, then we present a specific day range and check if we have a
					'whole day of time or giving a specific point. If not, then we will just give the first date to the second
					Dim StartDateEqualsStartOfDay As Boolean = StartDateToUse.Value = StartDateToUse.Value.Date
					' Both flags are taken from the untrimmed values. For example, ThisPeriod with
					' Day and no time runs from midnight to EndOfDay on one date, so both hold and
					' only the date is shown.
					Dim EndDateEqualsEndOfDay As Boolean = EndDateToUse.Value = EndDateToUse.Value.EndOfDay
					' The trimmed values feed the instant test and the long-time strings below,
					' which show whole seconds.
					StartDateToUse = StartDateToUse.Value.AddMilliseconds(-StartDateToUse.Value.Millisecond).AddTicks(-StartDateToUse.Value.Microsecond)
					EndDateToUse = EndDateToUse.Value.AddMilliseconds(-EndDateToUse.Value.Millisecond).AddTicks(-EndDateToUse.Value.Microsecond)
					If StartDateEqualsStartOfDay And EndDateEqualsEndOfDay Then
						Return "Dates on " & StartDateToUse.Value.ToShortDateString()
					ElseIf StartDateToUse.Value = EndDateToUse.Value Then
						Return "Dates on " & StartDateToUse.Value.ToShortDateString() & " at " & StartDateToUse.Value.ToLongTimeString()
					ElseIf StartDateEqualsStartOfDay Then
						Return "Dates on " & EndDateToUse.Value.ToShortDateString() & " before " & EndDateToUse.Value.ToLongTimeString()
					ElseIf EndDateEqualsEndOfDay Then
						Return "Dates on " & StartDateToUse.Value.ToShortDateString() & " after " & StartDateToUse.Value.ToLongTimeString()
					Else
						Return "Dates on " & StartDateToUse.Value.ToShortDateString() & " between " & StartDateToUse.Value.ToLongTimeString() & " and " & EndDateToUse.Value.ToLongTimeString()
					End If
				Else
					' Bounds on different days are shown through FriendlyStartDate and
					' FriendlyEndDate, which add a time only for entered dates with
					' IncludeTimeComponent set.
					Return "Dates between " & FriendlyStartDate & " and " & FriendlyEndDate
				End If


			ElseIf StartDateToUse.HasValue Then

				' One-sided ranges come from the open-ended types such as OnOrAfterToday or
				' OnOrBeforeDate.
				Return "Dates on or after " & FriendlyStartDate

			ElseIf EndDateToUse.HasValue Then

				Return "Dates on or before " & FriendlyEndDate

			Else

				If DateType = DateTypeEnum.AnyEnteredDate Then
					Return "Any entered date"
				ElseIf DateType = DateTypeEnum.NoEnteredDate Then
					Return "No entered date"
				End If

			End If

			Return Nothing
		End Get
	End Property

	''' <summary>
	''' Provide a custom way of calculating a friendly description.
	''' This is important in an environment where we need to use more industry language.
	''' </summary>
	Public Property CustomFriendlyDescriptionFunction As Func(Of DateRangePickerState, String)

	Public Property SuppressAnyAndNoEnteredDateOptions As Boolean

	''' <summary>
	''' Shows date and time only for types whose start is the entered Date1 while
	''' IncludeTimeComponent is set. Computed starts, such as period starts, always show as short
	''' dates.
	''' </summary>
	Private ReadOnly Property FriendlyStartDate As String
		Get

			'We need to check that we HAVE a start date/end date first!
			Dim StartDateToUse As Date? = StartDate

			If StartDateToUse.HasValue = False Then
				Return Nothing
			End If

			Select Case DateType
				Case DateTypeEnum.BetweenDateAndToday, DateTypeEnum.BetweenDateAndDate, DateTypeEnum.OnOrAfterDate
					Return If(IncludeTimeComponent = True, StartDateToUse.Value.ToString, StartDateToUse.Value.ToShortDateString)
				Case Else
					Return StartDateToUse.Value.ToShortDateString
			End Select

		End Get
	End Property

	''' <summary>
	''' Same rule as FriendlyStartDate, for the types whose end comes from an entered date: Date1
	''' for BetweenTodayAndDate and OnOrBeforeDate, Date2 for BetweenDateAndDate.
	''' </summary>
	Private ReadOnly Property FriendlyEndDate As String
		Get

			'We need to check that we HAVE a start date/end date first!
			Dim EndDateToUse As Date? = EndDate

			If EndDateToUse.HasValue = False Then
				Return Nothing
			End If

			Select Case DateType
				Case DateTypeEnum.BetweenTodayAndDate, DateTypeEnum.BetweenDateAndDate, DateTypeEnum.OnOrBeforeDate
					Return If(IncludeTimeComponent = True, EndDateToUse.Value.ToString, EndDateToUse.Value.ToShortDateString)
				Case Else
					Return EndDateToUse.Value.ToShortDateString
			End Select

		End Get
	End Property

	''' <summary>
	''' Builds wording from an interval, a unit and a count, with no clock involved, so
	''' FriendlyDescription and GetBetweenTwoPeriodFriendlyDescription can both use it.
	''' </summary>
	Private Shared Function CalculateGenericPeriodDescription(periodType As PeriodEnum, dateType As PeriodIntervalEnum, duration As Integer) As String

		Dim PeriodDescription As String

		' Day with a count of 1 uses single words for last, this and next. Other Day intervals
		' fall through to the generic wording.
		If periodType = PeriodEnum.Day And duration = 1 Then
			If dateType = PeriodIntervalEnum.LastPeriod Then
				Return "Yesterday"
			ElseIf dateType = PeriodIntervalEnum.ThisPeriod Then
				Return "Today"
			ElseIf dateType = PeriodIntervalEnum.NextPeriod Then
				Return "Tomorrow"
			End If
		End If

		' Takes the interval name without "Period" and spaces its Pascal-case words, giving the
		' lead words for cases that are not replaced below.
		PeriodDescription = dateType.ToString.Replace("Period", String.Empty).ToSpaceSeperatedPascalCaseString

		'Deal with the odd plural issue with "Last", "Next" and LastPeriodDuration being 1
		If dateType = PeriodIntervalEnum.NextPeriod And duration <> 1 Then
			' With a count other than 1, Next is replaced by "In" and Last by "Ago", so the text
			' reads as an offset rather than "the next 3".
			PeriodDescription = "In"
		ElseIf dateType = PeriodIntervalEnum.LastPeriod And duration <> 1 Then
			PeriodDescription = "Ago"
		End If

		Dim PeriodTypeText As String = periodType.ToString.ToSpaceSeperatedPascalCaseString

		'Make the type plural if we need it to be
		If (dateType = PeriodIntervalEnum.WithinTheLastPeriod Or
			dateType = PeriodIntervalEnum.WithinTheNextPeriod Or
			(dateType = PeriodIntervalEnum.NextPeriod And duration <> 1) Or
			(dateType = PeriodIntervalEnum.LastPeriod And duration <> 1)) AndAlso
			duration <> 1 Then

			' The count and plural "s" appear only when duration is not 1 and the interval is
			' Last, Next or one of the Within intervals. ThisPeriod, ElapsedThisPeriod and
			' RemainingThisPeriod never show a count.
			PeriodTypeText = duration.ToString & " " & PeriodTypeText & "s"
		End If

		' "Ago" goes after the count: Month, LastPeriod, 3 gives "3 Months Ago", while Week,
		' NextPeriod, 2 gives "In 2 Weeks". WithinTheLastPeriod with 1 gives the lead words and
		' the unit with no number.
		If dateType = PeriodIntervalEnum.LastPeriod And duration <> 1 Then
			Return PeriodTypeText & " " & PeriodDescription
		Else
			Return PeriodDescription & " " & PeriodTypeText
		End If

	End Function


	Private Function GetBetweenTwoPeriodFriendlyDescription() As String
		Dim FirstPeriodDescription As String = CalculateGenericPeriodDescription(PeriodType, PeriodInterval, PeriodDuration)
		Dim SecondPeriodDescription As String = CalculateGenericPeriodDescription(SecondPeriodType, SecondPeriodInterval, SecondPeriodDuration)
		' Removes "Within" and at most one following whitespace character, ignoring case, so each
		' half reads without that word inside the "Between ... and ..." sentence.
		Dim withinRegex As New Regex("Within\s?", RegexOptions.IgnoreCase)
		Return String.Format("Between {0} and {1}", withinRegex.Replace(FirstPeriodDescription, String.Empty), withinRegex.Replace(SecondPeriodDescription, String.Empty))
	End Function

	Public Shared Function Clone(dateRangePickerState As DateRangePickerState) As DateRangePickerState
		' Round-trips through XML, so the copy keeps only what Serialise writes. Settings the
		' DateType ignores return to defaults (Date1 becomes the clone time), and IsUTCDate and
		' CustomFriendlyDescriptionFunction are not carried over.
		Return Deserialise(Serialise(dateRangePickerState))
	End Function

	Public Function IsValidDate(day As Date?, Optional treatMinValueAsNothing As Boolean = True) As Boolean

		' An inactive filter accepts every date, including Nothing.
		If Active = False Then
			Return True
		Else

			If DateType = DateTypeEnum.AnyEnteredDate Then

				' With treatMinValueAsNothing, Date.MinValue counts as no date, so it fails
				' AnyEnteredDate and passes NoEnteredDate.
				Return day.HasValue AndAlso If(treatMinValueAsNothing = True, day.Value <> Date.MinValue, True)

			ElseIf DateType = DateTypeEnum.NoEnteredDate Then

				Return Not day.HasValue OrElse (treatMinValueAsNothing And day.Value = Date.MinValue)

			Else

				' Each bound is recomputed from the clock. A missing day fails as soon as either
				' bound exists, and the bounds are inclusive, so a day equal to StartDate or
				' EndDate passes.
				If StartDate.HasValue Then

					If Not day.HasValue OrElse (treatMinValueAsNothing And day.Value = Date.MinValue) OrElse day.Value < StartDate.Value Then
						Return False
					End If

				End If

				If EndDate.HasValue Then

					If Not day.HasValue OrElse (treatMinValueAsNothing And day.Value = Date.MinValue) OrElse day.Value > EndDate.Value Then
						Return False
					End If

				End If

				Return True

			End If
		End If


	End Function

	Public Function GetSqlDateQuery(columnName As String) As SqlStringWithParameters

		' Returns Nothing, not an empty condition, when inactive, so callers must handle Nothing.
		If Active = False Then
			Return Nothing
		Else
			Dim Result As New SqlStringWithParameters

			If DateType = DateTypeEnum.AnyEnteredDate Then
				' columnName goes into the SQL text verbatim; only the dates are sent as
				' parameters.
				Result.SqlString = String.Format("({0} Is Not NULL)", columnName)
			ElseIf DateType = DateTypeEnum.NoEnteredDate Then
				Result.SqlString = String.Format("({0} IS NULL)", columnName)
			Else

				Dim StartDateToUse As Date? = SqlStartDate
				' A parameter is created only for a bound that exists, named "@p" plus a suffix
				' from AppendUniqueSuffix. The bound comes from SqlStartDate, so it follows
				' IsUTCDate.
				Dim StartDateParameter As SqlClient.SqlParameter = If(StartDateToUse.HasValue, New SqlClient.SqlParameter("@p".AppendUniqueSuffix, StartDateToUse.Value), Nothing)
				If StartDateParameter IsNot Nothing Then
					Result.SqlParameters.Add(StartDateParameter)
				End If

				Dim EndDateToUse As Date? = SqlEndDate
				Dim EndDateParameter As SqlClient.SqlParameter = If(EndDateToUse.HasValue, New SqlClient.SqlParameter("@p".AppendUniqueSuffix, EndDateToUse.Value), Nothing)
				If EndDateParameter IsNot Nothing Then
					Result.SqlParameters.Add(EndDateParameter)
				End If

				' Both comparisons are inclusive, matching IsValidDate. With neither bound,
				' SqlString is left unset.
				If StartDateParameter IsNot Nothing And EndDateParameter IsNot Nothing Then
					Result.SqlString = String.Format("({0} >= {1} AND {0} <= {2})", columnName, StartDateParameter.ParameterName, EndDateParameter.ParameterName)
				ElseIf StartDateParameter IsNot Nothing Then
					Result.SqlString = String.Format("({0} >= {1})", columnName, StartDateParameter.ParameterName)
				ElseIf EndDateParameter IsNot Nothing Then
					Result.SqlString = String.Format("({0} <= {1})", columnName, EndDateParameter.ParameterName)
				End If

			End If

			Return Result

		End If

	End Function

	''' <summary>
	''' Adds a signed number of periods but returns the nearest DateTime limit instead of
	''' overflowing. Larger units are turned into months, days or minutes before the range check.
	''' </summary>
	Private Shared Function SafelyAddPeriodToDate(startDate As Date, periodDuration As Long, periodType As PeriodEnum) As Date

		' The sign picks the limit to clamp to, and zero counts as forward.
		Dim MaxOrMinValue As Date = If(periodDuration < 0, DateTime.MinValue, DateTime.MaxValue)

		Select Case periodType

			Case PeriodEnum.Year
				Return SafelyAddPeriodToDate(startDate, 12 * periodDuration, PeriodEnum.Month)

			Case PeriodEnum.Quarter
				Return SafelyAddPeriodToDate(startDate, 3 * periodDuration, PeriodEnum.Month)

			Case PeriodEnum.Month
				' Counts whole months between startDate and the limit. If the shift would pass it,
				' control falls through to return the limit. Example: month 3 of the last
				' representable year plus 12 months leaves 9, which is less than 12, so MaxValue
				' is returned.
				Dim CurrentDifference As Integer = ((MaxOrMinValue.Year - startDate.Year) * 12) + (MaxOrMinValue.Month - startDate.Month)

				If Math.Abs(CurrentDifference) >= Math.Abs(periodDuration) Then
					Return startDate.AddMonths(CInt(periodDuration))
				End If

			Case PeriodEnum.Week
				Return SafelyAddPeriodToDate(startDate, 7 * periodDuration, PeriodEnum.Day)

			Case PeriodEnum.Day
				Dim CurrentDifference As TimeSpan = MaxOrMinValue - startDate

				' TimeSpan.Days drops the fractional day, so the room left is counted in whole
				' days.
				If Math.Abs(CurrentDifference.Days) >= Math.Abs(periodDuration) Then
					Return startDate.AddDays(periodDuration)
				End If

			Case PeriodEnum.Hour
				Return SafelyAddPeriodToDate(startDate, 60 * periodDuration, PeriodEnum.Minute)

			Case PeriodEnum.Minute
				Dim CurrentDifference As TimeSpan = MaxOrMinValue - startDate

				' TotalMinutes keeps fractions, so minute shifts are checked against the exact
				' room left.
				If Math.Abs(CurrentDifference.TotalMinutes) >= Math.Abs(periodDuration) Then
					Return startDate.AddMinutes(periodDuration)
				End If

		End Select

		' Reached when the shift would overflow, and for any PeriodEnum value not listed above.
		Return MaxOrMinValue
	End Function

#Region "Get Start of Period"

	''' <summary>
	''' Snaps a moment to the first instant of its period. It throws for a value outside PeriodEnum,
	''' while SafelyAddPeriodToDate clamps instead.
	''' </summary>
	Private Shared Function GetStartOfPeriod(startDate As Date, periodType As PeriodEnum) As Date

		Select Case periodType

			Case PeriodEnum.Minute
				Return GetStartOfMinute(startDate)

			Case PeriodEnum.Hour
				Return GetStartOfHour(startDate)

			Case PeriodEnum.Day
				Return GetStartOfDay(startDate)

			Case PeriodEnum.Week
				Return GetStartOfWeek(startDate)

			Case PeriodEnum.Month
				Return GetStartOfMonth(startDate)

			Case PeriodEnum.Quarter
				Return GetStartOfQuarter(startDate)

			Case PeriodEnum.Year
				Return GetStartOfYear(startDate)

			Case Else
				Throw New InvalidOperationException
		End Select
	End Function

	Private Shared Function GetStartOfMinute(dayAndTime As Date) As Date
		' Rebuilds from midnight plus whole hours and minutes, which drops seconds and anything
		' smaller.
		Return GetStartOfHour(dayAndTime).AddMinutes(dayAndTime.Minute)
	End Function

	Private Shared Function GetStartOfHour(dayAndTime As Date) As Date
		Return GetStartOfDay(dayAndTime).AddHours(dayAndTime.Hour)
	End Function

	Private Shared Function GetStartOfDay(day As Date) As Date
		Return day.Date
	End Function

	Private Shared Function GetStartOfWeek(day As Date) As Date
		' DayOfWeek counts Sunday as 0, so a Wednesday (3) moves back (3 + 6) Mod 7 = 2 days and a
		' Sunday moves back 6, both landing on Monday.
		Return day.AddDays(-((day.DayOfWeek + 6) Mod 7)).Date 'The +6 and Mod 7 are assuming a first day of Monday.
	End Function

	Private Shared Function GetStartOfMonth(day As Date) As Date
		Return New Date(day.Year, day.Month, 1, 0, 0, 0, 0)
	End Function

	Private Shared Function GetStartOfQuarter(day As Date) As Date
		' Month 5 moves back (5 - 1) Mod 3 = 1 month to month 4, then snaps to its first day.
		' Month 12 moves back 2 to month 10.
		Return GetStartOfMonth(day.AddMonths(-((day.Month - 1) Mod 3)))
	End Function

	Private Shared Function GetStartOfYear(day As Date) As Date
		Return New Date(day.Year, 1, 1, 0, 0, 0, 0)
	End Function

#End Region

#Region "Get End of Period"

	''' <summary>
	''' Snaps a moment to the last instant of its period, using the same week and quarter layout as
	''' GetStartOfPeriod.
	''' </summary>
	Private Shared Function GetEndOfPeriod(startDate As Date, periodType As PeriodEnum) As Date

		Select Case periodType

			Case PeriodEnum.Minute
				Return GetEndOfMinute(startDate)

			Case PeriodEnum.Hour
				Return GetEndOfHour(startDate)

			Case PeriodEnum.Day
				Return startDate.EndOfDay

			Case PeriodEnum.Week
				Return GetEndOfWeek(startDate)

			Case PeriodEnum.Month
				Return GetEndOfMonth(startDate)

			Case PeriodEnum.Quarter
				Return GetEndOfQuarter(startDate)

			Case PeriodEnum.Year
				Return GetEndOfYear(startDate)

			Case Else
				Throw New InvalidOperationException
		End Select
	End Function

	Private Shared Function GetEndOfMinute(dayAndTime As Date) As Date
		' The end of a minute or hour is the next boundary minus one tick, the last representable
		' instant before it.
		Dim Result As Date = GetStartOfMinute(dayAndTime)
		Result = Result.AddMinutes(1)
		Return Result.AddTicks(-1)
	End Function

	Private Shared Function GetEndOfHour(dayAndTime As Date) As Date
		Dim Result As Date = GetStartOfHour(dayAndTime)
		Result = Result.AddHours(1)
		Return Result.AddTicks(-1)
	End Function

	Private Shared Function GetEndOfWeek(day As Date) As Date
		Return GetStartOfWeek(day).AddDays(6).EndOfDay
	End Function

	Private Shared Function GetEndOfMonth(day As Date) As Date
		' Month start plus (days in month - 1) days, then EndOfDay. A leap-year February gives day
		' 1 + 28 = day 29.
		Return GetStartOfMonth(day).AddDays(Date.DaysInMonth(day.Year, day.Month) - 1).EndOfDay
	End Function

	Private Shared Function GetEndOfQuarter(day As Date) As Date
		' Two months after the quarter's first month is its last month, whose month end closes the
		' quarter.
		Return GetEndOfMonth(GetStartOfQuarter(day).AddMonths(2))
	End Function

	Private Shared Function GetEndOfYear(day As Date) As Date
		' This end has millisecond precision only, unlike the tick-based minute and hour ends.
		Return New Date(day.Year, 12, 31, 23, 59, 59, 999)
	End Function

#End Region

#Region "Serialise"
	''' <summary>
	''' Nullable fields let Serialise leave settings the DateType ignores as Nothing, and
	''' Deserialise applies only the fields that hold values. DateType and Active are plain fields
	''' and are always written.
	''' </summary>
	Public Structure DateRangePickerStateXmlSerialiser
		Public DateType As DateTypeEnum
		Public Date1 As Date?
		Public Date2 As Date?
		Public IncludeTimeComponent As Boolean?
		Public PeriodInterval As PeriodIntervalEnum?
		Public PeriodDuration As Integer?
		Public PeriodType As PeriodEnum?
		Public Active As Boolean
		Public SecondPeriodDuration As Integer?
		Public SecondPeriodType As PeriodEnum?
		Public SecondPeriodInterval As PeriodIntervalEnum?
	End Structure

	Public Shared Function Serialise(dateRangePickerState As DateRangePickerState) As String

		' Throws on Nothing, which also makes Clone throw on Nothing.
		If dateRangePickerState Is Nothing Then Throw New ArgumentNullException("dateRangePickerState", "The dateRangePickerState cannot be NULL.")

		Dim IsBetweenDates As Boolean = dateRangePickerState.DateType = DateTypeEnum.BetweenDateAndDate
		' Covers every type that reads Date1, including OnOrBeforeDate, which uses it as its end.
		Dim HasStartDate As Boolean = dateRangePickerState.DateType = DateTypeEnum.BetweenDateAndToday Or
			dateRangePickerState.DateType = DateTypeEnum.BetweenTodayAndDate Or
			dateRangePickerState.DateType = DateTypeEnum.OnOrAfterDate Or
			dateRangePickerState.DateType = DateTypeEnum.OnOrBeforeDate Or
			IsBetweenDates
		' Types whose bounds read PeriodDuration. BetweenTwoPeriods also needs the Second
		' settings, which are written further down.
		Dim IsPeriodDuration As Boolean = dateRangePickerState.DateType = DateTypeEnum.LastPeriod Or
			dateRangePickerState.DateType = DateTypeEnum.NextPeriod Or
			dateRangePickerState.DateType = DateTypeEnum.WithinTheLastPeriod Or
			dateRangePickerState.DateType = DateTypeEnum.WithinTheNextPeriod Or
			dateRangePickerState.DateType = DateTypeEnum.BetweenTwoPeriods
		' Every type whose bounds or wording read PeriodType.
		Dim IsPeriodType As Boolean = dateRangePickerState.DateType = DateTypeEnum.ElapsedThisPeriod Or
			dateRangePickerState.DateType = DateTypeEnum.LastPeriod Or
			dateRangePickerState.DateType = DateTypeEnum.NextPeriod Or
			dateRangePickerState.DateType = DateTypeEnum.RemainingThisPeriod Or
			dateRangePickerState.DateType = DateTypeEnum.ThisPeriod Or
			IsPeriodDuration Or
			dateRangePickerState.DateType = DateTypeEnum.BetweenTwoPeriods
		Dim IsBetweenPeriods As Boolean = dateRangePickerState.DateType = DateTypeEnum.BetweenTwoPeriods

		Dim DateRangePickerStateSerialised As New DateRangePickerStateXmlSerialiser
		With DateRangePickerStateSerialised
			.Active = dateRangePickerState.Active
			.DateType = dateRangePickerState.DateType
			' IncludeTimeComponent is kept for both date-based and period-based types, since their
			' bounds read it through GetTimeOrStartOfDay, GetTimeOrEndOfDay or directly.
			If HasStartDate Or IsPeriodType Then .IncludeTimeComponent = dateRangePickerState.IncludeTimeComponent
			If HasStartDate Then .Date1 = dateRangePickerState.Date1
			If IsBetweenDates Then .Date2 = dateRangePickerState.Date2
			If IsPeriodDuration Then .PeriodDuration = dateRangePickerState.PeriodDuration
			If IsPeriodType Then .PeriodType = dateRangePickerState.PeriodType
			If IsBetweenPeriods Then

				' PeriodInterval is read only by BetweenTwoPeriods, so it is written only for that
				' type.
				.PeriodInterval = dateRangePickerState.PeriodInterval
				.SecondPeriodDuration = dateRangePickerState.SecondPeriodDuration
				.SecondPeriodType = dateRangePickerState.SecondPeriodType
				.SecondPeriodInterval = dateRangePickerState.SecondPeriodInterval
			End If

		End With

		Dim serialiser As New XmlSerializer(GetType(DateRangePickerStateXmlSerialiser))
		' Written to a StringWriter, so the XML declaration names UTF-16 encoding.
		Using writer As New StringWriter
			serialiser.Serialize(writer, DateRangePickerStateSerialised)
			Return writer.ToString
		End Using

	End Function
#End Region

#Region "Deserialise"
	Public Shared Function Deserialise(xmlString As String) As DateRangePickerState

		' Rejects empty or whitespace-only text before parsing. Malformed XML is left to the
		' XmlSerializer exception.
		If String.IsNullOrWhiteSpace(xmlString) Then Throw New ArgumentNullException("xmlString", "The xmlString cannot be NULL or empty.")

		Dim SerialisedState As DateRangePickerStateXmlSerialiser
		Dim xmlSerialiser As New XmlSerializer(GetType(DateRangePickerStateXmlSerialiser))
		Using reader As New StringReader(xmlString)
			SerialisedState = CType(xmlSerialiser.Deserialize(reader), DateRangePickerStateXmlSerialiser)
		End Using

		' Values go through the public setters, so each one raises its notices and refreshes
		' warnings. Fields left Nothing keep the constructor defaults, so Date1 and Date2 become
		' the moment of deserialising.
		Dim Result As New DateRangePickerState
		With Result
			.Active = SerialisedState.Active
			.DateType = SerialisedState.DateType
			If SerialisedState.IncludeTimeComponent.HasValue Then .IncludeTimeComponent = SerialisedState.IncludeTimeComponent.Value
			If SerialisedState.Date1.HasValue Then .Date1 = SerialisedState.Date1.Value
			If SerialisedState.Date2.HasValue Then .Date2 = SerialisedState.Date2.Value

			If SerialisedState.PeriodDuration.HasValue Then .PeriodDuration = SerialisedState.PeriodDuration.Value
			If SerialisedState.PeriodType.HasValue Then .PeriodType = SerialisedState.PeriodType.Value
			If SerialisedState.PeriodInterval.HasValue Then .PeriodInterval = SerialisedState.PeriodInterval.Value
			If SerialisedState.SecondPeriodDuration.HasValue Then .SecondPeriodDuration = SerialisedState.SecondPeriodDuration.Value
			If SerialisedState.SecondPeriodType.HasValue Then .SecondPeriodType = SerialisedState.SecondPeriodType.Value
			If SerialisedState.SecondPeriodInterval.HasValue Then .SecondPeriodInterval = SerialisedState.SecondPeriodInterval.Value

		End With

		Return Result

	End Function
#End Region

	''' <summary>
	''' Keeps the clock time when IncludeTimeComponent is set and otherwise cuts to midnight.
	''' StartDate and EndDate use it to widen or narrow bounds to whole days.
	''' </summary>
	Public Function GetTimeOrStartOfDay(inputTime As Date) As DateTime
		If IncludeTimeComponent Then
			Return inputTime
		Else
			Return GetStartOfDay(inputTime)
		End If
	End Function

	''' <summary>
	''' Counterpart for end bounds: it keeps the exact time or extends to EndOfDay of the same date.
	''' </summary>
	Public Function GetTimeOrEndOfDay(inputTime As Date) As DateTime
		If IncludeTimeComponent Then
			Return inputTime
		Else
			Return inputTime.EndOfDay()
		End If
	End Function

	''' <summary>
	''' Runs the base validation first, then refreshes the warning on both friendly text properties.
	''' </summary>
	Public Overrides Sub Validate()
		MyBase.Validate()
		ValidateFriendlyDescriptionAndFriendlyDateRange()

	End Sub

	''' <summary>
	''' Recomputes the only warning this class sets, start after end, and puts the same text on both
	''' friendly descriptors; Nothing clears it. Because it reads StartDate and EndDate, every
	''' setter call performs two full bound calculations.
	''' </summary>
	Private Sub ValidateFriendlyDescriptionAndFriendlyDateRange()

		Dim StartDateToUse As Date? = StartDate, EndDateToUse As Date? = EndDate

		Dim FriendlyDateRangeWarning As String = Nothing

		If StartDateToUse.HasValue AndAlso EndDateToUse.HasValue AndAlso StartDateToUse.Value > EndDateToUse.Value Then
			FriendlyDateRangeWarning = If(
				DateType = DateTypeEnum.ElapsedThisPeriod,
				"Nothing has elapsed this " & PeriodType.ToString,
				"Start Date is after End Date")
		End If

		SetWarning(FriendlyDateRangeDescriptor, FriendlyDateRangeWarning)
		SetWarning(FriendlyDescriptionDescriptor, FriendlyDateRangeWarning)

	End Sub

End Class
