Imports System.Collections.Concurrent
Imports System.Threading

Partial Public Class BusinessEntityCollection(Of TBusinessEntity As {BusinessEntityBase})
    Inherits CsBindingList(Of TBusinessEntity)


    'Default Constructor
    Public Sub New()
        MyBase.New()
    End Sub
    'Collection Initializer Constructor
    Public Sub New(ByVal items As IEnumerable(Of TBusinessEntity))
        Me.New()

        Me.AddRange(items)
    End Sub

    'DEPRICATED
    Public ReadOnly Property DeletedObjects As List(Of TBusinessEntity)
        <DebuggerStepThrough()>
        Get
            Return DeleteBucket
        End Get
    End Property

    Public ReadOnly Property DeleteBucket As List(Of TBusinessEntity)
        <DebuggerStepThrough()>
        Get
            If m_DeleteBucket Is Nothing Then
                m_DeleteBucket = New List(Of TBusinessEntity)
            End If
            Return m_DeleteBucket
        End Get
    End Property
    Public ReadOnly Property HasPendingDeletes As Boolean
        Get
            ' This reads the field, not DeleteBucket, so checking never allocates the list.
            Return Me.m_DeleteBucket IsNot Nothing AndAlso Me.m_DeleteBucket.Any
        End Get
    End Property

    'NOTE: Cannot use LINQ to SQL to query EntityRefCollections locally anytime they are dirty (Updated or Deleted) since LINQ does not properly handle the local non-database transactions which are used to ensure the states of the referenced objects do not change until the referencing object is committed to the database: these queries would fail to return all of the updated/dirty entities!
    'NOTE: This index is Thread Safe given that the source of the index (the collection itself not being updated by the calling application); this is because the Concurrent Dictionary is build from a loop which access the enumerators which are read only for "IDictionary'2" and there values never change because they are premaily read only unless the record is dirty but even if they are dirty the backing item in the Collection is always in sync and thats what the index values reference - thus zero synchronization issues
    Public Overridable ReadOnly Property PendingInsertCount As Integer
        Get
            Return Me.Where(Function(i) i.PersistenceState = IPersistenceState.PersistenceStateEnum.Created).Count
        End Get
    End Property

    Public Overridable ReadOnly Property PendingUpdateCount As Integer
        Get
            Return Me.Where(Function(i) i.PersistenceState = IPersistenceState.PersistenceStateEnum.Modified).Count
        End Get
    End Property

    Public ReadOnly Property PendingDeleteCount As Integer
        Get
            ' The guard avoids creating the bucket just to count it.
            If Not HasPendingDeletes Then Return 0
            Return DeleteBucket.Count
        End Get
    End Property

    Public ReadOnly Property GuidIndex As System.Collections.Concurrent.ConcurrentDictionary(Of System.Guid, TBusinessEntity)
        <DebuggerStepThrough()>
        Get
            'NOTE: Self evamps as it builds the index on the first update, but this also has the added benefit of ensuring that even aftera call to ClearItems() or collection Saves the Index will be built as needed
            If m_GuidIndex Is Nothing Then
                Dim theNewIndex As New ConcurrentDictionary(Of System.Guid, TBusinessEntity)
                For Each item In Me
                    If TypeOf item Is IPrimaryKey(Of System.Guid) Then
                        ' TryAdd keeps the first item for a duplicate key, so the earliest
                        ' item in list order wins.
                        theNewIndex.TryAdd(CType(CType(item, Object), IPrimaryKey(Of System.Guid)).PrimaryKey, item)
                    End If
                Next
                ' This publishes the new index only if no other thread set one first. A losing
                ' thread's index is discarded, and every caller returns the same instance.
                System.Threading.Interlocked.CompareExchange(Me.m_GuidIndex, theNewIndex, Nothing)
            End If

            Return m_GuidIndex
        End Get
    End Property

