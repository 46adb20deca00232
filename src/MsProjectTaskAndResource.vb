' Presents project tasks, resources, calendar time periods, weekdays and predecessor links as
' objects that XmlSerializer writes as XML. Task and resource values are read live from the data
' source held by the MsProjectChild base; the other values are constants. Every setter throws
' NotSupportedException, so these types can be written to XML but reading XML back into them
' fails. A task's Predecessors property matches each predecessor entry to a sibling task in the
' owning project by Sequence. It wraps each match in MsProjectPredcessorLink, which writes that
' sibling's UniqueIdentifier.
Imports System.ComponentModel
Imports System.Text
Imports System.Xml.Serialization


#Region "Tasks"

<System.Serializable()> _
<System.Xml.Serialization.XmlInclude(GetType(MsProjectPredcessorLink))> _
Public Class MsProjectTask
  Inherits MsProjectChild(Of IMsProjectTaskDataSource)
#Region "Construction"
  ''' <summary>
  ''' The owning project is kept only so that Predecessors can find sibling tasks. The identifier
  ''' becomes UniqueIdentifier, which ID returns unchanged.
  ''' </summary>
  Public Sub New(uniqueIdentifier As Integer, projectTask As IMsProjectTaskDataSource, owningProject As MsProject)
    MyBase.New(uniqueIdentifier, projectTask)
    m_OwningProject = owningProject
  End Sub

  ''' <summary>
  ''' Gives the type the parameterless constructor that XmlSerializer needs. An instance built this
  ''' way has no data source and no owning project.
  ''' </summary>
  Private Sub New()
    MyBase.New(0, Nothing)
  End Sub
