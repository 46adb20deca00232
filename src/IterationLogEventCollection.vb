''' <summary>
''' Holds the events of one iteration log and one event type, and stamps each inserted item with
''' that log and type. RemoveAllNonErroneousEntries copies the matches with ToList before removing
''' them, so the collection is not changed while it is being enumerated.
''' </summary>
Public Class IterationLogEventCollection

    Inherits BusinessEntityCollection(Of IterationLogEvent)

    Public Sub New(ByVal iterationLog As IterationLog, ByVal eventType As Integer)
        MyBase.New()
        m_IterationLog = iterationLog
        m_EventType = eventType
    End Sub

    Public Sub New(ByVal iterationLog As IterationLog, ByVal eventType As Integer, ByVal items As IEnumerable(Of IterationLogEvent))

        ' Chaining to the first constructor sets the log and type before AddRange, so
        ' OnItemInserted stamps the added items with them.
        Me.New(iterationLog, eventType)
        Me.AddRange(items)

    End Sub

    Public ReadOnly Property ContainsErroneousEntries As Boolean
        Get
            Return Me.Any(Function(e) e.ErroneousEntry)
        End Get
    End Property

    Public Sub RemoveAllNonErroneousEntries()
        For Each ie As IterationLogEvent In (From ile As IterationLogEvent In Me
                                                        Where Not ile.ErroneousEntry).ToList()
            Me.Remove(ie)
        Next
    End Sub


    Protected Overrides Sub OnItemInserted(ByVal item As IterationLogEvent)
        With item
            .IterationLog = m_IterationLog
            .EventType = m_EventType
        End With

        MyBase.OnItemInserted(item)

    End Sub

    Private m_IterationLog As IterationLog
    Private m_EventType As Integer
End Class
