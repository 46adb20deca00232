''' <summary>
''' Reports whether any entities are pending insertion and how many are.
''' </summary>
Public Interface IInsertBucket(Of TType)
    Function HasPendingInsertedEntities() As Boolean
    Function GetPendingInsertCount() As Integer
End Interface
