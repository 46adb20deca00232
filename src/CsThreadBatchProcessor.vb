' Runs a caller-supplied action over queued items on one worker thread at a time, retrying items
' until the action returns True or they throw too often. AddItemToProcess adds to a lazily created
' bag and starts a thread only when none is running. That thread drains the bag in passes, puts
' retry items back and pauses between passes. The thread field, the bag and the continue flag are
' shared between callers and the thread, with Interlocked guarding creation of the thread and the
' bag.
Imports System.Collections.Concurrent
Imports System.Threading

Public Class CsThreadBatchProcessor(Of T)
    Public Sub New(ByVal processAction As Func(Of T, Boolean))
        If (processAction Is Nothing) Then
            Throw New ArgumentNullException("Process Action cannot be nothing.")
        End If
        m_ProcessAction = processAction
    End Sub
    Public Event QueuedItemFailedRemoved(sender As Object, e As QueueItemFailedRemoved(Of T))


    Private ReadOnly Property ItemsToProcess As ConcurrentBag(Of T)
        Get
            If (Not _ItemsToProcess Is Nothing) Then Return _ItemsToProcess
            Interlocked.CompareExchange(_ItemsToProcess, New ConcurrentBag(Of T), Nothing)
            Return _ItemsToProcess
        End Get
    End Property
    Private _ItemsToProcess As ConcurrentBag(Of T)

#Region "AppLogic Thread"

    Private m_ProcessingThread As Threading.Thread
    Private m_ProcessAction As Func(Of T, Boolean)
    ''' <summary>
    ''' Starts True and is only ever set to False, by AbortProcessing(True), after which no new
    ''' processing thread is started.
    ''' </summary>
    Private m_ContinueProcessing_External As Boolean = True

#End Region

#Region "Private Member Properties"

    ''' <summary>
    ''' An item is dropped on the exception that pushes its count above this, e.g. the 11th
    ''' exception with the default 10.
    ''' </summary>
    Public Property MaximumNumberOfExceptionsPerItem As Integer = 10
    ''' <summary>
    ''' Pause in milliseconds between passes while items remain; 0 yields instead, and a negative
    ''' value skips the pause.
    ''' </summary>
    Public Property ReprocessFailedItemSleepCounter As Integer = 5000

