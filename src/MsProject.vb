' Builds a read-only XML view of project data and serializes it. MsProject wraps a data source and
' exposes calendars, tasks, resources and assignments as lists that are rebuilt on every get. Each
' list item wraps one source object and gets a UID from its position after sorting. Assignments
' looks resources up by identifier and reads task and resource UIDs from fresh builds of Tasks and
' Resources, so both lists must sort the same way on every call for the UIDs to match.
' MsProjectExporter turns a finished MsProject into an indented UTF-8 XML string.
Imports System.Globalization
Imports System.Xml.Serialization

<Serializable>
<XmlInclude(GetType(MsProjectWeekday))>
<XmlInclude(GetType(MsProjectException))>
Public Class MsProjectCalendar
	Inherits MsProjectChild(Of IMsProjectCalendarDatasource)

	''' <summary>
	''' The UID is assigned by the caller, which is MsProject.Calendars, from the calendar's
	''' position after sorting by name.
	''' </summary>
	Public Sub New(uniqueIdentifier As Integer, projectcalendar As IMsProjectCalendarDatasource)
		MyBase.New(uniqueIdentifier, projectcalendar)

	End Sub

	Private Sub New()
		MyBase.New(0, Nothing)

	End Sub

	Public Property Name() As String
		Get
			Return MyBase.ProjectChild.Name
		End Get
		Set
			' The property keeps a setter so XmlSerializer writes it, since that serializer skips
			' read-only non-collection properties; every such throwing setter in this file exists
			' for the same reason.
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	<XmlArrayItem("Weekday")>
	Public Property Weekdays() As List(Of MsProjectWeekday)
		Get
			' The seven days are always emitted, Monday through Sunday, with the same default
			' hours, whatever the source calendar holds.
			Return New List(Of MsProjectWeekday) From _
				{
					New MsProjectWeekday(MsProjectWeekday.DayTypeEnum.Monday, Me.GetDefaultWorkingTimes),
					New MsProjectWeekday(MsProjectWeekday.DayTypeEnum.Tuesday, Me.GetDefaultWorkingTimes),
					New MsProjectWeekday(MsProjectWeekday.DayTypeEnum.Wednesday, Me.GetDefaultWorkingTimes),
					New MsProjectWeekday(MsProjectWeekday.DayTypeEnum.Thursday, Me.GetDefaultWorkingTimes),
					New MsProjectWeekday(MsProjectWeekday.DayTypeEnum.Friday, Me.GetDefaultWorkingTimes),
					New MsProjectWeekday(MsProjectWeekday.DayTypeEnum.Saturday, Me.GetDefaultWorkingTimes),
					New MsProjectWeekday(MsProjectWeekday.DayTypeEnum.Sunday, Me.GetDefaultWorkingTimes)
				}
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	<XmlArrayItem(ElementName:="Exception")>
	Public Property Exceptions As List(Of MsProjectException)
		Get
			' Exceptions come out sorted by name, and each is wrapped around its source object
			' rather than copied.
			Return MyBase.ProjectChild.Exceptions.OrderBy(Function(x) x.Name).Select(Function(x) New MsProjectException(x)).ToList
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	''' <summary>
	''' Returns a new array on each call, so no two weekdays share the same time-period objects:
	''' 08:00–12:00 and 13:00–17:00, eight working hours with a one-hour break.
	''' </summary>
	Private Function GetDefaultWorkingTimes() As IEnumerable(Of MsProjectTimePeriod)
		Return New MsProjectTimePeriod() {
					 New MsProjectTimePeriod(TimeSpan.FromHours(8), TimeSpan.FromHours(12)),
					 New MsProjectTimePeriod(TimeSpan.FromHours(13), TimeSpan.FromHours(17))
				 }
	End Function

End Class

