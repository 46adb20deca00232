Imports System.Collections.Concurrent
Imports System.CodeDom.Compiler
Imports System.IO
Imports System.Linq.Enumerable
Imports System.Runtime.CompilerServices
Imports FenvoRix.Foundation.StringExtensions
Imports FenvoRix.Foundation.ICollectionExtensions
Imports System.Text
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Threading
Imports Semaphore = System.Threading.Semaphore

''' <summary>
''' A light-weight logging class.
''' </summary>
Public Class LogFile

#Region " Initialisation Code "

    ''' <summary>
    ''' Determines whether the 'LogFile' class has been initialised in the active <c>AppDomain</c>.
    ''' </summary>
    ''' <remarks>
    ''' <para>AppDomains are used to load Assemblies into the Operating System Process.</para>
    ''' <para>AppDomains can be segregated by RunTime settings such as the permissions they are granted</para>
    ''' <para>A process can contain multiple AppDomains.</para>
    ''' </remarks>
    Private Shared s_Initialised As Boolean = False

#End Region

#Region " Semaphore "

    ''' <summary>
    ''' The maximum concurrent threads this Semaphore will allow.
    ''' </summary>
    ''' <remarks>Currently '1'; Thread safety to be added explicitly.</remarks>
    Private Const MAXIMUM_COUNT As Integer = 1

    ''' <summary>
    ''' The initial number of concurrent threads this Semaphore will allow.
    ''' </summary>
    ''' <remarks>Currently '1'; Thread safety to be added explicitly.</remarks>
    Private Const INITIAL_COUNT As Integer = 1

    ''' <summary>
    ''' A Semaphore used to control full thread safety of the 'LogFile' class.
    ''' </summary>
    Private Shared s_Semaphore As Semaphore

#End Region

#Region " Log File Name "

    ''' <summary>
    ''' The Log-File subfolder name.
    ''' </summary>
    Private Const LOGS_SUB_FOLDER As String = "Logs"

    ''' <summary>
    ''' Holds the date or the last Log-File name update, note the Date portion only of the DateTime is to be used.
    ''' </summary>
    Private Shared s_LogFileNameDateStamp As DateTime

#End Region

#Region " Log File Directory "

    ''' <summary>
    ''' The name of the directory in which log files will be written.
    ''' </summary>
    Private Shared s_LogFileDirectory As String = ""

    ''' <summary>
    ''' Exposes the path that log files are written to.
    ''' </summary>
    ''' <exception cref="Exception">If the Log File path property is read when the Log File was not initialised.</exception>
    Public Shared ReadOnly Property LogFileDirectory() As String
        Get
            ' Throws until Initialise has run, so every member that builds a path from this
            ' property has the same precondition.
            If s_Initialised Then
                Return s_LogFileDirectory
            Else
                Throw New Exception("LogFile.LogFilePath was used before the LogFile class was initialised.")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Provides the path of the Log-File subfolder within the application directory.
    ''' </summary>
    Public Shared Function GetApplicationLogFileDirectoryPath() As String
        ' Unlike GetExecutingApplicationLogFileDirectoryPath, the base folder comes from
        ' CsDirectory.GetApplicationDirectory.
        Return Path.Combine(CsDirectory.GetApplicationDirectory().FullName, LOGS_SUB_FOLDER)
    End Function

    ''' <summary>
    ''' Provides the path of the Log-File subfolder within the executing application's directory.
    ''' </summary>
    Public Shared Function GetExecutingApplicationLogFileDirectoryPath() As String
        Return Path.Combine(My.Application.Info.DirectoryPath, LOGS_SUB_FOLDER)
    End Function

#End Region

#Region " Write Trace Entries "

    Private Shared s_WriteTraceEntries As Boolean = False

    ''' <summary>
    ''' Exposes the Write Trace Entries flag.
    ''' </summary>
    Public Shared Property WriteTraceEntries() As Boolean
        <DebuggerStepThrough()>
        Get
            Return s_WriteTraceEntries
        End Get
        <DebuggerStepThrough()>
        Set(ByVal Value As Boolean)
            s_WriteTraceEntries = Value
        End Set
    End Property

#End Region