#End Region

  Public Property Name() As String
    Get
      Return Me.ProjectChild.Name
    End Get
    Set(ByVal value As String)
      ' The setter exists only so XmlSerializer treats Name as a read/write property and writes
      ' it. Any attempt to assign it, including during deserialization, throws.
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  Public Property ID() As Integer
    Get
      Return Me.UniqueIdentifier
    End Get
    Set(ByVal value As Integer)
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  Public Property Start() As DateTime
    Get
      Return Me.ProjectChild.Start
    End Get
    Set(ByVal value As DateTime)
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  Public Property Finish() As DateTime
    Get
      ' Keeps only the calendar day of the source Finish and sets the time to 23:59:00. For
      ' example, a finish at 08:15 is written as 23:59 on that same day, so the task covers its
      ' whole last day.
      Return New DateTime(Me.ProjectChild.Finish.Year, Me.ProjectChild.Finish.Month, Me.ProjectChild.Finish.Day, 23, 59, 0)
    End Get
    Set(ByVal value As DateTime)
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  Public Property ActualFinish() As DateTime
    Get
      ' Reads the data source's Finish, not a separate actual value, so ActualFinish always equals
      ' Finish.
      Return New DateTime(Me.ProjectChild.Finish.Year, Me.ProjectChild.Finish.Month, Me.ProjectChild.Finish.Day, 23, 59, 0)
    End Get
    Set(ByVal value As DateTime)
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  ''' <summary>
  ''' XmlElement on a list writes each link as a repeated PredecessorLink element directly inside
  ''' the task, with no wrapping element.
  ''' </summary>
  <XmlElement(ElementName:="PredecessorLink")> _
  Public Property Predecessors() As List(Of MsProjectPredcessorLink)
    Get
      ' The lookup is rebuilt on every read from all tasks in the owning project. ToDictionary
      ' throws ArgumentException if two tasks share a Sequence.
      Dim dictionary = m_OwningProject.Tasks.ToDictionary(Function(x) x.ProjectChild.Sequence)
      ' Indexing the dictionary throws KeyNotFoundException when a predecessor's Sequence matches
      ' no task in the owning project.
      Return (From item In Me.ProjectChild.Predecessors
              Select dictionary(item.Sequence)).Select( _
                 Function(x) New MsProjectPredcessorLink(x)).ToList()
    End Get
    Set(value As List(Of MsProjectPredcessorLink))
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  Public Property Active() As MsProjectBoolean
    Get
      Return New MsProjectBoolean(Me.ProjectChild.IsActive)
    End Get
    Set(ByVal value As MsProjectBoolean)
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  Public Property OutlineNumber() As Integer
    Get
      ' Constant, together with OutlineLevel. Every task is written at the top level, so the
      ' output is a flat list with no summary hierarchy.
      Return 1
    End Get
    Set(value As Integer)
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  Public Property FixedCostAccrual() As Integer
    Get
      Return 3
    End Get
    Set(value As Integer)
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  Public Property OutlineLevel() As Integer
    Get
      Return 1
    End Get
    Set(value As Integer)
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  Public Property CalendarUID() As Integer
    Get
      Return -1
    End Get
    Set(value As Integer)
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  Public Property IgnoreResourceCalendar() As MsProjectBoolean
    Get
      Return New MsProjectBoolean(True)
    End Get
    Set(value As MsProjectBoolean)
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  Public Property Manual() As MsProjectBoolean
    Get
      Return New MsProjectBoolean(True)
    End Get
    Set(value As MsProjectBoolean)
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  Public Property IsNull() As MsProjectBoolean
    Get
      Return New MsProjectBoolean(False)
    End Get
    Set(value As MsProjectBoolean)
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  Private ReadOnly m_OwningProject As MsProject

  ''' <summary>
  ''' XmlEnum makes the serializer write the quoted numeric text instead of the member name. For
  ''' example, FixedDuration is written as "1".
  ''' </summary>
  Public Enum TaskType
    <XmlEnum("0")> FixedUnits = 0
    <XmlEnum("1")> FixedDuration = 1
    <XmlEnum("2")> FixedWork = 2
  End Enum

  ''' <summary>
  ''' The values are not contiguous, and each member's XmlEnum text matches its numeric value. Any
  ''' added member needs both set the same way.
  ''' </summary>
  Public Enum DurationFormatEnum
    <XmlEnum("3")> Minutes = 3
    <XmlEnum("4")> ElapsedMinutes = 4
    <XmlEnum("5")> Hours = 5
    <XmlEnum("6")> ElapsedHours = 6
    <XmlEnum("7")> Days = 7
    <XmlEnum("8")> ElapsedDays = 8
    <XmlEnum("9")> Weeks = 9
    <XmlEnum("10")> ElapsedWeeks = 10
    <XmlEnum("11")> Months = 11
    <XmlEnum("12")> ElapsedMonths = 12
    <XmlEnum("19")> Percent = 19
    <XmlEnum("20")> ElaspedPercent = 20
    <XmlEnum("21")> Null1 = 21
    <XmlEnum("35")> EstimatedMinutes = 35
    <XmlEnum("36")> EstimatedElapsedMinutes = 36
    <XmlEnum("37")> EstimatedHours = 37
    <XmlEnum("38")> EstimatedElapsedHours = 38
    <XmlEnum("39")> EstimatedDays = 39
    <XmlEnum("40")> EstimatedElapsedDays = 40
    <XmlEnum("41")> EstimatedWeeks = 41
    <XmlEnum("42")> EstimatedElapsedWeeks = 42
    <XmlEnum("43")> EstimatedMonths = 43
    <XmlEnum("44")> EstimatedElapsedMonths = 44
    <XmlEnum("51")> EstimatedPercent = 51
    <XmlEnum("52")> EstimatedElapsedPercent = 52
    <XmlEnum("53")> Null2 = 53
  End Enum
End Class

#End Region

#Region "Resources"

<System.Serializable()> _
Public Class MsProjectResource
  Inherits MsProjectChild(Of IMsProjectResourceDataSource)

  Public Sub New(ByVal identifier As Integer, ByVal resource As IMsProjectResourceDataSource)
    MyBase.New(identifier, resource)
  End Sub

  Private Sub New()
    MyBase.New(0, Nothing)
  End Sub

  ''' <summary>
  ''' Builds a placeholder resource whose UniqueIdentifier and data-source Identifier are the same
  ''' constant. Callers can recognise the placeholder by comparing against that constant.
  ''' </summary>
  Public Shared Function GetEmptyProjectResource() As MsProjectResource
    Return New MsProjectResource(EmptyProjectResource.EMPTY_PROJECT_RESOUCE_IDENTIFIER,
                                 New EmptyProjectResource())
  End Function

  Public Enum ResourceType
    <XmlEnum("0")> Material = 0
    <XmlEnum("1")> Work = 1
    <XmlEnum("2")> CostResource = 2
  End Enum

  Private Class EmptyProjectResource
    Implements IMsProjectResourceDataSource
    ''' <summary>
    ''' Used both as the wrapper's unique identifier and as the value returned by Identifier.
    ''' </summary>
    Public Const EMPTY_PROJECT_RESOUCE_IDENTIFIER As Integer = -65535

    Public ReadOnly Property Name() As String Implements IMsProjectResourceDataSource.Name
      Get
        Return "Empty Project"
      End Get
    End Property

    Public ReadOnly Property Identifier() As Object Implements IMsProjectResourceDataSource.Identifier
      Get
        Return EMPTY_PROJECT_RESOUCE_IDENTIFIER
      End Get
    End Property
  End Class

#Region "Resource Generated Properties"

  ''' <summary>
  ''' Identifier is typed as Object, and XmlIgnore keeps it out of the XML output.
  ''' </summary>
  <XmlIgnore()> _
  Public ReadOnly Property Identifier() As Object
    Get
      Return Me.ProjectChild.Identifier
    End Get
  End Property

  Public Property ID() As Integer
    Get
      Return Me.UniqueIdentifier
    End Get
    Set(value As Integer)
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  Public Property Name() As String
    Get
      Return Me.ProjectChild.Name
    End Get
    Set(value As String)
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  Public Property Initials() As String
    Get
      ' Appends every uppercase character of the name in order. For example, "Project Manager"
      ' gives "PM", and a name with no capitals gives an empty string. The 56 is only the starting
      ' capacity, not a limit.
      Dim initialsBuilder = New StringBuilder(56)
      Me.ProjectChild.Name.ToCharArray().Where(Function(x) Char.IsUpper(x)) _
        .ToList().ForEach(Sub(x) initialsBuilder.Append(x))
      Return initialsBuilder.ToString()
    End Get
    Set(value As String)
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