#Region " Item Persistence Methods "


    Protected Property BusinessEntityEqualityComparer As IEqualityComparer(Of TBusinessEntity)

    'DEV NOTE: Observer for change event, must call supreclass so it can fire the Change event for it's subscribers
    Public Overridable Sub AddFromDataBase(ByVal item As TBusinessEntity)
        Try
            ' This is a spin lock taking the flag from 0 to 1. It serializes concurrent calls
            ' to this method, and Finally resets the flag to 0.
            System.Threading.SpinWait.SpinUntil(Function() System.Threading.Interlocked.CompareExchange(Me.lockaddfromdatabase, 1, 0) = 0)
            MyBase.Add(item)
        Finally
            System.Threading.Interlocked.Exchange(Me.lockaddfromdatabase, 0)
        End Try
    End Sub
    ''' <summary>
    ''' This is not serialized, so a deserialized collection starts with the flag at 0
    ''' (unlocked).
    ''' </summary>
    <[NonSerialized]> Private lockaddfromdatabase As Integer

    'THREAD SAFE METHOD In-a single thread
    Public Overridable Sub AddRangeFromDatabase(ByVal collection As IEnumerable(Of TBusinessEntity))
        For Each item In collection
            AddFromDataBase(item)
        Next
    End Sub

    Public Overridable Function CancelSaveEntities() As BusinessEntityCollection(Of TBusinessEntity)
        For Each item In Me
            item.CancelSaveEntity()
        Next
        ' Pending deletes are cancelled too, because they are no longer in the list.
        CancelSaveDeletedEntities()
        Return Me
    End Function

    Public Overridable Function CancelSaveDeletedEntities() As BusinessEntityCollection(Of TBusinessEntity)
        If Not HasPendingDeletes Then Return Me

        For Each DeletedEntity In Me.DeletedObjects
            DeletedEntity.CancelSaveEntity()
        Next

        Return Me
    End Function

    Public Overridable Function EndSaveEntities() As BusinessEntityCollection(Of TBusinessEntity)
        For Each item In Me
            item.EndSaveEntity()
        Next

        EndSaveDeletedEntities()
        Return Me
    End Function

    Public Overridable Function EndSaveDeletedEntities() As BusinessEntityCollection(Of TBusinessEntity)
        If Not HasPendingDeletes Then Return Me

        For Each DeletedEntity In Me.DeleteBucket
            DeletedEntity.EndSaveEntity()
        Next
        ' This resets the bucket so HasPendingDeletes is false. The DeleteBucket getter
        ' recreates it when needed.
        m_DeleteBucket = Nothing
        Return Me
    End Function

    Public Overridable Function EndLoadEntities() As BusinessEntityCollection(Of TBusinessEntity)
        For Each item In Me
            item.EndLoadEntity()
        Next
        Return Me
    End Function

    Public Overridable ReadOnly Property ShouldSaveEntities As Boolean
        Get
            ' Deletes are checked first because removed items are no longer in the list for
            ' the state checks below.
            If HasPendingDeletes Then
                Return True
            ElseIf Me.Any(Function(be) be.PersistenceState <> IPersistenceState.PersistenceStateEnum.Unchanged) Then
                Return True
            ElseIf Me.Any(Function(be) be.ShouldSaveEntity) Then
                Return True
            End If

            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property HasErrors As Boolean
        Get
            If Me.Count = 0 Then Return False

            Return Me.Any(Function(be) be.HasErrors)
        End Get
    End Property

    Public Overridable ReadOnly Property HasWarnings As Boolean
        Get
            If Me.Count = 0 Then Return False

            Return Me.Any(Function(be) be.HasWarnings)
        End Get
    End Property

    Public Overridable Sub Validate()
        For Each item In Me
            item.Validate()
        Next
    End Sub

    Public Overridable Sub RemoveAll()
        ' Items are removed one at a time through RemoveItem so each goes through
        ' delete-bucket and index bookkeeping, unlike Clear.
        While Me.Count > 0
            Me.RemoveItem(0)
        End While
    End Sub

    'Uses String Builder for Efficiency and allows for compounding in other functions that build on it like  GetVerboseErrors
    Public Overridable Function GetVerboseErrors(Optional ByVal indentation As Integer = 0) As System.Text.StringBuilder
        Dim theErrorList As New System.Text.StringBuilder(128)
        ' With no errors, an empty builder is returned. Otherwise each error is preceded by a
        ' newline, so two errors give newline, e1, newline, e2.
        If Not Me.Any(Function(be) be.HasErrors) Then Return theErrorList


        For Each item In Me
            If item.HasErrors Then
                theErrorList.AppendLine()
                theErrorList.Append(item.GetVerboseError(indentation).ToString)
            End If
        Next

        Return theErrorList
    End Function

