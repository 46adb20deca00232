''' <summary>
''' Reports whether any entities are pending deletion and how many are.
''' </summary>
Public Interface IDeleteBucket(Of TType)
    Function HasDeletedEntities() As Boolean
    Function PendingDeleteCount() As Integer
End Interface