<Serializable>
<XmlRoot(ElementName:="Project", Namespace:="http://schemas.microsoft.com/project")>
<XmlInclude(GetType(MsProjectCalendar))>
<XmlInclude(GetType(MsProjectTask))>
<XmlInclude(GetType(MsProjectResource))>
<XmlInclude(GetType(MsProjectAssignment))>
Public Class MsProject

	Public Enum CurrencySymbolPositionEnum
		<XmlEnum("0")>
		NotSpecified = 0
		<XmlEnum("1")>
		Before = 1
		<XmlEnum("2")>
		After = 2
		<XmlEnum("3")>
		BeforeWithSpace = 3
		<XmlEnum("4")>
		AfterWithSpace = 4
	End Enum

	Public Sub New(sourceProject As IMicrosoftProjectDataSource)
		Me.New()
		' Every list property dereferences SourceProject, so a null source is rejected here
		' instead of failing later inside serialization.
		If sourceProject Is Nothing Then
			Throw New ArgumentNullException(NameOf(sourceProject))
		End If
		Me._SourceProject = sourceProject

	End Sub

	Private Sub New()

	End Sub

	Private _SourceProject As IMicrosoftProjectDataSource

	''' <summary>
	''' XmlIgnore keeps the data source itself out of the XML; it is read-only anyway.
	''' </summary>
	<XmlIgnore>
	Public ReadOnly Property SourceProject As IMicrosoftProjectDataSource
		Get
			Return Me._SourceProject
		End Get
	End Property

	Public Property SaveVersion() As Int32
		Get
			Return 14
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	Public Property StartDate() As Date
		Get
			Return SourceProject.StartDate
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	Public Property Name() As String
		Get
			' The source name goes through LeftWithElispis with 508, and ".xml" is then appended.
			Return SourceProject.Name.LeftWithElispis(508) & ".xml"
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	<XmlArrayItem("Calendar")>
	Public Property Calendars() As List(Of MsProjectCalendar)
		Get
			' UIDs are 1-based in name order: calendars named "B" and "A" become A = 1 and B = 2.
			Return SourceProject.Calendars.OrderBy(Function(x) x.Name).Select(Function(x, i) New MsProjectCalendar(i + 1, x)).ToList
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	<XmlArrayItem("Task")>
	Public Property Tasks() As List(Of MsProjectTask)
		Get
			' Tasks are numbered 1..n by Sequence, and each receives this MsProject as its parent.
			Return SourceProject.Tasks.OrderBy(Function(x) x.Sequence) _
										.Select(Function(x, i) New MsProjectTask(i + 1, x, Me)).ToList
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	<XmlArrayItem("Resource")>
	Public Property Resources() As List(Of MsProjectResource)
		Get
			' Duplicates by Identifier collapse to the first one in source order, and the
			' survivors are numbered by name. Source [X(id 5,"Zed"), Y(id 5,"Amy"), Z(id 7,"Bob")]
			' keeps X and Z, so Bob = 1 and Zed = 2.
			Return SourceProject.Resources.GroupBy(Function(x) x.Identifier) _
										  .Select(Function(x) x.First).OrderBy(Function(x) x.Name) _
										  .Select(Function(x, i) New MsProjectResource(i + 1, x)).ToList
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	<XmlArrayItem("Assignment")>
	Public Property Assignments() As List(Of MsProjectAssignment)
		Get
			' Keyed by Identifier. Building this dictionary cannot hit duplicate keys because
			' Resources has already grouped them. Any task resource whose identifier is missing
			' here makes the indexer throw KeyNotFoundException.
			Dim resourceDic As Dictionary(Of Object, MsProjectResource) = Me.Resources.ToDictionary(Function(x) x.Identifier)

			' Tasks with resources yield one pair per resource, in resource UID order. Tasks
			' without resources get a single pair with the empty resource.
			Return (From t In Me.Tasks Where Not (t.ProjectChild.AssignedResources.IsNullOrEmpty) _
							 From r In t.ProjectChild.AssignedResources.OrderBy(Function(x) resourceDic(x.Identifier).UniqueIdentifier) _
							 Select Tuple.Create(t, resourceDic(r.Identifier))).Union _
					(From t In Me.Tasks Where t.ProjectChild.AssignedResources.IsNullOrEmpty _
							Select Tuple.Create(t, MsProjectResource.GetEmptyProjectResource)) _
								 .OrderBy(Function(x) x.Item1.UniqueIdentifier) _
								 .Select(Function(x, i) New MsProjectAssignment(i, x.Item1, x.Item2)).ToList
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property


	Public Property CalendarUID() As Integer
		Get
			' Calendars are sorted by name and numbered from 1, so this is 1 whenever any calendar
			' exists and -1 when there are none.
			Return If(Me.Calendars.FirstOrDefault?.UniqueIdentifier, -1)
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	Public Property CurrencyCode() As String
		Get
			' The value comes from the current region of the machine running the export, not from
			' the project data.
			Return RegionInfo.CurrentRegion.ISOCurrencySymbol
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	Public Property MinutesPerDay() As Integer
		Get
			' 23 hours plus 59 minutes gives 1439.
			Return CInt(TimeSpan.FromHours(23).Add(TimeSpan.FromMinutes(59)).TotalMinutes)
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

End Class

''' <summary>
''' Base for wrapped items: it pairs the position-based UID with the source object. ProjectChild is
''' read-only, so the serializer skips it and only UID reaches the XML.
''' </summary>
Public Class MsProjectChild(Of TProjectChild As IMsProjectChildDataSource)

	Public Sub New(uniqueIdentifier As Integer, projectChild As TProjectChild)
		MyBase.New()
		Me.m_UniqueIdentifier = uniqueIdentifier
		Me._ProjectChild = projectChild

	End Sub

	<XmlElement(ElementName:="UID")>
	Public Property UniqueIdentifier() As Integer
		Get
			Return Me.m_UniqueIdentifier
		End Get
		Set
			Throw New NotSupportedException("Setthing the Property is not supported.")
		End Set
	End Property

	Public ReadOnly Property ProjectChild() As TProjectChild
		Get
			Return Me._ProjectChild
		End Get
	End Property
	Private m_UniqueIdentifier As Integer
	Private _ProjectChild As TProjectChild
End Class

<Serializable>
<XmlRoot(ElementName:="Exception")>
<XmlInclude(GetType(MsProjectTimePeriod))>
Public Class MsProjectException

	''' <summary>
	''' Each XmlEnum maps a member to its numeric text, so these enums serialize as numbers rather
	''' than member names.
	''' </summary>
	Public Enum RepeatType
		<XmlEnum("1")>
		Daily = 1
		<XmlEnum("2")>
		YearlyByDayOfMonth = 2
		<XmlEnum("3")>
		YearlyByPosition = 3
		<XmlEnum("4")>
		MonthlyByDayOfMonth = 4
		<XmlEnum("5")>
		MonthlyByPosition = 5
		<XmlEnum("6")>
		Weekly = 6
		<XmlEnum("7")>
		ByDayCount = 7
		<XmlEnum("8")>
		ByWeekdayCount = 8
		<XmlEnum("9")>
		NoExceptionType = 9
	End Enum

	Public Enum MonthPositionEnum
		<XmlEnum("0")>
		FirstPosition = 0
		<XmlEnum("1")>
		SecondPosition = 1
		<XmlEnum("2")>
		ThirdPosition = 2
		<XmlEnum("3")>
		FourthPosition = 3
		<XmlEnum("4")>
		LastPosition = 4
	End Enum

	Public Enum MonthItemEnum
		<XmlEnum("0")>
		Day = 0
		<XmlEnum("1")>
		Weekday = 1
		<XmlEnum("2")>
		WeekendDay = 2
		<XmlEnum("3")>
		Sunday = 3
		<XmlEnum("4")>
		Monday = 4
		<XmlEnum("5")>
		Tuesday = 5
		<XmlEnum("6")>
		Wednesday = 6
		<XmlEnum("7")>
		Thursday = 7
		<XmlEnum("8")>
		Friday = 8
		<XmlEnum("9")>
		Saturday = 9
	End Enum

	Public Enum MonthEnum
		<XmlEnum("0")>
		Janurary = 0
		<XmlEnum("1")>
		Feburary = 1
		<XmlEnum("2")>
		March = 2
		<XmlEnum("3")>
		April = 3
		<XmlEnum("4")>
		May = 4
		<XmlEnum("5")>
		June = 5
		<XmlEnum("6")>
		July = 6
		<XmlEnum("7")>
		August = 7
		<XmlEnum("8")>
		September = 8
		<XmlEnum("9")>
		October = 9
		<XmlEnum("10")>
		November = 10
		<XmlEnum("11")>
		December = 11
	End Enum

	''' <summary>
	''' This flags enum has no XmlEnum mappings. The read-only DaysOfWeek property is skipped by the
	''' serializer, and DaysOfWeekXml writes the bit sum instead: Monday and Friday give 2 + 32 =
	''' 34.
	''' </summary>
	<Flags>
	Public Enum DaysOfWeekEnum

		None = 0
		Sunday = 1
		Monday = 2
		Tuesday = 4
		Wednesday = 8
		Thursday = 16
		Friday = 32
		Saturday = 64

	End Enum

	Private _ProjectChild As IMsProjectExceptionDataSource

	Public Sub New(exception As IMsProjectExceptionDataSource)
		Me._ProjectChild = exception

	End Sub

	Private Sub New()
		Me.New(Nothing)

	End Sub

	Public ReadOnly Property ProjectChild As IMsProjectExceptionDataSource
		Get
			Return Me._ProjectChild
		End Get
	End Property
	Public Property EnteredByOccurrences() As MsProjectBoolean
		Get
			' RepeatsByCount is wrapped in MsProjectBoolean rather than written as a plain
			' Boolean.
			Return New MsProjectBoolean(Me.ProjectChild.RepeatsByCount)
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	Public Property TimePeriod() As MsProjectTimePeriod
		Get
			' Only the end date's day is kept, and the time is forced to 23:59, so an end on the
			' 5th at 10:30 becomes the 5th at 23:59.
			Dim finish As New Date(Me.ProjectChild.EndDate.Year, Me.ProjectChild.EndDate.Month, Me.ProjectChild.EndDate.Day, 23, 59, 0)
			Return New MsProjectTimePeriod(Me.ProjectChild.StartDate, finish, True)
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	Public Property Name() As String
		Get
			Return Me.ProjectChild.Name
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	Public Property Period() As Integer
		Get
			Return Me.ProjectChild.PeriodSkip
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	Public Property Type As RepeatType
		Get
			Return Me.ProjectChild.RepeatType
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	Public ReadOnly Property DaysOfWeek() As DaysOfWeekEnum
		Get
			Return Me.ProjectChild.DaysOfWeek
		End Get
	End Property

	<XmlElement(ElementName:="DaysOfWeek")>
	Public Property DaysOfWeekXml() As Integer
		Get
			Return CInt(Me.DaysOfWeek)
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	Public Property Occurrances() As Integer
		Get
			Return Me.ProjectChild.RepeatCount
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	Public Property MonthItem() As MonthItemEnum
		Get
			Return Me.ProjectChild.MonthItem
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	Public Property MonthPosition() As Integer
		Get
			' MonthPosition is written as an integer, not through MonthPositionEnum.
			Return CInt(Me.ProjectChild.MonthPosition)
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	Public Property Month() As MonthEnum
		Get
			Return Me.ProjectChild.Month
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	Public Property MonthDay() As Integer
		Get
			Return Me.ProjectChild.MonthDay
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	Public Property DayWorking() As MsProjectBoolean
		Get
			' An exception day is always reported as non-working, whatever the source says.
			Return New MsProjectBoolean(False)
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	Public Property WorkingTimes As MsProjectTimePeriod
		Get
			Dim baseDate As Date = Me.ProjectChild.StartDate
			' Spans the whole of the exception's start day, from 00:00 to 23:59; the end date is
			' ignored.
			Return New MsProjectTimePeriod(New Date(baseDate.Year, baseDate.Month, baseDate.Day, 0, 0, 0), New Date(baseDate.Year, baseDate.Month, baseDate.Day, 23, 59, 0), True)
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