#End Region

#Region "List Behaviors (Extended)"

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As TBusinessEntity)
        If Me.HasPendingDeletes Then
            ' With no comparer, only this exact instance is removed from the bucket. With one,
            ' the first matching entry is removed, which may be a different instance.
            Dim itemToUpdate As TBusinessEntity = item

            If Me.BusinessEntityEqualityComparer IsNot Nothing Then
                itemToUpdate = Me.DeleteBucket.FirstOrDefault(Function(be) BusinessEntityEqualityComparer.Equals(item, be))
            End If

            Me.DeleteBucket.Remove(itemToUpdate)
        End If

        'NOTE: be carefull of Cyclic Object References
        'this ensure the Primary Key index is updated to track the method call if it has already been used, otherwise naking the self corrrcting query against All "Not Nothing" critera will catch it
        If m_GuidIndex IsNot Nothing And TypeOf item Is IPrimaryKey(Of System.Guid) Then
            ' TryAdd keeps an existing entry on a duplicate key, so an earlier item with the
            ' same key stays indexed.
            m_GuidIndex.TryAdd(CType(CType(item, Object), IPrimaryKey(Of System.Guid)).PrimaryKey, item)
        End If

        MyBase.InsertItem(index, item)
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim itemToRemove As TBusinessEntity = Me(index)

        If Me.ShouldItemBeAddedToDeleteBucket(itemToRemove) Then
            Me.DeleteBucket.Add(itemToRemove)
        End If

        'NOTE: be carefull of Cyclic Object References
        'this ensure the Primary Key index is updated to track the method call if it has already been used, otherwise naking the self corrrcting query against All "Not Nothing" critera will catch it
        If m_GuidIndex IsNot Nothing And TypeOf itemToRemove Is IPrimaryKey(Of System.Guid) Then
            ' TryRemove writes the removed value back into itemToRemove through its out
            ' parameter. Only index is used after this, so the list removal is unaffected.
            m_GuidIndex.TryRemove(CType(CType(itemToRemove, Object), IPrimaryKey(Of System.Guid)).PrimaryKey, itemToRemove)
        End If

        MyBase.RemoveItem(index)
    End Sub

    Protected Overridable Function ShouldItemBeAddedToDeleteBucket(ByVal itemToAdd As TBusinessEntity) As Boolean
        ' Created items were never saved, so dropping them needs no database delete.
        Return itemToAdd.PersistenceState <> Foundation.IPersistenceState.PersistenceStateEnum.Created
    End Function

    Protected Overrides Sub ClearItems()
        ' Clearing records no deletes. The index is rebuilt on the next GuidIndex access.
        Me.m_DeleteBucket = Nothing
        Me.m_GuidIndex = Nothing

        MyBase.ClearItems()
    End Sub

#End Region

End Class