#Region " WriteWarningEntries "

    Private Shared s_WriteWarningEntries As Boolean = False
    ''' <summary>
    ''' Exposes the Write Warning Entries flag.
    ''' </summary>
    Public Shared Property WriteWarningEntries() As Boolean
        <DebuggerStepThrough()>
        Get
            Return s_WriteWarningEntries
        End Get
        <DebuggerStepThrough()>
        Set(ByVal Value As Boolean)
            s_WriteWarningEntries = Value
        End Set
    End Property

#End Region

#Region " Log File Name and Path Name "

    ''' <summary>
    ''' Holds the base of the Log File's file name.
    ''' </summary>
    Private Shared s_LogFileNameStart As String = ""

    ''' <summary>
    ''' The extension on the logfiles.
    ''' </summary>
    ''' <remarks>Currently fixed to '.log'.</remarks>
    Private Shared s_LogFileExtension As String = "log"

    ''' <summary>
    ''' Provides the name of the current LogFile.
    ''' </summary>
    ''' <returns>The name of the current LogFile.</returns>
    ''' <exception cref="Exception">If the Log File path and name are requested when the Log File name was not initialised.</exception>
    Public Shared ReadOnly Property LogFileName() As String
        Get
            If s_Initialised Then
                ' For example, base name "App" gives "App_" followed by the eight yyyyMMdd digits
                ' of the stamp, then ".log".
                Return s_LogFileNameStart & "_" & s_LogFileNameDateStamp.ToString("yyyyMMdd") & "." & s_LogFileExtension
            Else
                Throw New Exception("LogFile.LogFileName was used before the LogFile class was initialised.")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Provides access to the full path, and name of the current LogFile.
    ''' </summary>
    ''' <returns>The full path and name of the current LogFile.</returns>
    ''' <remarks>The LogFile name changes at the end of every day.</remarks>
    ''' <exception cref="Exception">If the Log File Path and Name is requested but the Log File class has not been initialised.</exception>
    Public Shared ReadOnly Property LogFilePathName() As String
        Get
            If s_Initialised Then
                Return LogFileDirectory & Path.DirectorySeparatorChar & LogFileName
            Else
                Throw New Exception("LogFile.LogFilePathName was used before the LogFile class was initialised.")
            End If
        End Get
    End Property

#End Region

#Region " Public Interface "

#Region " Initialise the LogFile "

    ''' <summary>
    ''' Initialises the Log File prior to use, and determines whether it can be re-initialised if already initialised.
    ''' </summary>
    ''' <param name="callingClass">Mandatory. The 'System.Type' of the calling class.</param>
    ''' <param name="logFileDirectory">Mandatory. The path to the Log File's Direcotry.</param>
    ''' <param name="logFileName">Optional. Default = <c>My.Application.Info.AssemblyName</c>. The base name of the Log File.</param>
    ''' <param name="callingMethod">Optional. Default = <c>CompilerServices.CallerMemberName</c>. The name of the calling method.</param>
    ''' <param name="doNotThrowExceptionIfInitialised">Optional. Default = 'True'. Whether a repeated initialisation is silently ignored.</param>
    Public Shared Sub Initialise(callingClass As Type,
                                 logFileDirectory As String,
                                 Optional logFileName As String = Nothing,
                                 <CallerMemberName> Optional callingMethod As String = Nothing,
                                 Optional doNotThrowExceptionIfInitialised As Boolean = True)
        ' A repeated call never changes the directory, base name or semaphore. By default it
        ' returns silently; when doNotThrowExceptionIfInitialised is False it throws instead.
        If s_Initialised Then
            If doNotThrowExceptionIfInitialised Then Return
            Throw New Exception("LogFile can only be initialised once.")
        End If

        s_LogFileDirectory = logFileDirectory
        ' When IsNullOrWhitespace holds for logFileName, the assembly name becomes the base name
        ' of every log file.
        s_LogFileNameStart = If(logFileName.IsNullOrWhitespace, My.Application.Info.AssemblyName, logFileName)
        ' A count of 1 makes the semaphore a mutex around file writes within this process. It is
        ' unnamed, so other processes writing the same file are not held back by it. WriteRawLine
        ' depends on it existing, and it is created only here.
        s_Semaphore = New Semaphore(InitialCount:=INITIAL_COUNT, MaximumCount:=MAXIMUM_COUNT)
        ' Set before the calls below, because they read LogFileDirectory and LogFilePathName,
        ' which throw while the flag is False.
        s_Initialised = True

        ' Creates the day's file with its header first. Old files are then pruned, and the blank
        ' line separates this session from earlier ones.
        EnsureLogFileExists()
        DeleteLogHistory()
        EnterBlankLine()

        ' For example, a call from the Load method of a class named MainForm gives
        ' "MainForm.Load".
        Dim moduleLocation As String = String.Format("{0}.{1}", callingClass.Name, callingMethod)
        Dim appInfo As AssemblyInfo = My.Application.Info
        EnterInformation(moduleLocation, $"----- {appInfo.CompanyName} {appInfo.ProductName} Version {appInfo.Version} has been STARTED.")
        EnterInformation(moduleLocation, $"Operating System = ""{My.Computer.Info.OSFullName}"" ({My.Computer.Info.OSVersion})")
        EnterInformation(moduleLocation, $"Computer Name is ""{My.Computer.Name}"". User Name is ""{System.Security.Principal.WindowsIdentity.GetCurrent()?.Name}""")
    End Sub

    ''' <summary>
    ''' Tests whether the Log File exists in the specified directory, and resets the Log File Name
    ''' if the date has rolled-over.
    ''' </summary>
    ''' <remarks>It is *** vital *** that we 'Dispose' of the 'StreamWriter' object as it holds a file lock.
    ''' Testing has found that the lock is maintained by the application until garbage collection occurs,
    ''' or it is explicitly disposed of.</remarks>
    Private Shared Sub EnsureLogFileExists()
        If s_Initialised = False Then Throw New Exception("LogFile was used before it was initialised.")
        If Not Directory.Exists(LogFileDirectory) Then Directory.CreateDirectory(LogFileDirectory)

        ' Re-stamped on every call, so the file name follows the current date. The first write
        ' after midnight goes to a new file.
        s_LogFileNameDateStamp = DateTime.Today

        ' The header line is written only when the file is new; File.AppendText creates the file.
        If Not File.Exists(LogFilePathName) Then
            Using newLogFile As StreamWriter = File.AppendText(LogFilePathName)
                Try
                    newLogFile.WriteLine($"****** File Created on {DateTime.Today.ToShortDateString} at {DateTime.Now.TimeOfDay.ToString}")
                    newLogFile.Flush()
                Finally
                    newLogFile.Close()
                End Try
            End Using ' Has a Finally 'Dispose' which calls 'StreamWriter.Close'
        End If
    End Sub