End Class

<Serializable>
Public Class MsProjectAssignment

	''' <summary>
	''' The task and resource are kept as the wrapper objects, so TaskUID and ResourceUID read their
	''' position-based UIDs.
	''' </summary>
	Public Sub New(uniqueIdentifier As Integer, projectTask As MsProjectTask, assignedResource As MsProjectResource)
		Me.New()
		Me.m_UniqueIdentifier = uniqueIdentifier
		Me.m_ProjectTask = projectTask
		Me.m_AssignedResource = assignedResource

	End Sub

	Private Sub New()

	End Sub

	Public Property UID() As Integer
		Get
			Return Me.m_UniqueIdentifier
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	Public Property TaskUID() As Integer
		Get
			Return Me.m_ProjectTask.UniqueIdentifier
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	Public Property ResourceUID() As Integer
		Get
			Return Me.m_AssignedResource.UniqueIdentifier
		End Get
		Set
			Throw New NotSupportedException("Setting the Property is not supported.")
		End Set
	End Property

	Public Property Start() As Date
		Get
			Return Me.m_ProjectTask.Start
		End Get
		Set
			' Unlike most setters in this file, Start, Finish and ActualFinish write through to
			' the wrapped task instead of throwing.
			Me.m_ProjectTask.Start = Value
		End Set
	End Property

	Public Property Finish() As Date
		Get
			Return Me.m_ProjectTask.Finish
		End Get
		Set
			Me.m_ProjectTask.Finish = Value
		End Set
	End Property

	Public Property ActualFinish() As Date?
		Get
			' An actual finish is reported only for tasks at exactly 100 percent complete;
			' otherwise it is Nothing.
			If Me.m_ProjectTask.ProjectChild.PercentComplete = 100 Then
				Return Me.m_ProjectTask.ActualFinish
			End If
			Return Nothing
		End Get
		Set
			' Assigning Nothing leaves the task's actual finish unchanged.
			If Value.HasValue Then
				Me.m_ProjectTask.ActualFinish = Value.Value
			End If
		End Set
	End Property
	Private ReadOnly m_AssignedResource As MsProjectResource
	Private ReadOnly m_ProjectTask As MsProjectTask
	Private m_UniqueIdentifier As Integer

