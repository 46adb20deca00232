Imports System.Collections.Concurrent
Imports System.Text
Imports System.Threading

''' <summary>
'''  This collection manages business entities.
''' </summary>
Public Class BusinessEntityCollection(Of TBusinessEntity As BusinessEntityBase)
	Inherits CsBindingList(Of TBusinessEntity)
	Implements IDeleteBucket(Of TBusinessEntity)

	''' <summary>
	''' Lock flag for AddFromDataBase: 0 means free and 1 means held. It is private, so the
	''' derived reference collection declares and uses its own flag.
	''' </summary>
	Private ContinueSpinLock As Integer

#Region " Constructors "

	''' <summary>
	'''  Create a new instance of the collection.
	''' </summary>
	Public Sub New()
		MyBase.New()
	End Sub

	''' <summary>
	'''  Create a new instance of the collection and fill it with items.
	''' </summary>
	Public Sub New(ByVal items As IEnumerable(Of TBusinessEntity))
		Me.New()
		AddRange(items)
	End Sub

#End Region

#Region " DeleteBucket property and related methods "

	''' <summary>
	'''  The collection uses a list to track deleted objects.
	''' </summary>
	''' <remarks>
	''' Initially the delete tracking list is null as we don't expect many
	''' objects to be deleted and so don't want the overhead of a list
	''' for every collection.
	''' </remarks>
	Public ReadOnly Property DeleteBucket() As List(Of TBusinessEntity)
		<DebuggerStepThrough()>
		Get
			' Reading this property creates the list. Code that only needs to test for
			' deletions reads m_DeleteBucket so that no empty list is allocated.
			If m_DeleteBucket Is Nothing Then
				m_DeleteBucket = New List(Of TBusinessEntity)
			End If
			Return m_DeleteBucket
		End Get
	End Property
	Private m_DeleteBucket As List(Of TBusinessEntity)

	''' <summary>
	'''  Provides direct access to the delete tracking collection.
	''' </summary>
	''' <remarks>
	''' One can conceive of scenarios where it is necessary to
	''' selectively remove items from the delete bucket.
	''' </remarks>
	Public ReadOnly Property DeletedObjects() As List(Of TBusinessEntity)
		<DebuggerStepThrough()>
		Get
			Return DeleteBucket
		End Get
	End Property

	''' <summary>
	'''  The number of pending inserted entities in the collection.
	''' </summary>
	Public Overridable ReadOnly Property PendingInsertCount() As Integer
		Get
			Return Aggregate itm In Me Where itm.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Into Count()
		End Get
	End Property

	''' <summary>
	'''  The number of pending updated entities in the collection.
	''' </summary>
	Public Overridable ReadOnly Property PendingUpdateCount() As Integer
		Get
			Return Aggregate itm In Me Where itm.PersistenceState = IPersistenceState.PersistenceStateEnum.Modified Into Count()
		End Get
	End Property

	''' <summary>
	'''  Returns true if the collection contains entities to be deleted,
	'''  false otherwise.
	''' </summary>
	Public Function HasDeletedEntities() As Boolean Implements IDeleteBucket(Of TBusinessEntity).HasDeletedEntities
		' Reads the field and not the property, so asking never allocates a bucket.
		Return m_DeleteBucket IsNot Nothing AndAlso m_DeleteBucket.Any
	End Function

	Public ReadOnly Property HasPendingDeletes As Boolean
		Get
			' This reads the field, not DeleteBucket, so checking never allocates the list.
			Return Me.m_DeleteBucket IsNot Nothing AndAlso Me.m_DeleteBucket.Any
		End Get
	End Property

	''' <summary>
	'''  The number of entities pending deletion in the collection.
	''' </summary>
	Public Function PendingDeleteCount() As Integer Implements IDeleteBucket(Of TBusinessEntity).PendingDeleteCount

		' Returning early avoids creating an empty bucket just to count it.
		If Not HasDeletedEntities() Then
			Return 0
		End If

		Return DeleteBucket.Count

	End Function

#End Region

#Region " GuidIndex property and related methods "

	''' <summary>
	'''  A ConcurrentDictionary associating entities in this collection 
	'''  of type IPrimarKey(Of Guid) with their PrimaryKeys.
	''' </summary>
	Public ReadOnly Property GuidIndex As ConcurrentDictionary(Of Guid, TBusinessEntity)
		<DebuggerStepThrough()>
		Get
			' The index is built on first read from the current items. Only items implementing
			' IPrimaryKey(Of Guid) are indexed, and for a duplicate key TryAdd keeps the first
			' item.
			If m_GuidIndex Is Nothing Then
				Dim bag As New ConcurrentDictionary(Of Guid, TBusinessEntity)
				For Each b In Me
					If TypeOf b Is IPrimaryKey(Of Guid) Then
						bag.TryAdd(DirectCast(b, IPrimaryKey(Of Guid)).PrimaryKey, b)
					End If
				Next
				' The index is published only if no other thread stored one first. The losing
				' bag is discarded, and the return below reads whichever index won.
				Interlocked.CompareExchange(m_GuidIndex, bag, Nothing)
			End If
			Return m_GuidIndex
		End Get
	End Property
	Private m_GuidIndex As ConcurrentDictionary(Of Guid, TBusinessEntity)

#End Region

#Region " Equality comparer "

	''' <summary>
	'''  The comparer used to match entities across the collection and its buckets.
	''' </summary>
	Protected Property BusinessEntityEqualityComparer As IEqualityComparer(Of TBusinessEntity)