#End Region
End Class


#End Region

#Region "TimePeriods"
<Serializable()>
Public Class MsProjectTimePeriod

#Region "Construction"
  ''' <summary>
  ''' Uses only the Hours, Minutes and Seconds of each TimeSpan, placed on day 0001-01-01. The Days
  ''' part is dropped: a TimeSpan of 24 hours has Hours 0, so it is written as 00:00:00. A negative
  ''' TimeSpan gives negative parts, which makes the DateTime constructor throw.
  ''' </summary>
  Public Sub New(fromTime As TimeSpan, toTime As TimeSpan)
    Me.New(New DateTime(1, 1, 1, fromTime.Hours, fromTime.Minutes, fromTime.Seconds),
           New DateTime(1, 1, 1, toTime.Hours, toTime.Minutes, toTime.Seconds), False)
  End Sub

  Public Sub New(fromDate As DateTime, toDate As DateTime, useDate As Boolean)
    Me.New()
    m_FromDate = fromDate
    m_ToDate = toDate
    m_UseDate = useDate
  End Sub

  Private Sub New()
  End Sub
#End Region

  ''' <summary>
  ''' Chooses the output form of both dates. False writes only the time, and True writes the date
  ''' and time.
  ''' </summary>
  Private ReadOnly m_UseDate As Boolean
  Private m_FromDate As DateTime
  Private m_ToDate As DateTime

  Public Property FromDate() As String
    Get
      Return ConvertDateTimeForXml(m_FromDate)
    End Get
    Set(value As String)
      Throw New NotSupportedException("Setting the Property is not supported.")
    End Set
  End Property

  Public Property ToDate() As String
    Get
      Return ConvertDateTimeForXml(m_ToDate)
    End Get
    Set(value As String)
      Throw New NotSupportedException("Setting the Property is not supported.")
    End Set
  End Property

  ''' <summary>
  ''' The backslashes make the separators literal, so the culture's time separator cannot replace
  ''' the colon. For example, 9:05 is written as "09:05:00", or as "0001-01-01T09:05:00" when
  ''' m_UseDate is True.
  ''' </summary>
  Private Function ConvertDateTimeForXml(dateTime As DateTime) As String
    If m_UseDate = False Then
      Return dateTime.ToString("HH\:mm\:ss")
    End If
    Return dateTime.ToString("yyyy\-MM\-dd\THH\:mm\:ss")
  End Function
End Class

#End Region

#Region "WeekDays"

