' Base for a background worker that runs on its own thread and repeatedly executes a subclass's
' ThreadIterationExecutionStub, using timing taken from an assigned
' CsServiceIterationProcessorState. Start needs ProcessorState set first, and it creates a thread
' only when no live one exists. The thread sleeps the start delay, runs the pre-execution hook
' once and then loops. Each pass reloads the state (unless persistence is prevented), copies its
' Enabled flag, and either runs an iteration bracketed by saved Processing and Idle statuses, or
' records Disabled and waits a minute. The shared connection factory and a shared one-slot
' semaphore are used by every processor, so state reloads and saves run one at a time.
Option Explicit On
Option Infer Off

Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Threading

Public MustInherit Class CsServiceIterationProcessor

#Region "Declarations"

Public Const FIVE_SECONDS_IN_MILLISECONDS As Integer = 5000
Public Const ONE_HOUR_IN_MILLISECONDS As Integer = 3600000 'Must be an Integer.'
Public Const ONE_MINUTE_IN_MILLISECONDS As Integer = 60000
Public Const ONE_MINUTE_IN_SECONDS As Integer = 60
Public Const ONE_SECOND_IN_MILLISECONDS As Integer = 1000
Public Const TEN_SECONDS_IN_MILLISECONDS As Integer = 10000
Public Const THIRTY_SECONDS_IN_MILLISECONDS As Integer = 30000
Private Const DEFAULT_START_DELAY_IN_MILLISECONDS As Integer = 100
''' <summary>
''' Logged as a warning, not thrown, when a state should be reloaded or saved but no connection
''' factory is assigned.
''' </summary>
Private Const GET_SQL_CONNECTION_IS_NOT_ASSIGNED As String = "CsServiceIterationProcessor.GetSqlConnectionFunction is not assigned. This must be assigned when the ProcessorState property is assigned."

''' <summary>
''' Shared, with a count of 1, so at most one reload or save runs at a time across all processor
''' instances and threads.
''' </summary>
Private Shared _Semaphore As New SemaphoreSlim(1)