#End Region

#Region " AddFromDataBase "

	''' <summary>
	'''  Add an existing entity to the collection.
	''' </summary>
	''' <param name="item">The object to add to the collection.</param>
	Public Overridable Sub AddFromDataBase(ByVal item As TBusinessEntity)
		Try
			' Spins until this call swaps the flag from 0 to 1. The Finally block resets it to
			' 0 even if Add throws.
			SpinWait.SpinUntil(Function() Interlocked.CompareExchange(ContinueSpinLock, 1, 0) = 0)
			MyBase.Add(item)
		Finally
			Interlocked.Exchange(ContinueSpinLock, 0)
		End Try
	End Sub

	''' <summary>
	'''  Add a range of existing entities to the collection.
	''' </summary>
	''' <param name="collection">The objects to add to the collection.</param>
	Public Overridable Sub AddRangeFromDatabase(ByVal collection As IEnumerable(Of TBusinessEntity))
		' Each item takes and releases the lock on its own, so other adders can interleave
		' between items.
		For Each itm In collection
			AddFromDataBase(itm)
		Next
	End Sub

#End Region

#Region " Save and load signalling "

	''' <summary>
	'''  Signal that the SaveEntities process has been cancelled.
	''' </summary>
	''' <returns>The collection.</returns>
	Public Overridable Function CancelSaveEntities() As BusinessEntityCollection(Of TBusinessEntity)
		For Each itm In Me
			itm.CancelSaveEntity()
		Next
		' The delete bucket is kept after a cancel, unlike EndSaveEntities, so a later save
		' still sees the pending deletes.
		CancelSaveDeletedEntities()
		Return Me
	End Function

	''' <summary>
	'''  Signal to the deleted entities that the save process has been cancelled.
	''' </summary>
	''' <returns>The collection.</returns>
	Public Overridable Function CancelSaveDeletedEntities() As BusinessEntityCollection(Of TBusinessEntity)
		If Not HasDeletedEntities() Then
			Return Me
		End If
		For Each itm In DeletedObjects
			itm.CancelSaveEntity()
		Next
		Return Me
	End Function

	''' <summary>
	'''  Signal that the SaveEntites process is complete.
	''' </summary>
	''' <returns>The collection.</returns>
	Public Overridable Function EndSaveEntities() As BusinessEntityCollection(Of TBusinessEntity)
		For Each itm In Me
			itm.EndSaveEntity()
		Next
		EndSaveDeletedEntities()
		Return Me
	End Function

	''' <summary>
	'''  Signal to the deleted entities that the save process is complete
	'''  and release the delete bucket.
	''' </summary>
	''' <returns>The collection.</returns>
	Public Overridable Function EndSaveDeletedEntities() As BusinessEntityCollection(Of TBusinessEntity)
		If Not HasDeletedEntities() Then
			Return Me
		End If
		For Each itm In DeleteBucket
			itm.EndSaveEntity()
		Next
		' Drops the bucket once the deletes are signalled complete. The next access creates a
		' fresh, empty list.
		m_DeleteBucket = Nothing
		Return Me
	End Function

	''' <summary>
	'''  Signal that the load process is complete.
	''' </summary>
	''' <returns>The collection.</returns>
	Public Overridable Function EndLoadEntities() As BusinessEntityCollection(Of TBusinessEntity)
		For Each itm In Me
			itm.EndLoadEntity()
		Next
		Return Me
	End Function

#End Region

#Region " State and validation "

	''' <summary>
	'''  True if the collection holds deleted, changed or otherwise
	'''  unsaved entities.
	''' </summary>
	Public Overridable ReadOnly Property ShouldSaveEntities() As Boolean
		Get
			If HasDeletedEntities() Then
				Return True
			End If
			' Any state other than Unchanged counts as unsaved. The entity's own
			' ShouldSaveEntity then covers cases its state does not show.
			If Me.Any(Function(be) Not be.PersistenceState = IPersistenceState.PersistenceStateEnum.Unchanged) Then
				Return True
			End If
			Return Me.Any(Function(be) be.ShouldSaveEntity)
		End Get
	End Property

	''' <summary>
	'''  True if any entity in the collection has errors.
	''' </summary>
	Public Overridable ReadOnly Property HasErrors() As Boolean
		Get
			If Count = 0 Then
				Return False
			End If
			Return Me.Any(Function(be) be.HasErrors)
		End Get
	End Property

	''' <summary>
	'''  True if any entity in the collection has warnings.
	''' </summary>
	Public Overridable ReadOnly Property HasWarnings() As Boolean
		Get
			If Count = 0 Then
				Return False
			End If
			Return Me.Any(Function(be) be.HasWarnings())
		End Get
	End Property

	''' <summary>
	'''  Validate every entity in the collection.
	''' </summary>
	Public Overridable Sub Validate()
		For Each itm In Me
			itm.Validate()
		Next
	End Sub

	''' <summary>
	'''  Collect the verbose errors of all entities with errors.
	''' </summary>
	''' <param name="indentation">The indentation of the error text.</param>
	''' <returns>The error text.</returns>
	Public Overridable Function GetVerboseErrors(Optional ByVal indentation As Integer = 0) As StringBuilder
		Dim sb As New StringBuilder(128)
		' With no errors, the empty builder is returned.
		If Not Me.Any(Function(be) be.HasErrors) Then
			Return sb
		End If
		For Each itm In Me
			If itm.HasErrors Then
				' Each error text starts on a new line, so a non-empty result begins with a
				' line break.
				sb.AppendLine()
				sb.Append(itm.GetVerboseError(indentation).ToString())
			End If
		Next
		Return sb
	End Function

#End Region

#Region " RemoveAll "

	''' <summary>
	'''  Remove every item from the collection, one at a time.
	''' </summary>
	Public Overridable Sub RemoveAll()
		' Removes through RemoveItem and not ClearItems, so every item passes the
		' delete-bucket check and leaves the index. ClearItems would discard the bucket
		' instead.
		Do While Count > 0
			RemoveItem(0)
		Loop
	End Sub

