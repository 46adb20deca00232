''' <summary>
''' Settable sequence number plus a query on resequencing after an insert.
''' </summary>
Public Interface ISequencedItem
    Property Sequence() As Integer
    Function ShouldResequenceAfterInsert() As Boolean
End Interface
