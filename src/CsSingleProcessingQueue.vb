Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Threading.Tasks

''' <summary>Represents a ConcurrentQueue that allows for sequential processing of items added to the queue</summary>
''' <typeparam name="T">The data type that will be added an processed by this class.</typeparam>
Public Class CsSingleProcessingQueue(Of T) : Inherits ConcurrentQueue(Of T)

#Region " Public Members and Properties "

#Region " Event Handler and Delegate Declarations "

  ''' <summary>Represents the delegate that is used to handle the ItemQueued Event</summary>
  Public Delegate Sub ItemQueuedEventHandler(ByVal sender As Object, ByVal e As QueuedItemEventArgs(Of T))
  ''' <summary>Represents the delegate that is used to handle the ProcessingComplete Event</summary>
  Public Delegate Sub ProcessingCompleteEventHandler(ByVal sender As Object, ByVal e As ProcessingCompleteEventArgs)
  ''' <summary>Represents the delegate that is used to handle the QueuedItemProcessed Event</summary>
  Public Delegate Sub QueuedItemProcessedEventHandler(ByVal sender As Object, ByVal e As QueuedItemEventArgs(Of T))
  ''' <summary>Represents the delegate that is used to handle the QueuedItemFailed Event</summary>
  Public Delegate Sub QueuedItemFailedEventHandler(ByVal sender As Object, ByVal e As QueuedItemFailedEventArgs(Of T))


#End Region

  ''' <summary>Represents the a Event that is raised when an item is Enqueued</summary>
  Public Event ItemQueued As ItemQueuedEventHandler
  ''' <summary>Represents the a Event that is raised when the processing queue has finished processing</summary>
  Public Event ProcessingComplete As ProcessingCompleteEventHandler
  ''' <summary>Represents the a Event that is raised when an item has been processed</summary>
  Public Event QueuedItemProcessed As QueuedItemProcessedEventHandler
  ''' <summary>Represents the a Event that is raised when an item has failed to process</summary>
  Public Event QueuedItemFailed As QueuedItemFailedEventHandler

#End Region

#Region " Private Members and Properties "

  ''' <summary>
  ''' The field is typed Object so the Object overloads of Interlocked.CompareExchange and
  ''' Volatile.Read can be used on it. (Thread.VolatileRead of an Object aborts Mono's JIT.)
  ''' </summary>
  Private m_ProcessingThread As Object
  Private ReadOnly Property ProcessingThread As Thread
    Get
      Return DirectCast(Volatile.Read(m_ProcessingThread), Thread)
    End Get
  End Property

#End Region

#Region " Public Properties "

  ''' <summary>Gets or sets the delay in milliseconds between iterations</summary>
  Public Property IterationDelay As Integer?

  ''' <summary>Gets or sets the action to be performed on the item processed</summary>
  Public Property ProcessAction As Action(Of T)

#End Region

#Region " Private Methods "

  ''' <summary>Starts a processing queue thread if the current ProcessingThread is Nothing</summary>
  Private Sub TryStartNewProcessQueueThread()
    Thread.MemoryBarrier() ' Forces a fresh read of ProcessingThread
    ' A thread starts only when none is assigned, an item is waiting, and this call wins the
    ' exchange. A Thread built for a losing exchange is never started.
    If ProcessingThread Is Nothing And
       MyBase.TryPeek(Nothing) AndAlso
       Interlocked.CompareExchange(m_ProcessingThread, GetNewProcessQueueThread, Nothing) Is Nothing Then
      ProcessingThread.Start()
    End If
  End Sub

  ''' <summary>Gets a new Process Queue Thread to handle the processing of items in the queue</summary>
  Private Function GetNewProcessQueueThread() As Thread
    Dim thread = New Thread(New ThreadStart(AddressOf ProcessQueue))
    ' ManagedThreadId is assigned at construction, so the name carries the id before the thread
    ' starts.
    thread.Name = "ParallelProcessQueue(Of " & GetType(T).Name & ") processing thread [id:" & thread.ManagedThreadId & "]"
    Return thread
  End Function

#Region " Event Handlers "

  ''' <summary>Handles the raising of the ItemQueued event</summary>
  ''' <param name="e">An instance of QueuedItemEventArgs(Of T) containing the arugments for the event</param>
  Protected Sub OnItemQueued(e As QueuedItemEventArgs(Of T))
    If ItemQueuedEvent IsNot Nothing Then RaiseEvent ItemQueued(Me, e)
  End Sub

  ''' <summary>Handles the raising of the ProcessingComplete event</summary>
  ''' <param name="e">An instance of ProcessingCompleteEventArgs containing the arugments for the event</param>
  Protected Sub OnProcessingComplete(e As ProcessingCompleteEventArgs)
    If ProcessingCompleteEvent IsNot Nothing Then RaiseEvent ProcessingComplete(Me, e)
  End Sub

  ''' <summary>Handles the raising of the QueuedItemProcessed event</summary>
  ''' <param name="e">An instance of QueuedItemEventArgs(Of T) containing the arugments for the event</param>
  Protected Sub OnQueuedItemProcessed(e As QueuedItemEventArgs(Of T))
    If QueuedItemProcessedEvent IsNot Nothing Then RaiseEvent QueuedItemProcessed(Me, e)
  End Sub

  ''' <summary>Handles the raising of the QueuedItemFailed event</summary>
  ''' <param name="e">An instance of QueuedItemFailedEventArgs(Of T) containing the arugments for the event</param>
  Protected Sub OnQueuedItemFailed(e As QueuedItemFailedEventArgs(Of T))
    If QueuedItemFailedEvent IsNot Nothing Then RaiseEvent QueuedItemFailed(Me, e)
  End Sub