''' <summary>
''' Overwritten from ProcessorState.Enabled after each reload. While it is False, the loop only
''' logs, records Disabled and sleeps a minute.
''' </summary>
Public Property Enabled As Boolean = True
''' <summary>
''' Reset to 0 by each Start that creates a thread, and incremented at the top of every loop pass,
''' so the first iteration is #1.
''' </summary>
Private m_IterationCount As Integer
Public Property Name As String
Private m_ProcessorState As CsServiceIterationProcessorState
''' <summary>
''' Counts the Starts that actually created a thread. A value of 1 marks the first run.
''' </summary>
Private m_RunCount As Integer
Private m_Thread As Thread
Private Shared _GetSqlConnectionFunction As Func(Of SqlConnection)

''' <summary>
''' Work for one iteration. An exception escaping it ends the thread, after the save-config hook has
''' run.
''' </summary>
Protected MustOverride Sub ThreadIterationExecutionStub()

#End Region

#Region "Constructors"

Protected Sub New()
  ' Derived from the runtime type name, and used as the thread name and in every log message.
  Name = Me.GetType.Name.ToSpaceSeperatedPascalCaseString
End Sub

#End Region

#Region "Properties"

Public ReadOnly Property IsFirstRun As Boolean
  <DebuggerStepThrough()>
  Get
    ' Start increments RunCount before reading StartMessage, so this is True for the first thread
    ' created.
    Return m_RunCount = 1
  End Get
End Property

Public ReadOnly Property IterationCount As Integer
  <DebuggerStepThrough()>
  Get
    Return m_IterationCount
  End Get
End Property

Public Property ProcessorState As CsServiceIterationProcessorState
  <DebuggerStepThrough()>
  Get
    Return m_ProcessorState
  End Get

  Set(value As CsServiceIterationProcessorState)
    If value Is m_ProcessorState Then Return

    m_ProcessorState = value
  End Set
End Property

Public ReadOnly Property RunCount As Integer
  <DebuggerStepThrough()>
  Get
    Return m_RunCount
  End Get
End Property

Public ReadOnly Property StartMessage As String
  <DebuggerStepThrough()>
  Get
    If IsFirstRun Then Return $"Starting the Thread named '{Name}'."

    ' For example, a RunCount of 3 produces "It has now been restarted 3 times."
    Return $"Restarting the Thread named '{Name}'. It has now been restarted {RunCount.ToString} times."
  End Get
End Property

Public ReadOnly Property Thread As Thread
  <DebuggerStepThrough()>
  Get
    Return m_Thread
  End Get
End Property

''' <summary>
''' Shared by all processors. When it is Nothing, loop reloads and state saves are skipped with a
''' warning, and the private reload and save methods throw.
''' </summary>
Public Shared Property GetSqlConnectionFunction As Func(Of SqlConnection)
  Get
    Return _GetSqlConnectionFunction
  End Get

  Set(value As Func(Of SqlConnection))
    _GetSqlConnectionFunction = value
  End Set
End Property

#End Region

#Region "Methods"

''' <summary>
''' Starts the Thread that represents this processor. The method checks to see if the Thread already exists (exited?), and only starts the Thread if needed. It references the corresponding StartMessage property to log.
''' </summary>
Public Sub Start()
  Dim moduleLocation As String

  moduleLocation = Me.GetType.Name & ".Start"

  ' Without a state there is no start delay or polling interval, so Start logs an exception and
  ' creates no thread.
  If ProcessorState Is Nothing Then
    LogFile.EnterException(moduleLocation, New Exception("CsServiceIterationProcessor Started without a ProcessorState."), "")
    Return
  End If

  ' A thread that has exited is discarded so that a new run can replace it. A live thread is left
  ' running, and Start then does nothing.
  If Thread IsNot Nothing AndAlso Not Thread.IsAlive Then
    m_Thread = Nothing
  End If

  ' A disabled processor gets no thread at all.
  If Thread Is Nothing And Enabled Then
    m_Thread = New System.Threading.Thread(AddressOf RunTheThread)
    Thread.Name = Name
    ' The run counter rises and the iteration counter resets before StartMessage is read, so the
    ' logged message describes the new run.
    m_RunCount += 1
    m_IterationCount = 0
    LogFile.EnterInformation(Me.GetType.Name & ".Start", StartMessage)
    Thread.Start()
  End If
End Sub

Private Shared Sub ReloadProcessorStates(processorState As CsServiceIterationProcessorState)
  ' Callers in this class check the factory before calling, so this guard covers only direct
  ' misuse.
  If GetSqlConnectionFunction Is Nothing Then Throw New NullReferenceException("Cannot call ReloadProcessorStates while GetSqlConnectionFunction is unassigned.")

  Try
    ' The reload runs while holding the shared semaphore, which serializes it with every other
    ' processor's reloads and saves.
    _Semaphore.Wait()
    processorState.Reload()
  Finally
    _Semaphore.Release()
  End Try
End Sub

Private Shared Sub SaveProcessorState(processorState As CsServiceIterationProcessorState)
  If processorState Is Nothing Then Throw New ArgumentNullException("processorState", "Cannot call SaveProcessorState while processorState is Nothing.")
  If GetSqlConnectionFunction Is Nothing Then Throw New NullReferenceException("Cannot call SaveProcessorState while GetSqlConnectionFunction is unassigned.")

  Try
    _Semaphore.Wait()
    ' The connection comes from the shared factory and is opened here. Both the transaction and
    ' the connection are disposed by the Using blocks.
    Using sqlConnection As SqlConnection = GetSqlConnectionFunction.Invoke
      sqlConnection.Open()
      Using tran As SqlTransaction = sqlConnection.BeginTransaction
        Try
          ' If SaveEntity or EndSaveEntity throws, CancelSaveEntity runs and the exception is not
          ' rethrown, so the Commit below still executes.
          processorState.SaveEntity(sqlConnection, tran)
          processorState.EndSaveEntity()
        Catch ex As Exception
          processorState.CancelSaveEntity()
        End Try
        tran.Commit()
      End Using
    End Using
  Finally
    _Semaphore.Release()
  End Try