#End Region

    ''' <summary>
    ''' With True, clears the continue flag, cuts short any sleep, and waits for the thread to exit
    ''' after one further pass if items remain; with False, the thread is aborted mid-pass and the
    ''' field cleared.
    ''' </summary>
    Public Sub AbortProcessing(tryProcessRemainingItems As Boolean)
        Dim processingThread As Threading.Thread = m_ProcessingThread
        If (Not Object.Equals(processingThread, Nothing)) Then
            If (tryProcessRemainingItems) Then
                m_ContinueProcessing_External = False
                processingThread.Interrupt()
                processingThread.Join()
            Else
                processingThread.Abort()
                Interlocked.Exchange(m_ProcessingThread, Nothing)
            End If
        End If
    End Sub

    Public Sub AddItemToProcess(ByVal itemToAdd As T)
        ItemsToProcess.Add(itemToAdd)
        TryStartNewProcessQueueThread()
    End Sub

    Private Sub TryStartNewProcessQueueThread()
        Dim threadAvailable As Boolean = (m_ProcessingThread Is Nothing)
        Dim itemAvailable As Boolean = ItemsToProcess.TryPeek(Nothing)
        Dim continueProcessing As Boolean = m_ContinueProcessing_External

        If (threadAvailable And itemAvailable And continueProcessing) Then
            Dim newProcessingThread As Threading.Thread = GetNewProcessingThread()
            ' Only the caller whose CompareExchange installs its thread starts it; a caller that
            ' loses the race just drops its unstarted thread.
            Dim prior = Interlocked.CompareExchange(m_ProcessingThread, newProcessingThread, Nothing)
            If (prior Is Nothing) Then m_ProcessingThread.Start()
        End If
    End Sub

    Private Function GetNewProcessingThread() As Threading.Thread
        Dim newProcessingThread = New Threading.Thread(AddressOf BatchProcessItems)
        ' For T = String this gives a name such as "CsThreadBatchProcessor`1(Of String) processing
        ' thread [id:N]", since Type.Name of a generic type carries its arity suffix.
        newProcessingThread.Name = Me.CsThreadBatchProcessorName & " processing thread [id:" & newProcessingThread.ManagedThreadId & "]"
        Return newProcessingThread
    End Function

    Private ReadOnly Property CsThreadBatchProcessorName As String
        Get
            Return GetType(CsThreadBatchProcessor(Of T)).Name & "(Of " & GetType(T).Name & ")"
        End Get
    End Property

    Private Sub BatchProcessItems()
        Try
            If (Object.Equals(Threading.Thread.CurrentThread, m_ProcessingThread)) Then
                Dim continueProcessing As Boolean = True
                While (ItemsToProcess.TryPeek(Nothing) And continueProcessing)
                    ' The flag is read at the top of each pass, so clearing it still lets this
                    ' pass run to its end before the loop exits.
                    continueProcessing = m_ContinueProcessing_External

                    Dim itemsToReprocess = ConsumeItemsToBeProcessed()
                    ReinsertItemsToBeReprocessed(itemsToReprocess)

                    If (m_ContinueProcessing_External) Then SleepBeforeTryingToReprocessAgain()
                End While
            End If
            ' Clearing the field and then rechecking lets items added after the loop's last check
            ' still get a thread.
            Interlocked.Exchange(m_ProcessingThread, Nothing)
            TryStartNewProcessQueueThread()

        Catch ex As Threading.ThreadAbortException
            'do nothing
        End Try
    End Sub

    Private Sub OnQueuedItemFailedRemoved(ByVal e As QueueItemFailedRemoved(Of T))
        If (Not Me.QueuedItemFailedRemovedEvent Is Nothing) Then
            RaiseEvent QueuedItemFailedRemoved(Me, e)
        End If
    End Sub

    Private Function ConsumeItemsToBeProcessed() As IEnumerable(Of T)
        ' A Static local keeps failure counts across passes for this instance; items that compare
        ' equal share one counter.
        Static FailedItemExceptionDic As New ConcurrentDictionary(Of T, Integer)
        Dim itemsToReprocess As New List(Of T)

        Dim itemToProcess As T
        While (ItemsToProcess.TryTake(itemToProcess))
            Dim processedSuccessful As Boolean
            Try
                ' An action returning False keeps the item for retry; returning True marks it done
                ' and drops it.
                processedSuccessful = (Not m_ProcessAction.Invoke(itemToProcess))
            Catch ex As Threading.ThreadAbortException
                Throw
            Catch ex As Exception
                'increment times failed
                FailedItemExceptionDic.TryAdd(itemToProcess, 0)
                Interlocked.Increment(FailedItemExceptionDic(itemToProcess))
                ' At or below the limit the item is retried; with limit 10, the 11th exception
                ' makes this False.
                processedSuccessful = (FailedItemExceptionDic(itemToProcess) <= Me.MaximumNumberOfExceptionsPerItem)

                LogFile.EnterException("CsBatchProcessingQueue.BatchProcessItems", ex, "Failed to Process a " & GetType(T).Name & " object.")
            End Try
            ' Reached when the action returned True or the item passed its limit; the failure
            ' count is removed either way, and the event fires only in the limit case.
            If (Not processedSuccessful) Then
                Dim timesFailed As Integer = 0
                If (FailedItemExceptionDic.TryGetValue(itemToProcess, timesFailed)) Then
                    If (timesFailed > Me.MaximumNumberOfExceptionsPerItem) Then
                        Me.OnQueuedItemFailedRemoved(New QueueItemFailedRemoved(Of T)(itemToProcess))
                    End If
                    FailedItemExceptionDic.TryRemove(itemToProcess, 0)
                End If
            Else
                ' Collected rather than added back at once, so the TryTake loop cannot take the
                ' same item again within this pass.
                itemsToReprocess.Add(itemToProcess)
            End If
        End While
        Return itemsToReprocess
    End Function

    Private Sub ReinsertItemsToBeReprocessed(ByVal itemsToReprocess As IEnumerable(Of T))
        For Each item In itemsToReprocess
            ItemsToProcess.Add(item)
        Next
    End Sub

    Private Sub SleepBeforeTryingToReprocessAgain()
        Try
            ' AbortProcessing(True) interrupts this sleep, which then ends early so the thread
            ' goes on to its final pass.
            If (ItemsToProcess.Any() And (ReprocessFailedItemSleepCounter > 0)) Then
                Threading.Thread.Sleep(ReprocessFailedItemSleepCounter)
            ElseIf (ReprocessFailedItemSleepCounter = 0) Then
                Threading.Thread.Yield()
            End If
        Catch ex As Threading.ThreadInterruptedException
            ' do nothing
        End Try
    End Sub

End Class

Public Class QueueItemFailedRemoved(Of T)
    Inherits EventArgs
    Public Sub New(item As T)
        m_Item = item
    End Sub

    Public ReadOnly Property Item As T
        Get
            Return m_Item
        End Get
    End Property
    Private m_Item As T

End Class