<System.Serializable()> _
<XmlRoot("Weekday")> _
<XmlInclude(GetType(MsProjectTimePeriod))> _
Public Class MsProjectWeekday

  ''' <summary>
  ''' Builds a non-working day: DayWorking is False and there are no working periods.
  ''' </summary>
  Public Sub New(ByVal dayType As DayTypeEnum)
    Me.New(dayType, Enumerable.Empty(Of MsProjectTimePeriod)(), False)
  End Sub

  Public Sub New(ByVal dayType As DayTypeEnum,
                 ByVal workingTimes As IEnumerable(Of MsProjectTimePeriod))
    ' The private constructor runs first and marks the day as working. An empty sequence is then
    ' rejected, so a working day always has at least one period.
    Me.New(dayType, workingTimes, True)
    If (workingTimes.IsNullOrEmpty()) Then
      Throw New ArgumentException("workingTimes cannot be empty or null.", "workingTimes")
    End If
  End Sub

  Private Sub New(ByVal dayType As DayTypeEnum,
                  ByVal workingTimes As IEnumerable(Of MsProjectTimePeriod),
                  ByVal workingDay As Boolean)
    Me.New()
    Me.m_DayType = dayType
    Me.m_DayWorking = New MsProjectBoolean(workingDay)
    ' ToList copies the periods into a new list. Later changes to the caller's collection do not
    ' affect this weekday, and a lazy sequence is enumerated only once, here.
    Me.m_WorkingTimes = workingTimes.ToList()
  End Sub

  Private Sub New()
  End Sub

  Public Property DayType() As DayTypeEnum
    Get
      Return Me.m_DayType
    End Get
    Set(ByVal value As DayTypeEnum)
      Throw New NotSupportedException("Setting the Property is not supported.")
    End Set
  End Property
  Private m_DayType As DayTypeEnum

  Public Property DayWorking() As MsProjectBoolean
    Get
      Return Me.m_DayWorking
    End Get
    Set(ByVal value As MsProjectBoolean)
      Throw New NotSupportedException("Setting the Property is not supported.")
    End Set
  End Property
  Private m_DayWorking As MsProjectBoolean

  ''' <summary>
  ''' Each period is written as a WorkingTime element inside the WorkingTimes element.
  ''' </summary>
  <XmlArrayItem(ElementName:="WorkingTime")>
  Public Property WorkingTimes() As List(Of MsProjectTimePeriod)
    Get
      Return Me.m_WorkingTimes
    End Get
    Set(ByVal value As List(Of MsProjectTimePeriod))
      Throw New NotSupportedException("Setting the Property is not supported.")
    End Set
  End Property
  Private m_WorkingTimes As List(Of MsProjectTimePeriod)

  ''' <summary>
  ''' Days are numbered from Sunday = 1 to Saturday = 7, with 0 for exception days. System.DayOfWeek
  ''' numbers Sunday as 0, so a conversion from it needs to add 1.
  ''' </summary>
  Public Enum DayTypeEnum
    <XmlEnum("0")> [Exception] = 0
    <XmlEnum("1")> Sunday = 1
    <XmlEnum("2")> Monday = 2
    <XmlEnum("3")> Tuesday = 3
    <XmlEnum("4")> Wednesday = 4
    <XmlEnum("5")> Thursday = 5
    <XmlEnum("6")> Friday = 6
    <XmlEnum("7")> Saturday = 7
  End Enum
End Class

#End Region

<System.Serializable()> _
Public Class MsProjectPredcessorLink

#Region "Container"
  ''' <summary>
  ''' Only the predecessor task is stored. PredecessorUID reads that task's UniqueIdentifier on each
  ''' call.
  ''' </summary>
  Public Sub New(predecessor As MsProjectTask)
    Me.New()
    m_Predecessor = predecessor
  End Sub

  Private Sub New()
  End Sub

  Private m_Predecessor As MsProjectTask
#End Region

  Public Property PredecessorUID() As Integer
    Get
      Return m_Predecessor.UniqueIdentifier
    End Get
    Set(value As Integer)
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  Public Property Type() As PredecessorLink
    Get
      ' Every link is written as finish-to-start with a lag of 0 expressed in days. The data
      ' source's link kind and lag are not consulted.
      Return PredecessorLink.FinishToStart
    End Get
    Set(value As PredecessorLink)
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  Public Property LinkLag() As Integer
    Get
      Return 0
    End Get
    Set(value As Integer)
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  Public Property LagFormat() As MsProjectTask.DurationFormatEnum
    Get
      Return MsProjectTask.DurationFormatEnum.Days
    End Get
    Set(value As MsProjectTask.DurationFormatEnum)
      Throw New NotSupportedException("Setthing the Property is not supported.")
    End Set
  End Property

  ''' <summary>
  ''' The members have no explicit values, so they are numbered 0 to 3 in declaration order, which
  ''' matches their XmlEnum text. Reordering them would change the numbers but not the text written.
  ''' </summary>
  Public Enum PredecessorLink
    <XmlEnum("0")> FinishToFinish
    <XmlEnum("1")> FinishToStart
    <XmlEnum("2")> StartToFinish
    <XmlEnum("3")> StartToStart
  End Enum
End Class