Partial Public Class BusinessEntityReferenceCollection(Of TBusinessEntity As {BusinessEntityBase})
    Inherits BusinessEntityCollection(Of TBusinessEntity)

    Public ReadOnly Property InsertBucket As List(Of TBusinessEntity)
        Get
            If m_InsertBucket Is Nothing Then
                m_InsertBucket = New List(Of TBusinessEntity)
            End If
            Return m_InsertBucket
        End Get
    End Property
    Public ReadOnly Property HasPendingInserts As Boolean
        Get
            Return Me.m_InsertBucket IsNot Nothing AndAlso Me.m_InsertBucket.Any
        End Get
    End Property

    ''' <summary>
    ''' This counts only InsertBucket entries, not Created items in the list.
    ''' </summary>
    Public Overrides ReadOnly Property PendingInsertCount As Integer
        Get
            If Not HasPendingInserts Then Return 0
            Return InsertBucket.Count
        End Get
    End Property
    'A calculated property does not seem right for here because it needs to be set as the Items are updated to persist in the collection until SubmitChanges is properly executed, for each Item Type 
    Public Overrides ReadOnly Property PendingUpdateCount As Integer
        Get
            ' Updates are not tracked for this collection, so this is always zero.
            Return 0
        End Get
    End Property


    ''' <summary>
    ''' Only bucket membership counts here; item persistence states are ignored.
    ''' </summary>
    Public Overrides ReadOnly Property ShouldSaveEntities As Boolean
        Get
            'Handles First half of this logic for CollectionReference Collections otherwise uses base class logic

            Return (HasPendingInserts Or HasPendingDeletes)
        End Get
    End Property


    Public Overrides Sub AddFromDataBase(ByVal item As TBusinessEntity)
        ' This appends at the end of the list.
        InsertFromDatabase(Me.Count, item)
    End Sub
    Protected Overridable Sub InsertFromDatabase(ByVal index As Integer, ByVal item As TBusinessEntity)
        Try
            System.Threading.SpinWait.SpinUntil(Function() System.Threading.Interlocked.CompareExchange(Me.lockinsertfromdatabase, 1, 0) = 0)
            ' This calls the base InsertItem directly, skipping this class's InsertBucket
            ' tracking, so database rows never count as pending inserts. The base still runs
            ' its delete-bucket and index bookkeeping.
            MyBase.InsertItem(index, item)
        Finally
            System.Threading.Interlocked.Exchange(Me.lockinsertfromdatabase, 0)
        End Try
    End Sub
    <[NonSerialized]> Private lockinsertfromdatabase As Integer

    Public Overrides Sub RemoveAll()
        MyBase.RemoveAll()
        m_InsertBucket = Nothing
    End Sub

    Protected Overrides Sub ClearItems()
        Me.m_InsertBucket = Nothing

        MyBase.ClearItems()
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As TBusinessEntity)
        ' An item matching a pending delete is treated as re-added rather than new. The base
        ' InsertItem then takes it back out of the DeleteBucket. With no comparer set,
        ' Contains falls back to default equality.
        If Not Me.HasPendingDeletes OrElse Not Me.DeleteBucket.Contains(item, Me.BusinessEntityEqualityComparer) Then
            Me.InsertBucket.Add(item)
        End If

        MyBase.InsertItem(index, item)
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim itemToRemove As TBusinessEntity = Me(index)
        'NOTE : be carefull of Cyclic Object References
        'NOTE: since entity persistence state for entities retrived by Linked to SQL are always "SavedToDataBase" unless they are modified we do not want to delete them
        'Also this is to keep the collection Synchronized to the code of any changes was a relationship, in which case there is no changes being tracked or mechanisum for saving them
        MyBase.RemoveItem(index)

        ' The InsertBucket entry is dropped only after the base removal. The base calls
        ' ShouldItemBeAddedToDeleteBucket, which must still find the item here so a
        ' never-saved item stays out of the DeleteBucket.
        If Me.HasPendingInserts Then
            If Me.BusinessEntityEqualityComparer IsNot Nothing Then
                itemToRemove = Me.InsertBucket.FirstOrDefault(Function(be) BusinessEntityEqualityComparer.Equals(itemToRemove, be))
            End If

            'NOT ANYMORE The goal is that in this context, when adding after remove, since the item was not previouly deleted and added
            'to the Delete bucket, then it is in the same state as when it was added with an Insert by way of a save

            'NOTE : DO NOT use Me.m_DeleteBucket.Remove(OldRemovedItem) here because inside the
            'Remove here  mthod in this case is not past the actual item that was removed,
            'which in this case in a disconnected Entity Graph case is a matching item
            'That function will find and remove only a matching item
            '  It is likely that the these may not be the same object instance but 
            'just matching in everything except the object instances location in 
            'memory (i.e. their Object Address, which is what is reproted in the Hash function)
            Me.InsertBucket.Remove(itemToRemove)
        End If
    End Sub

    Public Overrides Function EndSaveEntities() As BusinessEntityCollection(Of TBusinessEntity)
        ' Pending inserts are cleared before the base ends the save on listed and deleted
        ' items.
        m_InsertBucket = Nothing
        Return MyBase.EndSaveEntities()
    End Function


    ''' <summary>
    ''' Removing an item still waiting to be inserted needs no delete. When there are no pending
    ''' inserts, every removed item goes to the DeleteBucket whatever its PersistenceState.
    ''' </summary>
    Protected Overrides Function ShouldItemBeAddedToDeleteBucket(ByVal itemToAdd As TBusinessEntity) As Boolean
        Return (Not Me.HasPendingInserts) OrElse (Not Me.InsertBucket.Contains(itemToAdd, Me.BusinessEntityEqualityComparer))
    End Function

End Class
