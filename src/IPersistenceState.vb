''' <summary>
''' Contract for an entity's persistence status. It has a three-value state enum, paired begin, end
''' and cancel calls around loading and saving, and flags reporting which of these is underway.
''' </summary>
Public Interface IPersistenceState
    Enum PersistenceStateEnum
        Created
        Unchanged
        Modified
    End Enum

    ReadOnly Property PersistenceState() As PersistenceStateEnum
    ReadOnly Property IsLoading() As Boolean
    ReadOnly Property IsSaving() As Boolean
    ReadOnly Property IsReloading() As Boolean
    ReadOnly Property ShouldSaveEntity() As Boolean

    Sub BeginLoadEntity() 'Order maters for these methods. Never switch order.
    Sub BeginReloadEntity()
    Sub EndLoadEntity()
    Sub BeginSaveEntity()
    Sub EndSaveEntity()
    Sub CancelSaveEntity()
End Interface