End Class

Public Class MsProjectExporter

	''' <summary>
	''' Every list getter runs during this call. Assignments alone builds Resources once and Tasks
	''' twice, so the data sources are enumerated several times per export.
	''' </summary>
	Public Function ExportProjectToXml(msProject As MsProject) As String

		Using ms As New IO.MemoryStream

			Dim xw As New Xml.XmlWriterSettings With
			{
				.Indent = True,
				.OmitXmlDeclaration = False,
				.Encoding = Text.Encoding.UTF8
			}

			Using xmlw As Xml.XmlWriter = Xml.XmlWriter.Create(ms, xw)
				' The serializer is created for the runtime type of the argument, so the root
				' element comes from that type's XmlRoot.
				Dim xmls As Xml.Serialization.XmlSerializer = New Xml.Serialization.XmlSerializer(msProject.GetType)
				Dim xmlns As Xml.Serialization.XmlSerializerNamespaces = New Xml.Serialization.XmlSerializerNamespaces()
				' An empty prefix/namespace pair stops XmlSerializer from adding its default xsi
				' and xsd namespace declarations to the root.
				xmlns.Add(String.Empty, String.Empty)
				xmls.Serialize(xmlw, msProject, xmlns)
			End Using

			' The writer has already been disposed, which flushes it, so rewinding now lets the
			' reader see the complete output. Reading before that dispose could return a truncated
			' document.
			ms.Position = 0

			' The writer's UTF-8 encoding puts a byte-order mark first, and StreamReader detects
			' it, so the returned string starts at the XML declaration.
			Using sr As IO.StreamReader = New IO.StreamReader(ms)
				Return sr.ReadToEnd
			End Using

		End Using

	End Function

End Class