#End Region

#Region " Delete Log History "

    ''' <summary>
    ''' Deletes Log Files older than a month.
    ''' </summary>
    Public Shared Sub DeleteLogHistory()
        ' Reading LogFileDirectory throws if this is called before Initialise. A missing folder
        ' means there is nothing to delete.
        If Not Directory.Exists(LogFileDirectory) Then Return

        Dim logFolder As DirectoryInfo = New DirectoryInfo(LogFileDirectory)
        ' For example, base name "App" gives the pattern "App_*.log". Files named for another base
        ' name are never touched.
        Dim logFilesearch As String = s_LogFileNameStart & "_" & "*." & s_LogFileExtension

        For Each foundFile As FileInfo In logFolder.GetFiles(logFilesearch)
            ' A longer name belongs to another base name that starts with this one and an underscore.
            If foundFile.Name.Length > s_LogFileNameStart.Length + 1 + 8 + 1 + s_LogFileExtension.Length Then Continue For
            Try
                ' First extract the Date-Stamp from the Log File name.
                Dim dateStampString As String = foundFile.Name.Substring(s_LogFileNameStart.Length + 1, 8)
                ' The format contains only digits, so the culture does not change which strings
                ' parse.
                Dim dateStamp = DateTime.ParseExact(dateStampString, "yyyyMMdd", System.Globalization.CultureInfo.CurrentCulture)

                ' Files dated on or after one month before today are kept. AddMonths clamps the
                ' day, so on the 31st, after a 30-day month, the cutoff is the 30th.
                If dateStamp < Date.Now.Date.AddMonths(-1) Then
                    foundFile.Delete()
                End If
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentOutOfRangeException
                ' This file can be deleted, it has no DateStamp in it's name (or one too short).
                foundFile.Delete()
            End Try
        Next
    End Sub

#End Region

#Region " Enter Data "

#Region " Enter Blank Line "

    ''' <summary>
    ''' Writes the empty line as-is, with no timestamp or label, and no trace or warning filter is
    ''' applied.
    ''' </summary>
    Public Shared Sub EnterBlankLine()
        WriteRawLine("")
    End Sub

    Public Shared Sub EnterBlankLine(logEntryType As LogEntryTypeEnum)
        ' Only trace and warning types can be filtered out. A value outside the enum throws
        ' NotImplementedException.
        If ShouldWriteEntry(logEntryType) Then
            EnterBlankLine()
        End If
    End Sub

#End Region

#Region " Enter Error "

    Public Shared Sub EnterError(moduleLocation As String, textToEnter As String)
        EnterData(LogEntryTypeEnum.ErrorEntry, moduleLocation, textToEnter)
    End Sub

#End Region

#Region " Enter Exception "

    ''' <summary>
    ''' Enters an Exception as an Error and then checks the InnerException, if 1 exists, and recursively enters it as an error until there are no more Inner Exceptions.
    ''' </summary>
    ''' <param name="moduleLocation">The location of the routine or module making the entry.</param>
    ''' <param name="exceptionToLog">The Exception that is to be recorded in the log file.</param>
    ''' <exception cref="System.AggregateException">Is output as individual Exceptions within the AggregateException.</exception>
    Public Shared Sub EnterException(moduleLocation As String, exceptionToLog As Exception, Optional exceptionSummary As String = "")
        ' The aggregate itself is not written. Each inner exception is logged through the
        ' recursive call, so nested aggregates are flattened too. Returning True for every item
        ' means Handle does not rethrow.
        Dim theAggregateException As AggregateException = TryCast(exceptionToLog, AggregateException)
        If theAggregateException IsNot Nothing Then

            'Log each InnerException within the AggregateException.
            theAggregateException.Handle(Function(ex As Exception) As Boolean
                                             EnterException(moduleLocation, ex, exceptionSummary)
                                             Return True
                                         End Function)

            Return
        End If

        ' 64 is only the starting capacity; the builder grows as needed.
        Dim errorMessage As New StringBuilder(64)
        errorMessage.AppendLine(exceptionSummary)
        errorMessage.Append("Exception.Source = ").AppendLine(exceptionToLog.Source)
        errorMessage.Append("Exception.Message = ").AppendLine(exceptionToLog.Message)
        ' Exception.ToString already includes the text of inner exceptions, so each inner
        ' exception appears both here and in its own entry below.
        errorMessage.Append(exceptionToLog.ToString)

        EnterData(LogEntryTypeEnum.ExceptionEntry, moduleLocation, errorMessage.ToString)
        ' One entry per level of the InnerException chain, and every level repeats the same
        ' exceptionSummary.
        If exceptionToLog.InnerException Is Nothing = False Then
            EnterException(moduleLocation, exceptionToLog.InnerException, exceptionSummary)
        End If
    End Sub

#End Region

#Region " Enter Information "

    Public Shared Sub EnterInformation(moduleLocation As String, textToEnter As String)
        EnterData(LogEntryTypeEnum.InformationEntry, moduleLocation, textToEnter)
    End Sub

#End Region

#Region " Enter Trace "

    Public Shared Sub EnterTrace(moduleLocation As String, textToEnter As String)
        ' The filter runs before the entry is formatted, so a suppressed trace never touches the
        ' file.
        If ShouldWriteTraceEntries() Then
            EnterData(LogEntryTypeEnum.TraceEntry, moduleLocation, textToEnter)
        End If
    End Sub

#End Region

#Region " Enter Warning "

    Public Shared Sub EnterWarning(moduleLocation As String, textToEnter As String)
        If ShouldWriteWarningEntries() Then
            EnterData(LogEntryTypeEnum.WarningEntry, moduleLocation, textToEnter)
        End If
    End Sub

#End Region

#End Region

#End Region

#Region " Core Support Functions "

#Region " Enter Data "

    ''' <summary>
    ''' Encodes the elements of data to be entered and performs the enrty.
    ''' </summary>
    ''' <param name="entryType">The type of entry being used.</param>
    ''' <param name="moduleLocation">The entitites location.</param>
    ''' <param name="textToEnter">The data that the entity wishes to place in the log file.</param>
    Private Shared Sub EnterData(entryType As LogEntryTypeEnum, moduleLocation As String, textToEnter As String)
        Dim logString As New StringBuilder()

        ' The date format follows the current culture. TimeSpan.ToString gives the form
        ' 14:03:07.1234567, and the fraction is left out when it is zero.
        logString.Append(DateTime.Today.ToShortDateString).Append(" ").Append(DateTime.Now.TimeOfDay.ToString).Append(" : ")
        Select Case entryType
            ' Every label is padded to the 11 characters of "Information" so the columns line up.
            ' A value outside the enum gets no label at all.
            Case LogEntryTypeEnum.InformationEntry : logString.Append("Information")
            Case LogEntryTypeEnum.WarningEntry : logString.Append("Warning    ")
            Case LogEntryTypeEnum.ErrorEntry : logString.Append("Error      ")
            Case LogEntryTypeEnum.TraceEntry : logString.Append("Trace      ")
            Case LogEntryTypeEnum.ExceptionEntry : logString.Append("Exception  ")
        End Select
        logString.Append(" : ").Append(moduleLocation).Append(" : ").Append(textToEnter)
        WriteRawLine(logString.ToString)
    End Sub

    Private Shared Sub WriteRawLine(lineText As String)
        ' Checked before waiting, because the semaphore stays Nothing until Initialise runs.
        If Not s_Initialised Then Throw New Exception("LogFile was used before it was initialised.")

        Try
            ' Keeps the date roll-over check and the append together as one step across the
            ' threads of this process.
            s_Semaphore.WaitOne()
            ' Run on every write so that a date change switches the target file before the line is
            ' appended.
            EnsureLogFileExists()

            Try
                Using AuditLog As StreamWriter = File.AppendText(LogFilePathName)
                    Try
                        AuditLog.WriteLine(lineText)
                        AuditLog.Flush()
                    Finally
                        AuditLog.Close()
                    End Try
                End Using ' Has a 'Finally': 'Dispose' which calls the 'StreamWrite.Close'
            Catch ex As Exception
                ' End User does not want these exceptions, they will always
                ' occur if two or more instances of the program are running
            End Try
        Finally
            s_Semaphore.Release()
        End Try
    End Sub

#End Region

#Region " Thread Specific LogFile Operations "

    ''' <summary>
    ''' Keyed by ManagedThreadId. It stays Nothing until the first registration, which lets the
    ''' ShouldWrite functions take the global flags without a lookup.
    ''' </summary>
    Private Shared s_ThreadLogFileRegistry As ConcurrentDictionary(Of Integer, ThreadState)

    Private Shared ReadOnly Property ThreadStateRegistry As ConcurrentDictionary(Of Integer, ThreadState)
        Get
            If s_ThreadLogFileRegistry Is Nothing Then
                ' CompareExchange stores only the first dictionary created, so threads racing here
                ' all get the same instance and the others are discarded.
                Interlocked.CompareExchange(s_ThreadLogFileRegistry, New ConcurrentDictionary(Of Integer, ThreadState), Nothing)
            End If
            Return s_ThreadLogFileRegistry
        End Get
    End Property

    Public Shared Sub DeRegisterThreadState(Optional thread As Thread = Nothing)
        Dim t As Thread = If(thread, Thread.CurrentThread)

        ' Managed thread ids can be reused after a thread ends, so removing the entry stops a
        ' later thread from inheriting these overrides. Removing an id that is not registered does
        ' nothing.
        ThreadStateRegistry.TryRemove(t.ManagedThreadId, Nothing)
    End Sub

    Public Shared Sub RegisterThreadState(Optional thread As Thread = Nothing,
                                          Optional writeTraceEntries As WriteEntryEnum? = Nothing,
                                          Optional writeWarningEntries As WriteEntryEnum? = Nothing)

        Dim selectedThread As Thread = If(thread, Thread.CurrentThread)
        ' GetOrAdd keeps an existing state. Only the arguments that are supplied overwrite it, and
        ' omitted ones keep their earlier value. A new state starts at UseGlobal for both
        ' settings.
        Dim LogFileProperties As ThreadState = ThreadStateRegistry.GetOrAdd(selectedThread.ManagedThreadId,
                                                                            Function(x As Integer) New ThreadState(selectedThread))
        If writeTraceEntries.HasValue Then LogFileProperties.WriteTraceEntries = writeTraceEntries.Value
        If writeWarningEntries.HasValue Then LogFileProperties.WriteWarningEntries = writeWarningEntries.Value
    End Sub

    Public Shared Sub UpdateThreadState(Optional thread As Thread = Nothing,
                                        Optional writeTraceEntries As WriteEntryEnum? = Nothing,
                                        Optional writeWarningEntries As WriteEntryEnum? = Nothing)
        ' Same effect as RegisterThreadState, including creating the entry when the thread is not
        ' registered yet.
        RegisterThreadState(thread, writeTraceEntries, writeWarningEntries)
    End Sub

#End Region

#Region " Write Entry "

    ''' <summary>
    ''' Provides support for determining which Entry Types should be written to the Log File.
    ''' </summary>
    ''' <param name="writeEntryType">The type of entry being considered.</param>
    ''' <returns>'True' if the entry should be written out; otherwise, 'False'.</returns>
    Private Shared Function ShouldWriteEntry(writeEntryType As LogEntryTypeEnum) As Boolean
        Select Case writeEntryType
            Case LogEntryTypeEnum.InformationEntry, LogEntryTypeEnum.ErrorEntry, LogEntryTypeEnum.ExceptionEntry
                Return True
            Case LogEntryTypeEnum.TraceEntry
                Return ShouldWriteTraceEntries()
            Case LogEntryTypeEnum.WarningEntry
                Return ShouldWriteWarningEntries()
            Case Else
                Throw New NotImplementedException($"Entry type ""{writeEntryType.ToString}"" not implemented.")
        End Select
    End Function

