Imports System.Threading

''' <summary>
'''  This collection contains entities we use as
'''  reference data, such as Facility lists.
''' </summary>
Public Class BusinessEntityReferenceCollection(Of TBusinessEntity As BusinessEntityBase)
	Inherits BusinessEntityCollection(Of TBusinessEntity)
	Implements IInsertBucket(Of TBusinessEntity)

	''' <summary>
	''' Separate from the base class flag, which is private there. Only InsertFromDatabase uses
	''' this one.
	''' </summary>
	Private ContinueSpinLock As Integer

#Region " Constuctors "

	''' <summary>
	'''  Create a new instance of the collection.
	''' </summary>
	Public Sub New()
		MyBase.New()
	End Sub

#End Region

#Region " Insert Bucket properties and related methods "

	''' <summary>
	'''  A list used to determine if an object should be treated as
	'''  a candidate for insert or update during the save process. 
	'''  The assumption is that we don't expect a large number of
	'''  objects here.
	''' </summary>
	Public ReadOnly Property InsertBucket() As List(Of TBusinessEntity)
		Get
			If m_InsertBucket Is Nothing Then
				m_InsertBucket = New List(Of TBusinessEntity)
			End If
			Return m_InsertBucket
		End Get
	End Property
	Private m_InsertBucket As List(Of TBusinessEntity)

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

	''' <summary>
	''' Updates are not tracked for reference data, so this is always 0.
	''' </summary>
	Public Overrides ReadOnly Property PendingUpdateCount() As Integer
		Get
			Return 0
		End Get
	End Property

	Public Overrides ReadOnly Property ShouldSaveEntities() As Boolean
		Get
			' Only pending inserts and deletes count. Modified entities alone do not make the
			' collection need a save.
			Return HasPendingInsertedEntities() Or HasDeletedEntities()
		End Get
	End Property

	Public Function HasPendingInsertedEntities() As Boolean Implements IInsertBucket(Of TBusinessEntity).HasPendingInsertedEntities
		' Reads the field so the check never allocates a bucket.
		Return m_InsertBucket IsNot Nothing AndAlso m_InsertBucket.Any
	End Function

	Public Function GetPendingInsertCount() As Integer Implements IInsertBucket(Of TBusinessEntity).GetPendingInsertCount
		If Not HasPendingInsertedEntities() Then
			Return 0
		End If
		Return InsertBucket.Count
	End Function

#End Region

#Region " AddFromDataBase "

	''' <summary>
	'''  Add an existing entity to the collection without 
	'''  marking the entity as "Created".
	''' </summary>
	''' <param name="item">The object to add to the collection.</param>
	''' <remarks>
	'''  This is a hook so that a business entity can add
	'''  itself to a parent collection and still set the
	'''  PersistenceState property to Unchanged. The BEB,
	'''  by design, calls AddFromDatabase. If the
	'''  concrete class needs specialized handling (eg,
	'''  bypass adding the entity to the insert bucket),
	'''  the concrete class can override AddFromDatabase.
	''' </remarks>
	Public Overrides Sub AddFromDataBase(ByVal item As TBusinessEntity)
		' Appends at the end through InsertFromDatabase, bypassing this class's InsertItem.
		InsertFromDatabase(Count, item)
	End Sub

	''' <summary>
	'''  Enable inserting objects from the database. 
	'''  Scenario: A new object is inserted and then a user
	'''  changes a property (triggering an "update") and then
	'''  aborts the operation.
	''' </summary>
	''' <param name="index">The index where the item will be inserted.</param>
	''' <param name="item">The item to insert.</param>
	''' <remarks>
	'''  Public methods on the base class enforce adherence to 
	'''  several important business rules, foremost is the idea
	'''  that once an object EXISTS on the server, the object 
	'''  should only be inserted once. This becomes problematic
	'''  in a subtle scenario. If a user creates an object and then
	'''  updates it, its state is CREATED. This means when the Save
	'''  process inspects the object, it infers that, because it
	'''  is created, it is not yet on the server, and therefore 
	'''  inserts it. Now what if the save is triggered, but the
	'''  user suddenly changes his mind. If the save process is
	'''  aborted, the CREATED state needs to change. Therefore 
	'''  this will get called from within the base class under
	'''  normal, error-free circumstances. This subtlety causes
	'''  the need for this intentional loophole. The application 
	'''  shouldn't provide a means at the UI level to explicitly 
	'''  insert objects from the database -- it's a behind-the-
	'''  scenes thing. We have not yet actually encountered a reason
	'''  to override this method.
	''' </remarks>
	Protected Overridable Sub InsertFromDatabase(ByVal index As Integer, ByVal item As TBusinessEntity)
		Try
			SpinWait.SpinUntil(Function() Interlocked.CompareExchange(ContinueSpinLock, 1, 0) = 0)
			' Calls the base InsertItem directly, so the item is not put in the insert bucket.
			' The base still cancels a matching pending delete and indexes it.
			MyBase.InsertItem(index, item)
		Finally
			Interlocked.Exchange(ContinueSpinLock, 0)
		End Try
	End Sub