#End Region

#End Region

#Region " Public Methods "

  ''' <summary>Adds the item to the queue</summary>
  Public Shadows Sub Enqueue(item As T)
    ' Enqueue shadows the base member. Callers holding a ConcurrentQueue reference bypass the
    ' event and the thread start.
    MyBase.Enqueue(item)

    ' This runs on the caller's thread. When a failed item is requeued, it runs on the
    ' processing thread.
    OnItemQueued(New QueuedItemEventArgs(Of T)(item))
    ' The item is enqueued first so the TryPeek check sees it and a thread can start.
    TryStartNewProcessQueueThread()
  End Sub

  ''' <summary>Aborts all items in the processing queue</summary>
  Public Sub AbortProcessing()
    ' A local copy makes sure the abort and the clearing act on the same thread.
    Dim t = ProcessingThread

    If t IsNot Nothing Then
      t.Abort()
      ' Items still queued remain. The next Enqueue starts a new thread for them.
      Interlocked.CompareExchange(m_ProcessingThread, Nothing, t)
    End If
  End Sub

  ''' <summary>
  ''' Processes items in the queue until the queue is emptied. If queue is
  ''' emptied and the ProcessingThread is assigned another thread then existing 
  ''' thread will end and this queue will be reassigned to the thread that owns it.
  ''' </summary>
  Private Sub ProcessQueue()
    Thread.MemoryBarrier()
    Dim ct = Thread.CurrentThread
    Dim item As T = Nothing
    Dim i = 0

    Try
      ' The loop ends once ProcessingThread no longer refers to this thread, whether it was
      ' cleared below or by AbortProcessing.
      While ct Is ProcessingThread
        If MyBase.TryDequeue(item) Then
          Dim hasError As Boolean = False
          Try
            ' With no ProcessAction, items are still dequeued and reported as processed.
            If ProcessAction IsNot Nothing Then ProcessAction.Invoke(item)
          Catch ex As Threading.ThreadAbortException
            ' The abort is rethrown so it reaches the outer handler instead of being counted as
            ' an item failure.
            Throw
          Catch ex As Exception
            hasError = True
            LogFile.EnterWarning("CsSingleProcessingQueue.ProcessQueue", ex.Message)
          End Try

          If hasError Then
            Dim e = New QueuedItemFailedEventArgs(Of T)(item)
            OnQueuedItemFailed(e)
            ' A requeued item goes to the back and raises ItemQueued again. An item that always
            ' fails and is always requeued keeps the loop running.
            If e.RequeueFailedItem Then Enqueue(item)
          Else
            OnQueuedItemProcessed(New QueuedItemEventArgs(Of T)(item))
          End If

          ' Failed and successful items both count. Three successes and one failure report 4.
          i += 1
        End If

        If MyBase.TryPeek(item) Then
          ' The delay applies only between items, never after the last one.
          If IterationDelay IsNot Nothing Then Thread.Sleep(CInt(IterationDelay))
        Else
          ' Clearing the field ends the loop and lets a later Enqueue start a fresh thread.
          Interlocked.Exchange(m_ProcessingThread, Nothing)
        End If
      End While

      ' This covers an item enqueued between the empty TryPeek and the clearing, which would
      ' otherwise wait for the next Enqueue.
      TryStartNewProcessQueueThread()
      ' ProcessingComplete is raised only when this run handled at least one item.
      If i > 0 Then OnProcessingComplete(New ProcessingCompleteEventArgs(i))
    Catch ex As Threading.ThreadAbortException
      '' Nothing to do as thread has already been aborted.
    End Try
  End Sub

#End Region

End Class

#Region " Event Arg Definitions "

#Region " Class ProcessingCompleteEventArgs "

''' <summary>Represents the arguements for the ProcessingComplete Event of a CsSingleProcessingQueue</summary>
Public Class ProcessingCompleteEventArgs : Inherits EventArgs

  Private m_ItemsProcessed As Integer

  ''' <summary>Default constructor for ProcessingCompleteEventArgs</summary>
  Public Sub New(itemsProcessed As Integer)
    m_ItemsProcessed = itemsProcessed
  End Sub

  ''' <summary>Gets the number of items processed</summary>
  Public ReadOnly Property ItemsProcessed As Integer
    Get
      Return m_ItemsProcessed
    End Get
  End Property

End Class

#End Region

#Region " Class QueuedItemEventArgs "

''' <summary>Represents the arguements for the ItemQueued, QueuedItemProcessed, and QueuedItemFailed Events of a CsSingleProcessingQueue</summary>
Public Class QueuedItemEventArgs(Of T) : Inherits EventArgs

  Private m_Item As T

  ''' <summary>Default constructor for QueuedItemEventArgs</summary>
  Public Sub New(item As T)
    m_Item = item
  End Sub

  ''' <summary>Gets the Item Queued</summary>
  Public ReadOnly Property Item As T
    Get
      Return m_Item
    End Get
  End Property

End Class

#End Region

#Region " Class QueuedItemFailedEventArgs "

''' <summary>Represents the arguments for the QueuedItemFailed Event of a CsSingleProcessingQueue</summary>
Public Class QueuedItemFailedEventArgs(Of T) : Inherits QueuedItemEventArgs(Of T)

  ''' <summary>Default constructor for QueuedItemFailedEventArgs</summary>
  Public Sub New(item As T)
    ' RequeueFailedItem starts False, so a failed item is dropped unless a handler sets it.
    MyBase.New(item)
  End Sub

  ''' <summary>Gets or sets a flag indicating if the failed item should be requeued for processing</summary>
  Public Property RequeueFailedItem As Boolean

End Class

#End Region

#End Region