#Region " Write Trace Entries "

    ''' <summary>
    ''' Determines whether a Trace Entry should be written to the Log File.
    ''' </summary>
    ''' <returns>'True' if a Tace Entry should be written to the Log File; Otherwise, 'False'.</returns>
    ''' <remarks>
    ''' If no Thread is found in the <c>ThreadLogFileRegistry</c> then we use class <c>LogFile.WriteTraceEntries</c>; Otherwise, the
    ''' <c>ThreadState.ShouldWriteTraceEntries</c> function decides.
    ''' </remarks>
    Private Shared Function ShouldWriteTraceEntries() As Boolean
        ' With no registrations, the class-wide flag decides. Unregistered threads also fall back
        ' to it when other threads are registered.
        If s_ThreadLogFileRegistry.IsNullOrEmpty() Then Return LogFile.WriteTraceEntries

        Dim ThreadState As ThreadState = Nothing
        If ThreadStateRegistry.TryGetValue(Thread.CurrentThread.ManagedThreadId, ThreadState) Then
            Return ThreadState.ShouldWriteTraceEntries
        Else
            Return LogFile.WriteTraceEntries
        End If
    End Function

#End Region

#Region " Write Warning Entries "

    ''' <summary>
    ''' Determines whether a Warning Entry should be written to the Log File.
    ''' </summary>
    ''' <returns>'True' if a Warning Entry should be written to the Log File; Otherwise, 'False'.</returns>
    ''' <remarks>
    ''' If no Thread is found in the <c>ThreadLogFileRegistry</c> then we use class <c>LogFile.WriteWarningEntries</c>; Otherwise, the override specified by the Thread State.
    ''' </remarks>
    Private Shared Function ShouldWriteWarningEntries() As Boolean
        If s_ThreadLogFileRegistry.IsNullOrEmpty() Then Return LogFile.WriteWarningEntries

        Dim ThreadState As ThreadState = Nothing
        If ThreadStateRegistry.TryGetValue(Thread.CurrentThread.ManagedThreadId, ThreadState) Then
            Return ThreadState.ShouldWriteWarningEntries
        Else
            Return LogFile.WriteWarningEntries
        End If
    End Function

#End Region

#End Region

#End Region

#Region " Nested Classes "

#Region " LogEntryTypeEnum "

    ''' <summary>
    ''' No member has the value 0, so a default or unset value makes ShouldWriteEntry throw.
    ''' </summary>
    Public Enum LogEntryTypeEnum As Integer
        InformationEntry = 1
        WarningEntry = 2
        ErrorEntry = 3
        TraceEntry = 4
        ExceptionEntry = 5
    End Enum