End Sub

''' <summary>
''' Writes the status and host machine name into the in-memory state, optionally stamps a time, then
''' saves the state unless persistence is prevented or no factory exists. Processing stamps
''' LastStarted, while Idle, Disabled and Stopped stamp LastCompleted.
''' </summary>
Private Sub UpdateProcessorState(status As CsServiceIterationProcessorState.ThreadStatusEnum, Optional recordTime As Boolean = True)
  Dim moduleLocation As String
  If ProcessorState Is Nothing Then Return

  moduleLocation = Me.GetType.Name & ".UpdateProcessorState"

  ProcessorState.Status = status
  ProcessorState.UpdateHostMachineNameIfSupported()
  If recordTime Then
    Select Case status
      Case CsServiceIterationProcessorState.ThreadStatusEnum.Disabled
        ProcessorState.LastCompleted = Date.Now

      Case CsServiceIterationProcessorState.ThreadStatusEnum.Idle
        ProcessorState.LastCompleted = Date.Now

      Case CsServiceIterationProcessorState.ThreadStatusEnum.Processing
        ProcessorState.LastStarted = Date.Now

      Case CsServiceIterationProcessorState.ThreadStatusEnum.Stopped
        ProcessorState.LastCompleted = Date.Now
    End Select
  End If

  ' A state that prevents persistence keeps these changes in memory only.
  If ProcessorState.PreventPersistence Then Return
  If GetSqlConnectionFunction Is Nothing Then
    LogFile.EnterWarning(moduleLocation, GET_SQL_CONNECTION_IS_NOT_ASSIGNED)
    Return
  End If

  SaveProcessorState(ProcessorState)
End Sub

Protected Sub ChangeEnabled(newValue As Boolean)
  ' Compares the values as boxed Booleans, so an unchanged value logs nothing.
  If Object.Equals(newValue, Enabled) Then Return

  Enabled = newValue
  LogFile.EnterInformation(Me.GetType.Name & ".ChangeEnabled", "Enabled now set to " & If(Enabled, "True", "False") & ".")
End Sub

Protected Sub IncrementIteration()
  m_IterationCount += 1
End Sub

''' <summary>
''' Thread body. It returns only after an abort or an unhandled exception, because the loop has no
''' exit condition.
''' </summary>
Private Sub RunTheThread()
  Dim moduleLocation As String
  Dim shutDownMessage As String
  Dim faultMessage As String
  Dim durationStopwatch As Stopwatch

  moduleLocation = Me.GetType.Name & ".RunTheThread"

  shutDownMessage = String.Format("The Thread named '{0}' has been aborted. (Service Shutdown)", Name)
  faultMessage = String.Format("An exception has occurred causing the Thread named '{0}' to exit.", Name)
  LogFile.EnterInformation(moduleLocation, String.Format("Started the Thread named '{0}' with Polling Interval set to {1:N0} milliseconds. Start Delay = {2:N0} milliseconds.", Name, ProcessorState.PollingIntervalInMiliseconds, ProcessorState.StartDelayInMiliseconds))

  ' The start delay is read once per run and applies only before the first iteration.
  System.Threading.Thread.Sleep(ProcessorState.StartDelayInMiliseconds)

  Try
    ' The hook runs once per run. An exception from it ends the thread before the loop, and
    ' because the outer Finally is not entered, the state is not marked Stopped.
    ThreadPreExecutionStartedStub()
  Catch ex As ThreadAbortException
    LogFile.EnterInformation(Me.GetType.Name & ".ThreadPreExecutionStartedStub", shutDownMessage)
    Return

  Catch ex As Exception
    LogFile.EnterException(Me.GetType.Name & ".ThreadPreExecutionStartedStub", ex, faultMessage)
    Return

  End Try

  Try
    Do
      IncrementIteration()

      ' The reload comes first, so Enabled, status and the polling interval reflect the stored
      ' record before this pass decides anything.
      If Not ProcessorState.PreventPersistence Then
        If GetSqlConnectionFunction IsNot Nothing Then
          ReloadProcessorStates(ProcessorState)
          ChangeEnabled(ProcessorState.Enabled)
        Else
          LogFile.EnterWarning(moduleLocation, GET_SQL_CONNECTION_IS_NOT_ASSIGNED)
        End If
      End If

      If Enabled Then
        ' Status here is the freshly reloaded value. A stored Processing status skips the pass
        ' only when a subclass overrides the check, since the base returns False.
        ' Non-short-circuit And calls that override on every pass.
        If ProcessorState.Status = CsServiceIterationProcessorState.ThreadStatusEnum.Processing And ShouldSkipIterationWhenAlreadyProcessing() Then
           WriteToLog_IterationSkipped(moduleLocation, "Iteration already processing")
        Else

          durationStopwatch = Stopwatch.StartNew
          UpdateLogFileInformation()
          WriteToLog_IterationStarted(moduleLocation)
          ' Processing is saved before the work starts, which stamps LastStarted.
          UpdateProcessorState(CsServiceIterationProcessorState.ThreadStatusEnum.Processing)


          ' The save-config hook runs even if loading or execution throws. The exception then
          ' reaches the outer Catch and ends the thread.
          Try
            ThreadIterationLoadConfigStub()
            ThreadIterationExecutionStub()
          Finally
            ThreadIterationSaveConfigStub()
          End Try

          durationStopwatch.Stop()
          ' Stored in whole seconds through CInt, which rounds, so 2.6 s is stored as 3.
          ProcessorState.LastDuration = CInt(durationStopwatch.Elapsed.TotalSeconds)


          ' LastDuration was set just above, so it is saved together with the Idle status and
          ' LastCompleted.
          UpdateProcessorState(CsServiceIterationProcessorState.ThreadStatusEnum.Idle)
          ' The / operator is floating-point division, so 2,345 ms is logged as 2.345 seconds.
          WriteToLog_IterationCompleted(moduleLocation, (durationStopwatch.ElapsedMilliseconds / 1000))
          durationStopwatch.Stop()
        End If
        ' The polling interval applies after both completed and skipped passes.
        System.Threading.Thread.Sleep(ProcessorState.PollingIntervalInMiliseconds)
      Else
        WriteToLog_IterationSkipped(moduleLocation, "(Disabled)")
        ' recordTime False leaves the timestamps untouched while disabled. A re-enable is picked
        ' up at the reload after the one-minute sleep.
        UpdateProcessorState(CsServiceIterationProcessorState.ThreadStatusEnum.Disabled, recordTime:=False)
        System.Threading.Thread.Sleep(ONE_MINUTE_IN_MILLISECONDS)
      End If
    Loop
  Catch ex As ThreadAbortException
    LogFile.EnterInformation(moduleLocation, shutDownMessage)
    Return

  Catch ex As Exception
    LogFile.EnterException(moduleLocation, ex, faultMessage)
    Return

  Finally
    ' The Finally runs after the Returns in both Catch blocks. It records Stopped unless a
    ' subclass opts out, and unlike UpdateProcessorState it stamps no time.
    If ProcessorState IsNot Nothing AndAlso Not ShouldSkipRecordingProcessorStateAsStopped() Then
      ProcessorState.Status = CsServiceIterationProcessorState.ThreadStatusEnum.Stopped
      If ProcessorState.PreventPersistence Then
        ' As in UpdateProcessorState, a state that prevents persistence is updated in memory only.
      ElseIf GetSqlConnectionFunction IsNot Nothing Then
        SaveProcessorState(ProcessorState)
      Else
        LogFile.EnterWarning(moduleLocation, GET_SQL_CONNECTION_IS_NOT_ASSIGNED)
      End If
    End If
  End Try

End Sub

''' <summary>
''' Overridable hooks with empty defaults. Load and save bracket each iteration, and pre-execution
''' runs once per thread.
''' </summary>
Protected Overridable Sub ThreadIterationLoadConfigStub()
End Sub

Protected Overridable Sub ThreadIterationSaveConfigStub()
End Sub

Protected Overridable Sub ThreadPreExecutionStartedStub()
End Sub

Protected Sub WriteToLog_IterationSkipped(moduleLocation As String, skippedReason As String)
  ' The blank line is tagged with the same entry type as the message that follows it.
  LogFile.EnterBlankLine(LogFile.LogEntryTypeEnum.WarningEntry)
  LogFile.EnterWarning(moduleLocation, $"SKIPPING Iteration #{IterationCount:N0} of Run #{RunCount:N0}. {skippedReason}")
End Sub

Protected Sub WriteToLog_IterationStarted(moduleLocation As String)
  LogFile.EnterBlankLine(LogFile.LogEntryTypeEnum.TraceEntry)
  LogFile.EnterTrace(moduleLocation, $"STARTED. Iteration #{IterationCount:N0} of Run #{RunCount:N0}")
End Sub

Protected Sub WriteToLog_IterationCompleted(moduleLocation As String, Optional iterationDuration As Double? = Nothing)
  If iterationDuration.HasValue Then
    LogFile.EnterTrace(moduleLocation, $"COMPLETED. Iteration #{IterationCount:N0} of Run #{RunCount:N0} in {iterationDuration.Value:N3} seconds")
  Else
    LogFile.EnterTrace(moduleLocation, $"COMPLETED. Iteration #{IterationCount:N0} of Run #{RunCount:N0}")
  End If
End Sub

Protected Sub UpdateLogFileInformation()

      Dim WriteTraceState, WriteWarningState As LogFile.WriteEntryEnum

      ' 0 means no per-thread setting, so both entry types follow the global flags. Off turns both
      ' off. Otherwise each flag sets its own type: TraceOn alone gives trace On and warning Off.
      If m_ProcessorState.LogFileThreadState = 0 Then
          WriteTraceState = LogFile.WriteEntryEnum.UseGlobal
          WriteWarningState = LogFile.WriteEntryEnum.UseGlobal

      ElseIf m_ProcessorState.LogFileThreadState = CsServiceIterationProcessorState.LogFileTheadStatEnum.Off Then

          WriteWarningState = LogFile.WriteEntryEnum.Off
          WriteTraceState = LogFile.WriteEntryEnum.Off
      Else

          WriteTraceState = If(ProcessorState.LogFileThreadState.HasFlag(CsServiceIterationProcessorState.LogFileTheadStatEnum.TraceOn), LogFile.WriteEntryEnum.On, LogFile.WriteEntryEnum.Off)
          WriteWarningState = If(ProcessorState.LogFileThreadState.HasFlag(CsServiceIterationProcessorState.LogFileTheadStatEnum.WarningOn), LogFile.WriteEntryEnum.On, LogFile.WriteEntryEnum.Off)


      End If

      ' Called from inside the processor thread on every iteration, so a changed
      ' LogFileThreadState takes effect from the next pass.
      LogFile.RegisterThreadState(m_Thread, WriteTraceState, WriteWarningState)

    End Sub

''' <summary>
''' Subclasses return True to skip a pass whose reloaded status is still Processing.
''' </summary>
Protected Overridable Function ShouldSkipIterationWhenAlreadyProcessing() As Boolean
  Return False
End Function

''' <summary>
''' Subclasses return True to leave the stored status unchanged when the thread exits.
''' </summary>
Protected Overridable Function ShouldSkipRecordingProcessorStateAsStopped() As Boolean
  Return False
End Function

#End Region

#Region "Events"

#End Region

#Region "Nested Structures/Classes"

#End Region
End Class
