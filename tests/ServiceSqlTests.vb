Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Sockets

''' <summary>A processor of the tests' own that counts its iterations.</summary>
Public Class CountingProcessor
    Inherits CsServiceIterationProcessor
    ''' <summary>
    ''' Incremented with Interlocked because the stub may run on a processor thread while the test
    ''' reads the count.
    ''' </summary>
    Public Iterations As Integer
    Protected Overrides Sub ThreadIterationExecutionStub()
        Threading.Interlocked.Increment(Iterations)
    End Sub
End Class

''' <summary>An iteration log of the tests' own with one collection of events.</summary>
Public Class TestIterationLog
    Inherits IterationLog
    ''' <summary>
    ''' Shared by all instances; S4 sets it before any log is saved or loaded.
    ''' </summary>
    Public Shared Property Connectivity As ConnectivitySqlConnection
    Private m_Actions As IterationLogEventCollection

    ''' <summary>
    ''' Each read goes through EnsureLogEventsAreLateLoaded, so a log returned by Load has its
    ''' events when Actions is first read.
    ''' </summary>
    Public ReadOnly Property Actions As IterationLogEventCollection
        Get
            EnsureLogEventsAreLateLoaded(1, m_Actions)
            Return m_Actions
        End Get
    End Property

    Protected Overrides Function GetGatewayConnectivity() As ConnectivitySqlConnection
        Return Connectivity
    End Function

    ''' <summary>
    ''' The only event collection saved with the log, which is why a log with two events saves three
    ''' rows.
    ''' </summary>
    Protected Overrides Function GetLogEventCollections() As IEnumerable(Of IterationLogEventCollection)
        Return {m_Actions}
    End Function
End Class

''' <summary>A reference of the tests' own between two widgets, kept in WidgetReference with its grace period.</summary>
Public Class WidgetReference
    Inherits CsServiceReference(Of Widget, Widget)
    ''' <summary>
    ''' Holds only what this reference stores: an identity key and the nullable grace period.
    ''' </summary>
    Public Const CREATE_TABLE As String = "CREATE TABLE WidgetReference (ID int IDENTITY(1,1) NOT NULL PRIMARY KEY, GracePeriodExpiry datetime NULL)"
    ''' <summary>
    ''' Returned by Direction and Ignorable, so each test can set them per instance.
    ''' </summary>
    Public TestDirection As DirectionEnum
    Public TestIgnorable As Boolean

    Public Overrides ReadOnly Property Direction As DirectionEnum
        Get
            Return TestDirection
        End Get
    End Property

    Public Overrides ReadOnly Property Ignorable As Boolean
        Get
            Return TestIgnorable
        End Get
    End Property

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return "WidgetReference"
        End Get
    End Property

    ''' <summary>
    ''' Adds GracePeriodExpiry to the properties the base class handles, so it is saved and loaded
    ''' with them.
    ''' </summary>
    Protected Shared Shadows Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
        Return propertyDescriptor Is GracePeriodExpiryDescriptor OrElse CsServiceReference(Of Widget, Widget).IsPropertyUsedInClass(propertyDescriptor, intent)
    End Function

    ''' <summary>
    ''' Loads every row of WidgetReference through the base class's load builder.
    ''' </summary>
    Public Shared Function LoadAll(conn As SqlConnection) As List(Of WidgetReference)
        Dim builder = GetLoadBuilder(Of WidgetReference)()
        builder.DatabaseTable = "WidgetReference"
        Return builder.Load(conn)
    End Function
End Class

''' <summary>
''' Same collection as the schema tests, so these tests share the database and run one at a time.
''' </summary>
<Collection("SQL Server")>
Public Class ServiceSqlTests
    Private ReadOnly m_Sql As SqlServerFixture
    Private ReadOnly m_Connectivity As ConnectivitySqlConnection

    ''' <summary>
    ''' Points the Shared processor connection factory at this fixture. Every test instance sets it
    ''' again, because it is static.
    ''' </summary>
    Public Sub New(sql As SqlServerFixture)
        m_Sql = sql
        m_Connectivity = sql.GetConnectivity()
        CsServiceIterationProcessor.GetSqlConnectionFunction = AddressOf m_Connectivity.GetSqlConnection
        TestLog.EnsureInitialised()
    End Sub

    ''' <summary>
    ''' Returns an opened connection, which the caller must dispose.
    ''' </summary>
    Private Function Open() As SqlConnection
        Dim conn = m_Connectivity.GetSqlConnection()
        conn.Open()
        Return conn
    End Function

    Private Function Scalar(sql As String) As Object
        Using conn = Open(), cmd As New SqlCommand(sql, conn)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Inserts a row with polling 5, status 0 and no start delay, then loads all states and picks
    ''' this one by name. Single throws if two rows share the name.
    ''' </summary>
    Private Function AddProcessorState(name As String, Optional enabled As Integer = 1) As CsServiceIterationProcessorState
        m_Sql.Execute($"INSERT INTO ProcessorState (Name, Enabled, PollingInterval, Status, StartDelay, LogFileThreadState) VALUES ('{name}', {enabled}, 5, 0, 0, 0)")
        Using conn = Open()
            Return CsServiceIterationProcessorState.Load(conn).Single(Function(s) s.Name = name)
        End Using
    End Function

    ''' <summary>
    ''' Persistence is off, so processors using this state need no ProcessorState row.
    ''' </summary>
    Private Shared Function InMemoryState() As CsServiceIterationProcessorState
        Return New CsServiceIterationProcessorState With {.PreventPersistence = True, .PollingInterval = 5}
    End Function

    <Fact>
    Public Sub S2_ProcessorIteratesRecordsItsStateAndStops()
        ' One iteration should call the stub once, record start and completion times in the row,
        ' and finish at status 0, Stopped.
        Dim state = AddProcessorState("Counting")
        Dim processor As New CountingProcessor With {.ProcessorState = state}
        TestLog.RunOneIteration(processor)
        Assert.Equal(1, processor.Iterations)
        Assert.Equal(1, processor.RunCount)
        Assert.Equal(CsServiceIterationProcessorState.ThreadStatusEnum.Stopped, state.Status)
        Assert.Equal(0, CInt(Scalar("SELECT Status FROM ProcessorState WHERE Name = 'Counting'")))
        Assert.False(IsDBNull(Scalar("SELECT LastStartedUTC FROM ProcessorState WHERE Name = 'Counting'")))
        Assert.False(IsDBNull(Scalar("SELECT LastCompletedUTC FROM ProcessorState WHERE Name = 'Counting'")))
        Assert.Contains("Starting the Thread named 'Counting Processor'", TestLog.ReadToday())

        Dim inMemory As New CountingProcessor With {.ProcessorState = InMemoryState()}
        TestLog.RunOneIteration(inMemory)
        Assert.Equal(1, inMemory.Iterations)
        Assert.True(inMemory.ProcessorState.LastStarted.HasValue)
        ' With PreventPersistence set after loading, nothing is written back, so the row's start
        ' time stays NULL.
        Dim kept = AddProcessorState("Kept")
        kept.PreventPersistence = True
        TestLog.RunOneIteration(New CountingProcessor With {.ProcessorState = kept})
        Assert.True(IsDBNull(Scalar("SELECT LastStartedUTC FROM ProcessorState WHERE Name = 'Kept'")))

        ' A disabled processor is not expected to call its stub at all.
        Dim disabled As New CountingProcessor With {.ProcessorState = AddProcessorState("Disabled", enabled:=0)}
        TestLog.RunOneIteration(disabled)
        Assert.Equal(0, disabled.Iterations)
        Assert.False(disabled.Enabled)
    End Sub

    <Fact>
    Public Sub S3_ProcessorStateLoadsSavesAndReloads()
        ' A freshly inserted row reads as Stopped, with no duration.
        Dim state = AddProcessorState("Stateful")
        Assert.Equal(CsServiceIterationProcessorState.ThreadStatusEnum.Stopped, state.Status)
        Assert.Null(state.LastDuration)
        Assert.Equal("Stopped", state.StatusTimingInformation)
        state.PollingInterval = 60
        state.Status = CsServiceIterationProcessorState.ThreadStatusEnum.Idle
        state.LastCompleted = Date.Now
        Using conn = Open()
            ' Each save here is SaveEntity followed by EndSaveEntity.
            state.SaveEntity(conn)
            state.EndSaveEntity()
        End Using
        Assert.Equal(60, CInt(Scalar("SELECT PollingInterval FROM ProcessorState WHERE Name = 'Stateful'")))
        ' Reload picks up changes made in the database since loading, such as Enabled cleared by
        ' hand.
        m_Sql.Execute("UPDATE ProcessorState SET Enabled = 0 WHERE Name = 'Stateful'")
        state.Reload()
        Assert.False(state.Enabled)
        state.ClearStatusTimingInformation()
        Assert.StartsWith("Next Iteration in: In ", state.StatusTimingInformation)
        ' The 60-second interval is shown as hours, minutes and seconds.
        Assert.Equal("0h:01m:00s", state.PollingIntervalDescription)
        ' Saving Nothing writes NULL to LastCompletedUTC rather than leaving the old value.
        state.LastCompleted = Nothing
        Using conn = Open()
            state.SaveEntity(conn)
            state.EndSaveEntity()
        End Using
        Assert.True(IsDBNull(Scalar("SELECT LastCompletedUTC FROM ProcessorState WHERE Name = 'Stateful'")))
        Dim unsaved = InMemoryState()
        ' A state with persistence off refuses to save, with NotSupportedException.
        Assert.Throws(Of NotSupportedException)(Sub()
                                                    Using conn = Open()
                                                        unsaved.SaveEntity(conn)
                                                    End Using
                                                End Sub)
    End Sub

    <Fact>
    Public Sub S4_IterationLogSavesLoadsFilteredAndDeletes()
        ' Both tables start empty so that the row counts below are exact.
        m_Sql.Execute("DELETE FROM IterationLogEvent; DELETE FROM IterationLog")
        TestIterationLog.Connectivity = m_Connectivity
        Using conn = Open()
            ' Creates three logs with two events each. Only the second has an erroneous event, so
            ' only "Run 2" is marked erroneous.
            For i = 1 To 3
                Dim log As New TestIterationLog With {.Description = "Run " & i}
                log.StartIteration()
                log.Actions.Add(New IterationLogEvent With {.Action = "Insert", .ObjectAlias = "W" & i, .Description = "Inserted", .ErroneousEntry = (i = 2)})
                log.Actions.Add(New IterationLogEvent With {.Action = "Update", .ObjectAlias = "W" & i, .Description = "Updated"})
                log.ErroneousIteration = log.AnyLogContainsErroneousEntry
                log.FinishIteration()
                ' One log row plus two event rows gives 3, and the log receives a database ID.
                Assert.Equal(3, log.SaveEntity(conn))
                log.EndSaveEntity()
                Assert.True(log.ID > 0)
            Next
            Dim all = IterationLog.Load(Of TestIterationLog)(New IterationLogLoadOptions("IterationLog"), conn)
            Assert.Equal(3, all.Count)
            Dim second = all.Single(Function(l) l.Description = "Run 2")
            Assert.Equal({"W2", "W2"}, second.Actions.Select(Function(e) e.ObjectAlias))
            ' HideErrorFreeEntries keeps only "Run 2"; MostRecentEntry keeps only the last one
            ' saved, "Run 3".
            Dim erroneous = IterationLog.Load(Of TestIterationLog)(New IterationLogLoadOptions("IterationLog") With {.HideErrorFreeEntries = True}, conn)
            Assert.Equal({"Run 2"}, erroneous.Select(Function(l) l.Description))
            Dim latest = IterationLog.Load(Of TestIterationLog)(New IterationLogLoadOptions("IterationLog") With {.MostRecentEntry = True}, conn)
            Assert.Equal({"Run 3"}, latest.Select(Function(l) l.Description))

            ' Keeping 2 logs removes the oldest together with its two events, 3 rows in all,
            ' leaving 2 logs and 4 events. Keeping 5 removes nothing.
            Assert.Equal(3, IterationLog.DeleteTooManyRecords(2, conn))
            Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM IterationLog")))
            Assert.Equal(4, CInt(Scalar("SELECT COUNT(*) FROM IterationLogEvent")))
            Assert.Equal(0, IterationLog.DeleteTooManyRecords(5, conn))
            ' A cutoff one minute in the future removes all 2 logs and 4 events, 6 rows in all.
            Assert.Equal(6, IterationLog.DeleteLogEntries(Date.Now.AddMinutes(1), conn))
            Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM IterationLog")))
        End Using
    End Sub

    <Fact>
    Public Sub S5_RetentionProcessorDeletesOldLogs()
        m_Sql.Execute("DELETE FROM IterationLogEvent; DELETE FROM IterationLog")
        ' Writes two logs directly, in UTC: one 40 days old and one a day old.
        Using conn = Open(), cmd As New SqlCommand("INSERT INTO IterationLog (IterationStartUTC, IterationEndUTC, Description, ErroneousIteration) VALUES (@Old, @Old, 'old', 0), (@New, @New, 'new', 0)", conn)
            cmd.Parameters.AddWithValue("@Old", Date.UtcNow.AddDays(-40))
            cmd.Parameters.AddWithValue("@New", Date.UtcNow.AddDays(-1))
            cmd.ExecuteNonQuery()
        End Using
        ' With 30 days of retention, only the 40-day-old log falls outside the window.
        Dim processor As New IterationLogRetentionProcessor With {.ProcessorState = InMemoryState(), .GatewayConnectivity = m_Connectivity, .GetIterationLogRetention = Function() 30}
        TestLog.RunOneIteration(processor)
        Assert.Equal("new", CStr(Scalar("SELECT Description FROM IterationLog")))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM IterationLog")))
    End Sub

    <Fact>
    Public Sub S6_TraceWarningUpdaterReadsTheServiceConfiguration()
        ' The configuration row turns trace logging on and warning logging off.
        m_Sql.Execute("DELETE FROM ServiceConfiguration; INSERT INTO ServiceConfiguration (WriteTraceLogEntries, WriteWarningLogEntries) VALUES (1, 0)")
        ' The shared flags are saved here and restored in Finally, so later tests see their
        ' original values.
        Dim trace = LogFile.WriteTraceEntries, warning = LogFile.WriteWarningEntries
        Try
            ' Starts from the opposite values so that the processor's change can be seen.
            LogFile.WriteTraceEntries = False
            LogFile.WriteWarningEntries = True
            TestLog.RunOneIteration(New LogFileTraceWarningUpdaterProcessor With {.ProcessorState = InMemoryState()})
            Assert.True(LogFile.WriteTraceEntries)
            Assert.False(LogFile.WriteWarningEntries)
            Assert.Contains("Logging of Tracing entries is now turned ON.", TestLog.ReadToday())
        Finally
            LogFile.WriteTraceEntries = trace
            LogFile.WriteWarningEntries = warning
        End Try
    End Sub

    <Fact>
    Public Sub S7_EmailerMailsTodaysLogToSupport()
        ' With no mail server listening, the test expects the request flag to stay True.
        Dim stillRequested = True
        TestLog.RunOneIteration(New LogFileEmailerProcessor With {.ProcessorState = InMemoryState(), .GatewayName = "Test Gateway", .InstanceLocation = "Lab",
            .GetEmailLogFileToSupport = Function() stillRequested, .UpdateEmailLogFileToSupport = Sub(value) stillRequested = value})
        Assert.True(stillRequested)
        ' A fresh directory for each run, so the mailbox holds only this test's message.
        Dim mailDirectory = Path.Combine(Path.GetTempPath(), "FoundationMail" & Guid.NewGuid.ToString("N"))
        ' Starts a local SMTP server as a child process that stores each message it receives in a
        ' Maildir under mailDirectory.
        Using smtp = Process.Start(New ProcessStartInfo("/usr/bin/python3", $"-m aiosmtpd -n -l 127.0.0.1:587 -c aiosmtpd.handlers.Mailbox {mailDirectory}") With {.UseShellExecute = False})
            Try
                ' The server needs time to bind, so the test waits until the port accepts
                ' connections.
                WaitForPort(587)
                LogFile.EnterInformation("S7", "A line for support.")
                Dim requested = True
                Dim processor As New LogFileEmailerProcessor With {.ProcessorState = InMemoryState(), .GatewayName = "Test Gateway", .InstanceLocation = "Lab",
                    .RequestedByUserName = "tester", .GetEmailLogFileToSupport = Function() requested, .UpdateEmailLogFileToSupport = Sub(value) requested = value}
                TestLog.RunOneIteration(processor)
                ' A successful send clears the request flag through the update callback.
                Assert.False(requested)
                ' A Maildir keeps delivered messages in its "new" folder, and exactly one is
                ' expected there.
                Dim message = File.ReadAllText(Directory.GetFiles(Path.Combine(mailDirectory, "new")).Single())
                Assert.Contains("Subject: Test Gateway @ Lab - Gateway Service Log File", message)
                Assert.Contains("This Email was requested by tester.", message)
                ' Quotes are removed because the attachment's filename may be quoted in the
                ' header.
                Assert.Contains("filename=" & LogFile.LogFileName, message.Replace("""", ""))
                ' A line logged after the mail must still reach today's log file.
                LogFile.EnterInformation("S7", "A line after the mail.")
                Assert.Contains("A line after the mail.", TestLog.ReadToday())
            Finally
                ' Killed in Finally, so a failed assertion does not leave the server running.
                smtp.Kill()
            End Try
        End Using
        ' Server and database come from Data Source and Initial Catalog. An empty string gives
        ' UNSPECIFIED for both, plus a note.
        Assert.Equal("Main  ::  Database Server: ""127.0.0.1,1"", Database Name: ""Foundation"".", LogFileEmailerProcessor.GetSqlConnectionInformation("Main", "Data Source=127.0.0.1,1;Initial Catalog=Foundation"))
        Assert.Equal("Main  ::  Database Server: ""UNSPECIFIED"", Database Name: ""UNSPECIFIED"". Connection string is Empty or config file does not exist.", LogFileEmailerProcessor.GetSqlConnectionInformation("Main", ""))
    End Sub

    ''' <summary>
    ''' Retries every 100 ms. After 20 seconds the exception filter stops matching and the
    ''' SocketException reaches the caller.
    ''' </summary>
    Private Shared Sub WaitForPort(port As Integer)
        Dim waited = Stopwatch.StartNew
        Do
            Try
                Using client As New TcpClient("127.0.0.1", port)
                    ' A successful connect is the only way out of the loop, and the client is
                    ' closed at once.
                    Return
                End Using
            Catch ex As SocketException When waited.Elapsed.TotalSeconds < 20
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    <Fact>
    Public Sub S8_ServiceReferenceSyncActionsAndPersistence()
        Dim here As New Widget(191, "Here", 1D), there As New Widget(192, "There", 1D)
        Dim both As New WidgetReference With {.OnSiteObject = here, .OtherObject = there}
        ' With both objects present, the only action is an update. With only the other object, the
        ' object is inserted and then the reference.
        Assert.Equal({WidgetReference.SyncActionEnum.UpdateObject}, both.GetSyncActions())
        Dim created As New WidgetReference With {.OtherObject = there}
        Assert.Equal({WidgetReference.SyncActionEnum.InsertObject, WidgetReference.SyncActionEnum.InsertReference}, created.GetSyncActions())
        ' With only the on-site object and no grace period, a grace period is set. While it lies
        ' in the future nothing happens; once it has passed, the object and then the reference are
        ' deleted.
        Dim orphan As New WidgetReference With {.OnSiteObject = here}
        Assert.Equal({WidgetReference.SyncActionEnum.SetGracePeriod}, orphan.GetSyncActions())
        orphan.GracePeriodExpiry = Date.Now.AddDays(1)
        Assert.Empty(orphan.GetSyncActions())
        orphan.GracePeriodExpiry = Date.Now.AddDays(-1)
        Assert.Equal({WidgetReference.SyncActionEnum.DeleteObject, WidgetReference.SyncActionEnum.DeleteReference}, orphan.GetSyncActions())
        ' MaxLength 5 cuts "ab   cdef" to "ab   ", and trimming the trailing spaces leaves "ab".
        Assert.Equal("ab", WidgetReference.TruncateString("ab   cdef", New BusinessEntityPropertyDescriptor("Code") With {.MaxLength = 5}))

        ' Recreating the table restarts its identity, so the first save gets ID 1.
        m_Sql.Execute("IF OBJECT_ID(N'WidgetReference') IS NOT NULL DROP TABLE WidgetReference; " & WidgetReference.CREATE_TABLE)
        Using conn = Open()
            Dim expiry = #2026-06-07 08:09:10#
            Dim saved As New WidgetReference With {.GracePeriodExpiry = expiry}
            ' One row is saved, and the grace period survives the round trip because
            ' IsPropertyUsedInClass includes it.
            Assert.Equal(1, saved.SaveEntity(conn))
            Assert.Equal(1, saved.ID)
            Assert.Equal(expiry, WidgetReference.LoadAll(conn).Single().GracePeriodExpiry.Value)
        End Using
    End Sub
End Class