#End Region

#Region " InsertItem Override "

	''' <summary>
	'''  Remove a re-added item from the delete bucket and index it.
	''' </summary>
	''' <param name="index">The index at which the item is added.</param>
	''' <param name="item">The item that is added.</param>
	Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As TBusinessEntity)
		' Re-adding an item cancels its pending delete. With a comparer, the matching bucket
		' entry is removed, which may be another instance. If nothing matches, FirstOrDefault
		' gives Nothing and no entry is removed.
		If HasDeletedEntities() Then
			Dim deletedItem As TBusinessEntity = item
			If BusinessEntityEqualityComparer IsNot Nothing Then
				deletedItem = DeleteBucket.FirstOrDefault(Function(be) BusinessEntityEqualityComparer.Equals(item, be))
			End If
			DeleteBucket.Remove(deletedItem)
		End If
		' The index is updated only once it has been built; otherwise the first read builds it
		' from the contents. A key already present keeps its existing item.
		If m_GuidIndex IsNot Nothing And TypeOf item Is IPrimaryKey(Of Guid) Then
			m_GuidIndex.TryAdd(DirectCast(item, IPrimaryKey(Of Guid)).PrimaryKey, item)
		End If
		MyBase.InsertItem(index, item)
	End Sub

#End Region

#Region " RemoveItem Override "

	''' <summary>
	'''  Track the removed item for deletion and drop it from the index.
	''' </summary>
	''' <param name="index">The index at which the item is removed.</param>
	Protected Overrides Sub RemoveItem(ByVal index As Integer)
		' The item is read before removal because the index refers to another item afterwards.
		Dim item As TBusinessEntity = Me(index)
		' The bucket records removed entities so the save process can delete them.
		If ShouldItemBeAddedToDeleteBucket(item) Then
			DeleteBucket.Add(item)
		End If
		If m_GuidIndex IsNot Nothing And TypeOf item Is IPrimaryKey(Of Guid) Then
			' Removal is by primary key. The item variable is passed ByRef and receives the
			' removed value.
			m_GuidIndex.TryRemove(DirectCast(item, IPrimaryKey(Of Guid)).PrimaryKey, item)
		End If
		MyBase.RemoveItem(index)
	End Sub

#End Region

#Region " ShouldItemBeAddedToDeleteBucket "

	''' <summary>
	'''  Newly created items are never added to the delete bucket.
	''' </summary>
	''' <param name="itemToAdd">The item to add.</param>
	Protected Overridable Function ShouldItemBeAddedToDeleteBucket(ByVal itemToAdd As TBusinessEntity) As Boolean
		' A Created entity was never saved, so removing it needs no delete.
		Return itemToAdd.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created
	End Function

#End Region

#Region " ClearItems override "

	''' <summary>
	'''  Clear all items together with the delete bucket and the index.
	''' </summary>
	Protected Overrides Sub ClearItems()
		' Clearing discards pending deletes and the index, unlike RemoveAll. The next
		' GuidIndex read rebuilds the index from the contents.
		m_DeleteBucket = Nothing
		m_GuidIndex = Nothing
		MyBase.ClearItems()
	End Sub

#End Region

End Class
