' Represents one row of the ProcessorState table, which holds the stored settings and run status
' of a polling processor, and maps it to and from SQL through the base entity's builder pattern.
' The shared Load method first checks that the table exists, then uses GetLoadBuilder to fill
' backing fields directly from columns, converting stored UTC times to local time. GetSaveBuilder
' writes the editable columns back as UTC, but only for rows that already exist, because both
' creating and deleting throw. Setters raise change notifications keyed by the shared descriptors,
' and they also notify the derived description properties that depend on the changed value.
' StatusTimingInformation is a cached, time-relative text built from Status, the last run times
' and the polling interval, and it is reset whenever Status changes or
' ClearStatusTimingInformation is called.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Text
''' <summary>
''' Derived state classes can reuse GetLoadBuilder with their own type argument, and can override
''' Reload and UpdateHostMachineNameIfSupported.
''' </summary>
Public Class CsServiceIterationProcessorState
    Inherits BusinessEntityBaseWithSavePattern
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Used by DatabaseTableName and GetLoadBuilder, but the existence check in Load names
    ''' [dbo].[ProcessorState] in its own literal, so renaming the table means changing both places.
    ''' </summary>
    Public Const THREAD_STATE_DATABASE_TABLE As String = "ProcessorState"
    ''' <summary>
    ''' Each descriptor is built from a lambda selecting one property and is the key used in
    ''' OnPropertyChanged calls, in load column mappings and in save column mappings, so a property
    ''' and its descriptor must stay paired.
    ''' </summary>
    Public Shared ReadOnly IDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, Integer)(Function(ts) ts.ID)
    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, String)(Function(ts) ts.Name)
    Public Shared ReadOnly EnabledDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, Boolean)(Function(ts) ts.Enabled)
    Public Shared ReadOnly PollingIntervalDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, Integer)(Function(ts) ts.PollingInterval)
    Public Shared ReadOnly StatusDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, ThreadStatusEnum)(Function(ts) ts.Status)
    Public Shared ReadOnly LastStartedDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, Nullable(Of DateTime))(Function(ts) ts.LastStarted)
    Public Shared ReadOnly LastCompletedDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, Nullable(Of DateTime))(Function(ts) ts.LastCompleted)
    Public Shared ReadOnly LastDurationDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, Nullable(Of Integer))(Function(ts) ts.LastDuration)
    Public Shared ReadOnly StartDelayDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, Integer)(Function(ts) ts.StartDelay)
    Public Shared ReadOnly LogFileThreadStateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, LogFileTheadStatEnum)(Function(ts) ts.LogFileThreadState)
    Public Shared ReadOnly StatusDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, String)(Function(ts) ts.StatusDescription)
    Public Shared ReadOnly PollingIntervalDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, String)(Function(ts) ts.PollingIntervalDescription)
    Public Shared StatusTimingInformationDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, String)(Function(ts) ts.StatusTimingInformation)
    Public Shared LastDurationDescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, String)(Function(ts) ts.LastDurationDescription)

    ''' <summary>
    ''' The data key holds only the ID, so identity in the data context and the primary key in saves
    ''' both rest on this single integer.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim dataKey As New DataKey(Of Integer)
        dataKey.Element1 = dataKey.GetNewElement(Of Integer)(IDDescriptor, Me.ID)
        Return dataKey
    End Function

    Private m_ID As Nullable(Of Integer)
    ''' <summary>
    ''' The ID of the ThreadState
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public ReadOnly Property ID As Integer
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            ' The ID is read once from the data key and then cached; an entity whose key is not
            ' yet initialised caches 0 and keeps returning 0 even if a key is set later.
            If Not m_ID.HasValue Then
                m_ID = If(Me.IsDataKeyInitialised, Me.GetDataKey(Of Integer).Element1.Value, 0)

            End If
            Return m_ID.Value
        End Get
    End Property

    Dim m_Name As String
    ''' <summary>
    ''' Returns whatever entities of this type the shared DataContext currently holds; it performs
    ''' no database query of its own.
    ''' </summary>
    Public Shared ReadOnly Property GetProcessorStatesFromDataContext As List(Of CsServiceIterationProcessorState)
        Get
            Return DataContext.GetEntities(Of CsServiceIterationProcessorState)()
        End Get
    End Property
    ''' <summary>
    ''' The name of the Thread
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50)>
    Public ReadOnly Property Name As String
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_Name
        End Get
    End Property

    ''' <summary>
    ''' New instances start enabled with a 60 second polling interval until a load overwrites the
    ''' backing fields.
    ''' </summary>
    Private m_Enabled As Boolean = True
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property Enabled As Boolean
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_Enabled
        End Get
        Set(value As Boolean)
            If Not Equals(value, m_Enabled) Then
                OnPropertyChanging()
                m_Enabled = value
                OnPropertyChanged(EnabledDescriptor)
            End If
        End Set
    End Property

    Private m_PollingInterval As Integer = 60
    ''' <summary>
    ''' The polling interval in seconds (how often the thread provider will look for a work item in seconds)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int, MinInteger:=5, MaxInteger:=200000)>
    Public Property PollingInterval As Integer
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_PollingInterval
        End Get
        Set(value As Integer)
            ' The attribute limits the value to 5 through 200000 seconds, and
            ' ValidateIntegerProperty is called only after the new value has already been stored
            ' in the field.
            If Not Equals(value, m_PollingInterval) Then
                OnPropertyChanging()
                m_PollingInterval = value
                ValidateIntegerProperty(PollingIntervalDescriptor, m_PollingInterval)
                OnPropertyChanged(PollingIntervalDescriptor)
                ' PollingIntervalDescription is derived from this value, so listeners are told
                ' that it has changed as well.
                OnPropertyChanged(PollingIntervalDescriptionDescriptor)
            End If
        End Set
    End Property

    Private m_Status As ThreadStatusEnum
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property Status As ThreadStatusEnum
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_Status
        End Get
        Set(value As ThreadStatusEnum)
            If Not Equals(value, m_Status) Then
                OnPropertyChanging()
                m_Status = value
                OnPropertyChanged(StatusDescriptor)
                OnPropertyChanged(StatusDescriptionDescriptor)
                ' Dropping the cached timing text forces StatusTimingInformation to rebuild it on
                ' its next read, because the text is worded differently for each status.
                m_StatusTimingInformation = Nothing
                OnPropertyChanged(StatusTimingInformationDescriptor)
            End If
        End Set
    End Property

    Private m_LastStarted As Nullable(Of DateTime)
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="LastStartedUTC", IsNullable:=True)>
    Public Property LastStarted As Nullable(Of DateTime)
        Get
            Return m_LastStarted
        End Get
        Set(value As Nullable(Of DateTime))
            ' Equals on two Nullable values treats two Nothing values as equal, so assigning
            ' Nothing to an already empty value raises no notification.
            If Not Equals(value, m_LastStarted) Then
                OnPropertyChanging()
                m_LastStarted = value
                OnPropertyChanged(LastStartedDescriptor)
            End If
        End Set
    End Property

    Private m_LastCompleted As Nullable(Of DateTime)
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="LastCompletedUTC", IsNullable:=True)>
    Public Property LastCompleted As Nullable(Of DateTime)
        Get
            Return m_LastCompleted
        End Get
        Set(value As Nullable(Of DateTime))
            If Not Equals(value, m_LastCompleted) Then
                OnPropertyChanging()
                m_LastCompleted = value
                OnPropertyChanged(LastCompletedDescriptor)
            End If
        End Set
    End Property

    Private m_LastDuration As Nullable(Of Integer)
    ''' <summary>
    ''' The number of seconds it took to complete the last run
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property LastDuration As Nullable(Of Integer)
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_LastDuration
        End Get
        Set(value As Nullable(Of Integer))
            If Not Equals(value, m_LastDuration) Then
                OnPropertyChanging()
                m_LastDuration = value
                OnPropertyChanged(LastDurationDescriptor)
                ' LastDurationDescription is computed from this value, so it is notified alongside
                ' it.
                OnPropertyChanged(LastDurationDescriptionDescriptor)
            End If
        End Set
    End Property

    Private m_StartDelay As Integer
    ''' <summary>
    ''' The delay in seconds the Processor should wait before starting the next iteration.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property StartDelay As Integer
        <System.Diagnostics.DebuggerStepThrough()>
        Get
            Return m_StartDelay
        End Get
        Set(value As Integer)
            If Not Equals(value, m_StartDelay) Then
                OnPropertyChanging()
                m_StartDelay = value
                OnPropertyChanged(StartDelayDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Flags controlling the log file output of a Thread
    ''' </summary>
    <Flags()>
    Public Enum LogFileTheadStatEnum
        ''' <summary>
        ''' Use Global Default
        ''' </summary>
        UseGlobalDefault = 0

        ''' <summary>
        ''' Do not write log files for this Thread.
        ''' </summary>
        Off = 1

        ''' <summary>
        ''' Write TraceEntries
        ''' </summary>
        <Description("Write Trace Entries")>
        TraceOn = 2

        ''' <summary>
        ''' Write WarningEntries
        ''' </summary>
        <Description("Write Warnings Entries")>
        WarningOn = 4

        ''' <summary>
        ''' Write TraceEntries and WarningEntries.
        ''' </summary>
        <Description("Write Trace and Warning Entries")>
        TraceWarningOn = 6
    End Enum

    ''' <summary>
    ''' The enum is a flags set, so values combine by bitwise Or: TraceOn (2) Or WarningOn (4) gives
    ''' 6, which is TraceWarningOn, while 0 means the global default.
    ''' </summary>
    Private m_LogFileThreadState As LogFileTheadStatEnum
    ''' <summary>
    ''' Control Logging behavior for this ThreadState
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property LogFileThreadState As LogFileTheadStatEnum
        Get
            Return m_LogFileThreadState
        End Get
        Set(value As LogFileTheadStatEnum)
            If Not Equals(value, m_LogFileThreadState) Then
                m_LogFileThreadState = value
                OnPropertyChanged(LogFileThreadStateDescriptor)
            End If
        End Set
    End Property
    Public Property PreventPersistence As Boolean
    ''' <summary>
    ''' The state of the Thread
    ''' </summary>
    Public Enum ThreadStatusEnum
        ''' <summary>
        ''' These numbers are what the Status column stores and what GetLoadBuilder casts back, so
        ''' renumbering them would change the meaning of rows already saved.
        ''' </summary>
        Stopped = 0
        Idle = 1
        Processing = 2
        Disabled = 3
    End Enum

    ''' <summary>
    ''' At the largest allowed interval of 200000 seconds this gives 200,000,000 ms, which still
    ''' fits in an Integer.
    ''' </summary>
    Public ReadOnly Property PollingIntervalInMiliseconds As Integer
        Get
            Return PollingInterval * 1000
        End Get
    End Property

    Public ReadOnly Property StartDelayInMiliseconds As Integer
        Get
            ' A delay of zero or less becomes a 100 ms pause rather than none; for example, 0
            ' gives 100 ms and 5 gives 5000 ms.
            Return If(StartDelay >= 1, StartDelay * 1000, 100)
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property StatusDescription As String
        Get
            Return Status.ToString
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property PollingIntervalDescription As String
        Get
            ' Whole days are folded into the hours, so 90000 s shows "25h:00m:00s"; e.g. 3725 s
            ' shows "1h:02m:05s".
            Dim durationSpan As TimeSpan = TimeSpan.FromMilliseconds(PollingIntervalInMiliseconds)
            Dim result As String = String.Format("{0}h:{1:D2}m:{2:D2}s", durationSpan.Days * 24 + durationSpan.Hours, durationSpan.Minutes, durationSpan.Seconds)
            Return result
        End Get
    End Property

    Private m_StatusTimingInformation As String = Nothing
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property StatusTimingInformation As String
        Get
            ' The text is computed against the current clock only on the first read after a reset,
            ' so it goes stale until Status changes or ClearStatusTimingInformation is called.
            If m_StatusTimingInformation Is Nothing Then
                m_StatusTimingInformation = GetStatusTimingInformation()
            End If
            Return m_StatusTimingInformation
        End Get
    End Property

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property LastDurationDescription As String
        Get
            ' No prefix or suffix is added, and an empty LastDuration counts as 0 seconds, so it
            ' reads "0 Seconds " with a trailing space; for example, 3725 gives "1 Hours 2 Minutes
            ' 5 Seconds ".
            Return TimeSpanToFriendlyTime(New TimeSpan(0, 0, LastDuration.GetValueOrDefault), False)
        End Get
    End Property

    ''' <summary>
    ''' Lets a caller force StatusTimingInformation to be rebuilt, for example to refresh the
    ''' countdown, without changing Status.
    ''' </summary>
    Public Sub ClearStatusTimingInformation()
        m_StatusTimingInformation = Nothing
    End Sub

    Private Function GetStatusTimingInformation() As String
        Dim sb As New StringBuilder()

        Select Case Me.Status
            Case ThreadStatusEnum.Idle
                If LastCompleted.HasValue Then
                    ' The next run is due one polling interval after the last completion; for
                    ' example, if the run completed at 10:00:00 with a 60 s interval and it is now
                    ' 10:00:20, the text reads "In 40 Seconds " and gives 10:01:00 as the time.
                    Dim UTCNextRunDateTime As DateTime = LastCompleted.GetValueOrDefault.Add(New TimeSpan(0, 0, 0, 0, PollingIntervalInMiliseconds))
                    Dim timeToNextRun As TimeSpan = UTCNextRunDateTime.Subtract(DateTime.Now)
                    sb.Append("Next Iteration in: <TimeToNextRun> at: <NextRunTime>")
                    ' The text is appended with placeholders first and each one is then replaced
                    ' in turn; "{0:F}" prints the full long date and time in the current culture.
                    sb.Replace("<NextRunTime>", String.Format("{0:F}", UTCNextRunDateTime))
                    sb.Replace("<TimeToNextRun>", TimeSpanToFriendlyTime(timeToNextRun))
                Else
                    sb.Append("Idle")
                End If
            Case ThreadStatusEnum.Processing
                'This has been running since x Estimated completion at y
                Dim estimatedCompleteTime As DateTime = LastStarted.GetValueOrDefault.Add(New TimeSpan(0, 0, 0, LastDuration.GetValueOrDefault))
                Dim timeToEstimatedCompleteTime As TimeSpan = estimatedCompleteTime.Subtract(DateTime.Now)
                sb.Append("Iteration has been running since: <LastStartTime> Estimated completion in: <TimeToEstimatedCompleteTime> at: <EstimatedCompleteTime>")
                sb.Replace("<LastStartTime>", String.Format("{0:F}", LastStarted.GetValueOrDefault))
                sb.Replace("<EstimatedCompleteTime>", String.Format("{0:F}", estimatedCompleteTime))
                sb.Replace("<TimeToEstimatedCompleteTime>", TimeSpanToFriendlyTime(timeToEstimatedCompleteTime))
            Case ThreadStatusEnum.Stopped
                sb.Append("Stopped")
            Case ThreadStatusEnum.Disabled
                sb.Append("Disabled")
        End Select

        Return sb.ToString
    End Function

    Private Shared Function TimeSpanToFriendlyTime(timeSpan As TimeSpan, Optional showPrefixOrPostfix As Boolean = True) As String
        Dim sb As New Text.StringBuilder(128)
        With sb
            ' A non-negative span gets "In " in front of it, and a negative one gets "ago" after
            ' it; passing False drops both.
            If timeSpan.TotalMilliseconds >= 0 And showPrefixOrPostfix = True Then
                .Append("In ")
            End If
            ' Hours are shown whenever the absolute span is at least an hour, and the number shown
            ' is the truncated total, so 90000 s shows 25 hours. Minutes and seconds show only
            ' their remainder parts; for example, -90 s gives "1 Minutes 30 Seconds ago".
            If Math.Abs(timeSpan.TotalHours) >= 1 Then .Append("<TotalHours> Hours ")
            If Math.Abs(timeSpan.TotalMinutes) >= 1 Then .Append("<TotalMinutes> Minutes ")
            .Append("<Seconds> Seconds ")
            If timeSpan.TotalMilliseconds < 0 And showPrefixOrPostfix = True Then .Append("ago")
            .Replace("<TotalHours>", Math.Abs(Math.Truncate(timeSpan.TotalHours)).ToString())
            .Replace("<TotalMinutes>", Math.Abs(Math.Truncate(CDec(timeSpan.Minutes))).ToString())
            .Replace("<Seconds>", Math.Abs(timeSpan.Seconds).ToString)
        End With
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' If the concrete Service Iteration Processor State Object supports it, then remember to call this logic, so that the machine name is stored against the State,
    ''' Otherwise the Administrator console won't be able to find the host machine if it needs to stop the hosting machine.
    '''
    ''' Generally, this logic is used when a thread starts or stops.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub UpdateHostMachineNameIfSupported()
        ' by default don't do anything.
    End Sub

    Public Overridable Sub Reload()
        ' The connection comes from the shared factory function on CsServiceIterationProcessor and
        ' is disposed by the Using block when the load finishes.
        Using sqlConn = CsServiceIterationProcessor.GetSqlConnectionFunction.Invoke
            sqlConn.Open()
            Load(sqlConn)
        End Using
    End Sub

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return THREAD_STATE_DATABASE_TABLE
        End Get
    End Property

    Protected Shared Function GetLoadBuilder(Of TCsServiceIterationProcessorState As CsServiceIterationProcessorState)() As SqlLoadBuilderWithContext(Of TCsServiceIterationProcessorState)
        Dim builder As SqlLoadBuilderWithContext(Of TCsServiceIterationProcessorState) = BusinessEntityBaseWithSavePattern.GetLoadBuilder(Of TCsServiceIterationProcessorState)()
        builder.DatabaseTable = CsServiceIterationProcessorState.THREAD_STATE_DATABASE_TABLE

        ' The mappings write backing fields directly, so loading raises no change notifications
        ' and skips the PollingInterval validation.
        builder.AddColumn(Of String)(CsServiceIterationProcessorState.NameDescriptor, Sub(ts As CsServiceIterationProcessorState, valueFromDatabase As String) ts.m_Name = valueFromDatabase)
        builder.AddColumn(Of Boolean)(CsServiceIterationProcessorState.EnabledDescriptor, Sub(ts As CsServiceIterationProcessorState, valueFromDatabase As Boolean) ts.m_Enabled = valueFromDatabase)
        builder.AddColumn(Of Integer)(CsServiceIterationProcessorState.PollingIntervalDescriptor, Sub(ts As CsServiceIterationProcessorState, valueFromDatabase As Integer) ts.m_PollingInterval = valueFromDatabase)
        builder.AddColumn(Of Integer)(CsServiceIterationProcessorState.StatusDescriptor, Sub(ts As CsServiceIterationProcessorState, valueFromDatabase As Integer) ts.m_Status = CType(valueFromDatabase, ThreadStatusEnum))
        ' A database null leaves the field as it was, and stored UTC values are converted to local
        ' time, which GetSaveBuilder later reverses.
        builder.AddColumn(Of Nullable(Of Date))(CsServiceIterationProcessorState.LastStartedDescriptor, Sub(ts As CsServiceIterationProcessorState, valueFromDatabase As Nullable(Of Date)) If valueFromDatabase.HasValue Then ts.m_LastStarted = valueFromDatabase.Value.ToLocalTime)
        builder.AddColumn(Of Nullable(Of Date))(CsServiceIterationProcessorState.LastCompletedDescriptor, Sub(ts As CsServiceIterationProcessorState, valueFromDatabase As Nullable(Of Date)) If valueFromDatabase.HasValue Then ts.m_LastCompleted = valueFromDatabase.Value.ToLocalTime)
        builder.AddColumn(Of Nullable(Of Integer))(CsServiceIterationProcessorState.LastDurationDescriptor, Sub(ts As CsServiceIterationProcessorState, valueFromDatabase As Nullable(Of Integer)) ts.m_LastDuration = valueFromDatabase)
        builder.AddColumn(Of Integer)(CsServiceIterationProcessorState.StartDelayDescriptor, Sub(ts As CsServiceIterationProcessorState, valueFromDatabase As Integer) ts.m_StartDelay = valueFromDatabase)
        builder.AddColumn(Of Integer)(CsServiceIterationProcessorState.LogFileThreadStateDescriptor, Sub(ts As CsServiceIterationProcessorState, valueFromDatabase As Integer) ts.LogFileThreadState = CType(valueFromDatabase, LogFileTheadStatEnum))

        Return builder.GetSelf
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        ' Saving supports updates of existing rows only; a newly created entity throws here before
        ' any SQL is built.
        If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then Throw New NotSupportedException("Creating ThreadStates in BusinessCraft Gateway is not supported.")

        Dim saveBuilder As SqlBuilder = MyBase.GetSaveBuilder()

        ' Name is not written, since it is read-only here, and the ID is marked as the key that
        ' identifies the row to update.
        saveBuilder.AddColumn(IDDescriptor, Me.ID).IsPrimaryKeyColumn = True
        saveBuilder.AddColumn(EnabledDescriptor, Me.Enabled)
        saveBuilder.AddColumn(PollingIntervalDescriptor, Me.PollingInterval)
        saveBuilder.AddColumn(StatusDescriptor, Me.Status)
        ' The If expression has the type DateTime, so an empty value becomes DateTime.MinValue;
        ' SaveDateTimeMinValueAsNull is set here so that value is written as a database null.
        saveBuilder.AddColumn(LastStartedDescriptor, If(Me.LastStarted.HasValue, Me.LastStarted.Value.ToUniversalTime, Nothing)).SaveDateTimeMinValueAsNull = True
        saveBuilder.AddColumn(LastCompletedDescriptor, If(Me.LastCompleted.HasValue, Me.LastCompleted.Value.ToUniversalTime, Nothing)).SaveDateTimeMinValueAsNull = True
        saveBuilder.AddColumn(LastDurationDescriptor, Me.LastDuration)
        saveBuilder.AddColumn(StartDelayDescriptor, Me.StartDelay)
        saveBuilder.AddColumn(LogFileThreadStateDescriptor, Me.LogFileThreadState)

        Return saveBuilder.GetSelf
    End Function

    Public Shared Function Load(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of CsServiceIterationProcessorState)
        ' OBJECT_ID gives a database null when no such user table exists, and in that case Nothing
        ' is returned rather than an empty list, so callers must check for Nothing.
        Using sqlCmd As New SqlCommand("SELECT OBJECT_ID(N'[dbo].[ProcessorState]', 'U')", sqlConn, sqlTrans)
            If sqlCmd.ExecuteScalar() Is DBNull.Value Then Return Nothing
        End Using

        Dim loadBuilder As SqlLoadBuilderWithContext(Of CsServiceIterationProcessorState) = GetLoadBuilder(Of CsServiceIterationProcessorState)()
        ' The factory builds each entity with the parameterless constructor and, with
        ' UseDataContext set, works through the shared DataContext; the key element mapping fills
        ' each entity's ID from the ID column.
        Dim loadFactory As LoadBuilderEntityFactory(Of DataKey(Of Integer), CsServiceIterationProcessorState) = loadBuilder.GetAndSetEntityFactory(Of Integer)(Function() New CsServiceIterationProcessorState, True)
        loadFactory.UseDataContext = True
        loadFactory.AddDataKeyElement(Of Integer)(CsServiceIterationProcessorState.IDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)

        Return loadBuilder.Load(sqlConn, sqlTrans)
    End Function

    ''' <summary>
    ''' Deletion is not supported, so any save of an entity marked deleted throws.
    ''' </summary>
    Protected Overrides Function SaveDeletedEntity(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Throw New NotSupportedException("Deleting ThreadStates in BusinessCraft Gateway is not supported.")
    End Function

End Class