#End Region

#Region " RemoveAll "

	''' <summary>
	'''  Remove just about everything from a collection.
	''' </summary>
	''' <remarks>
	'''  Typically needed when reloading reference data.
	'''  The delete bucket contains only reference data and 
	'''  therefore needs to be cleared. In general, don't 
	'''  alter this behavior.
	''' </remarks>
	Public Overrides Sub RemoveAll()
		' The base moves each item that is not a pending insert into the delete bucket.
		' Inserts still pending are then discarded.
		MyBase.RemoveAll()
		m_InsertBucket = Nothing
	End Sub

#End Region

#Region " ClearItems override "

	''' <summary>
	'''  Clear all object data from the collection. We use
	'''  this method during clean up operations, for example
	'''  after serialization.
	''' </summary>
	''' <remarks>
	'''  We clear both the Insert and Delete buckets when
	'''  we clear items from a reference collection.
	''' </remarks>
	Protected Overrides Sub ClearItems()
		' Drops the insert bucket. The base drops the delete bucket and the index.
		m_InsertBucket = Nothing
		MyBase.ClearItems()
	End Sub

#End Region

#Region " InsertItem Override "

	''' <summary>
	'''  Update the objects in both collections and check for pending deletions.
	''' </summary>
	''' <param name="index">The index at which the item was added.</param>
	''' <param name="item">The item that was added.</param>
	Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As TBusinessEntity)
		' An item matching a pending delete is a restore, not an insert. The base InsertItem
		' then takes it out of the delete bucket. With no comparer, Contains uses default
		' equality.
		If (Not HasDeletedEntities OrElse Not DeleteBucket.Contains(item, BusinessEntityEqualityComparer)) Then
			InsertBucket.Add(item)
		End If
		MyBase.InsertItem(index, item)
	End Sub

#End Region

#Region " RemoveItem Override "

	''' <summary>
	'''  Update the objects in both collections and check for pending deletions.
	''' </summary>
	''' <param name="index">The index at which the item was removed.</param>
	Protected Overrides Sub RemoveItem(ByVal index As Integer)
		Dim item As TBusinessEntity = Me(index)
		' The base removes the item first, while the insert bucket still holds it.
		' ShouldItemBeAddedToDeleteBucket can then see it was never saved and skip the delete.
		' Reversing these steps would queue a delete for an unsaved item.
		MyBase.RemoveItem(index)
		If HasPendingInsertedEntities() Then
			If BusinessEntityEqualityComparer IsNot Nothing Then
				' If no entry matches, item becomes Nothing and no entry is removed.
				item = InsertBucket.FirstOrDefault(Function(be) BusinessEntityEqualityComparer.Equals(item, be))
			End If
			InsertBucket.Remove(item)
		End If
	End Sub

#End Region

#Region " EndSaveEntities "

	''' <summary>
	'''  Signal that the SaveEntites process is complete.
	''' </summary>
	''' <returns>The collection.</returns>
	Public Overrides Function EndSaveEntities() As BusinessEntityCollection(Of TBusinessEntity)
		' The base also releases the delete bucket, so both buckets are empty after a
		' completed save.
		m_InsertBucket = Nothing
		Return MyBase.EndSaveEntities()
	End Function

#End Region

#Region " ShouldItemBeAddedToDeleteBucket Override "

	''' <summary>
	'''  In a properly populated reference collection, we only
	'''  want to add the item to the delete bucket unless it's
	'''  in the insert bucket.
	''' </summary>
	''' <param name="itemToAdd">The item to add.</param>
	Protected Overrides Function ShouldItemBeAddedToDeleteBucket(ByVal itemToAdd As TBusinessEntity) As Boolean
		' An item still pending insert never reached the database, so it gets no delete. With
		' no pending inserts, every removed item is queued, whatever its PersistenceState.
		Return Not HasPendingInsertedEntities OrElse Not InsertBucket.Contains(itemToAdd, BusinessEntityEqualityComparer)
	End Function

#End Region

End Class