#End Region

#Region " WriteEntryEnum "

    ''' <summary>
    ''' Determines whether an Entry should be written of the selected type.
    ''' </summary>
    Public Enum WriteEntryEnum As Integer
        ''' <summary>
        ''' Zero is the default for a new ThreadState, so a thread defers to the class-wide flags
        ''' until a setting is given.
        ''' </summary>
        UseGlobal = 0
        [On] = 1
        [Off] = 2
    End Enum

#End Region

#Region " ThreadState "

    ''' <summary>
    ''' Holds one thread's trace and warning overrides. The global flags are read on each call, so
    ''' changing them takes effect at once for settings left at UseGlobal.
    ''' </summary>
    Private Class ThreadState

#Region " Constructor "

        Public Sub New(sourceThread As Thread)
            ' Only the id is kept; no reference to the Thread object is held.
            m_ManagedThreadID = sourceThread.ManagedThreadId
        End Sub

#End Region

        Private m_ManagedThreadID As Integer

        Public ReadOnly Property ManagedThreadID As Integer
            Get
                Return m_ManagedThreadID
            End Get
        End Property

#Region " Write Trace Entries "

        ''' <summary>
        ''' Determines whether the current thread should permit LogFile entries of Type <c>Trace</c>.
        ''' </summary>
        Public Property WriteTraceEntries As WriteEntryEnum

        ''' <summary>
        ''' Determines whether the current thread should write LogFile entries of Type <c>Trace</c>.
        ''' If the thread's setting is 'UseGlobal' then the function returns <c>LogFile.WriteTraceEntries</c>.
        ''' </summary>
        ''' <returns>'True' if Trace entries should be written; otherwise, 'False'.</returns>
        Public Function ShouldWriteTraceEntries() As Boolean
            Return ShouldWriteEntry(WriteTraceEntries, LogFile.WriteTraceEntries)
        End Function

#End Region

#Region " Write Warning Entries "

        ''' <summary>
        ''' Determines whether the current thread should permit LogFile entries of Type <c>Warning</c>.
        ''' </summary>
        Public Property WriteWarningEntries As WriteEntryEnum

        ''' <summary>
        ''' Determines whether the current thread should write LogFile entries of Type <c>Warning</c>.
        ''' If the thread's setting is 'UseGlobal' then the function returns <c>LogFile.WriteWarningEntries</c>.
        ''' </summary>
        ''' <returns>'True' if Warning entries should be written; otherwise, 'False'.</returns>
        Public Function ShouldWriteWarningEntries() As Boolean
            Return ShouldWriteEntry(WriteWarningEntries, LogFile.WriteWarningEntries)
        End Function

#End Region

        ''' <summary>
        ''' A common function to determine if the Thread-Specific <paramref name="writeEntryValue"/> should be used,
        ''' or the <paramref name="globalValue"/>.
        ''' </summary>
        ''' <param name="writeEntryValue">The Thread-Specific setting.</param>
        ''' <param name="globalValue">The class-wide setting.</param>
        ''' <returns>'True' if the entry should be written; otherwise, 'False'.</returns>
        ''' <remarks>'UseGlobal' returns the <paramref name="globalValue"/>; 'On' returns 'True'; 'Off' returns 'False'.</remarks>
        Private Shared Function ShouldWriteEntry(writeEntryValue As WriteEntryEnum, globalValue As Boolean) As Boolean
            Select Case writeEntryValue
                Case WriteEntryEnum.UseGlobal : Return globalValue
                Case WriteEntryEnum.On : Return True
                Case WriteEntryEnum.Off : Return False
                ' Reached only by an integer cast to WriteEntryEnum that matches none of its
                ' members.
                Case Else : Throw New NotImplementedException($"{writeEntryValue.ToString} not implemented.")
            End Select
        End Function

    End Class

#End Region

#End Region

End Class
