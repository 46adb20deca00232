Imports System.IO

''' <summary>The process-wide LogFile, initialised once into a temporary folder, and a host's way of running a processor.</summary>
Public Module TestLog
    Public ReadOnly LogDirectory As String = Path.Combine(Path.GetTempPath(), "FoundationTestLogs" & Process.GetCurrentProcess().Id)
    Public Const NAME As String = "FoundationTests"

    Public Sub EnsureInitialised()
        LogFile.Initialise(GetType(TestLog), LogDirectory, NAME)
    End Sub

    Public Function ReadToday() As String
        Return File.ReadAllText(LogFile.LogFilePathName)
    End Function

    ''' <summary>Starts the processor as a host does, waits for its first iteration to end, then stops its thread as a host does.</summary>
    Public Sub RunOneIteration(processor As CsServiceIterationProcessor)
        EnsureInitialised()
        processor.Start()
        Dim waited = Stopwatch.StartNew
        Do Until (processor.IterationCount >= 1 AndAlso {CsServiceIterationProcessorState.ThreadStatusEnum.Idle, CsServiceIterationProcessorState.ThreadStatusEnum.Disabled}.Contains(processor.ProcessorState.Status)) OrElse
                 Not processor.Thread.IsAlive OrElse waited.Elapsed.TotalSeconds > 30
            Threading.Thread.Sleep(20)
        Loop
        Threading.Thread.Sleep(300)
        processor.Thread.Abort()
        processor.Thread.Join()
    End Sub
End Module
