Imports System.Collections.Generic
Imports System.Threading

''' <summary> Base-class of a collection that persists its contents and tracks its source and deleted items. </summary>
Public MustInherit Class PersistedList(Of TBusinessEntity As BusinessEntityBase)
  Implements System.Collections.Generic.IList(Of TBusinessEntity), System.Collections.IList, IDeleteBucket(Of TBusinessEntity)

  ''' <summary> Constructor accepting the object to be used as the source. </summary>
  ''' <param name="sourceList">Object used as the source.</param>
  Protected Sub New(sourceList As IList(Of TBusinessEntity))
    ' The given list is stored, not copied. All reads and writes go through SourceList, so changes
    ' made directly on that list bypass the delete bucket.
    Me.SourceList = sourceList
  End Sub

#Region "Public properties"

  ''' <summary> Returns True if any of its items have warnings. </summary>
  Public Overridable ReadOnly Property HasWarnings As Boolean
    Get
      Return (Me.Count <> 0) AndAlso Me.Any(Function(be) be.HasWarnings())
    End Get
  End Property

  ''' <summary> Returns True if any of its items have errors. </summary>
  Public Overridable ReadOnly Property HasErrors As Boolean
    Get
      Return (Me.Count <> 0) AndAlso Me.Any(Function(be) be.HasErrors)
    End Get
  End Property

  ''' <summary> Returns true if it has any modified or delete objects to save. </summary>
  Public ReadOnly Property ShouldSaveEntities As Boolean
    Get
      ' A save is needed when deletions are pending, any item is not Unchanged, or any item
      ' reports ShouldSaveEntity itself.
      Return Me.HasDeletedEntities OrElse
              Me.Any(Function(be) (Not (be.PersistenceState = IPersistenceState.PersistenceStateEnum.Unchanged))) OrElse
              Me.Any(Function(be) be.ShouldSaveEntity)
    End Get
  End Property

#End Region

#Region "Interface implementations"

  ''' <summary> Returns True if any of its items are added and not persisted. </summary>
  Public ReadOnly Property HasPendingInserts As Boolean
    Get
      ' Created items never enter the delete bucket, so removing an unsaved item takes it out of
      ' this count without adding a pending delete.
      Return Me.SourceList.Any(Function(x) x.PersistenceState = IPersistenceState.PersistenceStateEnum.Created)
    End Get
  End Property

  ''' <summary> Returns the number of pending added items in the list. </summary>
  Public ReadOnly Property PendingInsertCount As Integer
    Get
      Return Me.SourceList.Where(Function(x) x.PersistenceState = IPersistenceState.PersistenceStateEnum.Created).Count
    End Get
  End Property

  ''' <summary> Returns the count of unpersisted items to update. </summary>
  Public ReadOnly Property PendingUpdateCount As Integer
    Get
      ' Counts only Modified items. Created items are counted by PendingInsertCount, and removed
      ' ones by PendingDeleteCount.
      Return Me.Where(Function(x) x.PersistenceState = IPersistenceState.PersistenceStateEnum.Modified).Count
    End Get
  End Property


  ''' <summary> Gets an object that can be used to synchronize access to the collection. </summary>
  Private ReadOnly Property SyncRoot As Object Implements System.Collections.ICollection.SyncRoot
    Get
      ' Nothing when the source does not implement the non-generic IList.
      Return Me.TryGetIList?.SyncRoot
    End Get
  End Property

  ''' <summary> Gets a value indicating whether access to the collection is synchronized (thread safe). </summary> 
  Private ReadOnly Property IsSynchronized As Boolean Implements System.Collections.ICollection.IsSynchronized
    Get
      ' False when the source does not implement the non-generic IList.
      Return If(Me.TryGetIList?.IsSynchronized, False)
    End Get
  End Property

  ''' <summary> Copies the elements of the collection to an array. </summary>
  Private Sub CopyTo(array As Array, index As Integer) Implements System.Collections.ICollection.CopyTo
    Dim items As TBusinessEntity() = Me.SourceList.ToArray
    ' Copies the whole source starting at index. Array.Copy throws if the target is too short to
    ' hold it.
    System.Array.Copy(items, 0, array, index, items.Length)
  End Sub

  ''' <summary> Number of items in the list. </summary>
  Public ReadOnly Property Count As Integer Implements System.Collections.Generic.ICollection(Of TBusinessEntity).Count, System.Collections.ICollection.Count
    Get
      Return Me.SourceList.Count
    End Get
  End Property

  Public ReadOnly Property IsReadOnly As Boolean Implements System.Collections.Generic.ICollection(Of TBusinessEntity).IsReadOnly, System.Collections.IList.IsReadOnly
    Get
      Return Me.SourceList.IsReadOnly
    End Get
  End Property

  ''' <summary> Adds an item to the end of the list. </summary>
  ''' <param name="item">Item to be added.</param>
  Public Sub Add(item As TBusinessEntity) Implements System.Collections.Generic.ICollection(Of TBusinessEntity).Add
    ' Add goes through Insert, so an item that was removed and is added again is taken back out of
    ' the delete bucket.
    Me.Insert(Me.Count, item)
  End Sub

  ''' <summary> Clears the list of all items. Marks existing items for delete. </summary>
  Public Sub Clear() Implements System.Collections.Generic.ICollection(Of TBusinessEntity).Clear, System.Collections.IList.Clear
    ' Every item that is not Created is queued for deletion before the source is emptied. Created
    ' items are simply dropped.
    Me.ToList.ForEach(Sub(x) Me.TryAddDeleteBucket(x))
    Me.ClearItems()
  End Sub

  Public Sub CopyTo(array() As TBusinessEntity, arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of TBusinessEntity).CopyTo
    Me.SourceList.CopyTo(array, arrayIndex)
  End Sub

  Public Function Contains(item As TBusinessEntity) As Boolean Implements System.Collections.Generic.ICollection(Of TBusinessEntity).Contains
    Return Me.SourceList.Contains(item)
  End Function

  ''' <summary> If the item is in the list it will remove it from the list and add it to the DeleteBucket list. </summary>
  ''' <param name="item">The item to be removed.</param>
  ''' <returns>Returns true if item removed/false if not able to remove item.</returns>
  Public Function Remove(item As TBusinessEntity) As Boolean Implements System.Collections.Generic.ICollection(Of TBusinessEntity).Remove
    Return RemoveItem(item)
  End Function

  Public Function GetEnumerator() As IEnumerator(Of TBusinessEntity) Implements System.Collections.Generic.IEnumerable(Of TBusinessEntity).GetEnumerator
    Return Me.SourceList.GetEnumerator
  End Function

  Private Function GetEnumerator1() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return Me.GetEnumerator
  End Function

#Region "Implicit interface"

  Private Property IList_Item(index As Integer) As Object Implements System.Collections.IList.Item
    Get
      Return Me(index)
    End Get
    Set(value As Object)
      ' CType throws InvalidCastException when value is not a TBusinessEntity.
      Me(index) = CType(value, TBusinessEntity)
    End Set
  End Property

  Private ReadOnly Property IsFixedSize As Boolean Implements System.Collections.IList.IsFixedSize
    Get
      Return If(Me.TryGetIList?.IsFixedSize, False)
    End Get
  End Property

  Public Sub RemoveAt(index As Integer) Implements System.Collections.Generic.IList(Of TBusinessEntity).RemoveAt, System.Collections.IList.RemoveAt
    ' Routed through Remove so the removed item reaches the delete bucket.
    Me.Remove(Me(index))
  End Sub

  Private Function Contains(value As Object) As Boolean Implements System.Collections.IList.Contains
    Return Me.Contains(CType(value, TBusinessEntity))
  End Function

  Private Function IndexOf(value As Object) As Integer Implements System.Collections.IList.IndexOf
    Return Me.IndexOf(CType(value, TBusinessEntity))
  End Function

  Private Sub Insert(index As Integer, value As Object) Implements System.Collections.IList.Insert
    Me.Insert(index, CType(value, TBusinessEntity))
  End Sub

  Private Sub Remove(value As Object) Implements System.Collections.IList.Remove
    Me.Remove(CType(value, TBusinessEntity))
  End Sub

  Private Function IList_Add(value As Object) As Integer Implements System.Collections.IList.Add
    Me.Add(CType(value, TBusinessEntity))
    Return Me.Count - 1
  End Function

#End Region

#End Region

  ''' <summary> Returns an item in the list at the specified index. </summary>
  ''' <param name="index">Index of item to be returned.</param>
  Default Public Property Item(index As Integer) As TBusinessEntity Implements System.Collections.Generic.IList(Of TBusinessEntity).Item
    Get
      Return Me.SourceList.Item(index)
    End Get
    Set(value As TBusinessEntity)
      ' Replaces the item directly in the source. The replaced item is not added to the delete
      ' bucket.
      Me.SourceList.Item(index) = value
    End Set
  End Property

  ''' <summary> Inserts an item in the specified position. </summary>
  ''' <param name="index">Index in the list where item should be inserted.</param>
  ''' <param name="item">      Item to be inserted. </param>
  Public Sub Insert(index As Integer, item As TBusinessEntity) Implements System.Collections.Generic.IList(Of TBusinessEntity).Insert
    ' Inserting an item that was removed earlier cancels its pending delete, so it is not both
    ' saved and deleted.
    If Me.m_DeleteBucket IsNot Nothing AndAlso Me.m_DeleteBucket.Contains(item) Then
      Me.m_DeleteBucket.Remove(item)
    End If
    Me.InsertItem(index, item)
  End Sub

  ''' <summary> Determines the index of a specific item in the list. </summary>
  ''' <param name="item">Item for which the index is to be determined.</param>
  Public Function IndexOf(item As TBusinessEntity) As Integer Implements System.Collections.Generic.IList(Of TBusinessEntity).IndexOf
    Return Me.SourceList.IndexOf(item)
  End Function

  ''' <summary> Generic List used to store items that are deleted so they can be deleted from the datasource. </summary>
  ''' <returns>List of deleted items.</returns>
  Public ReadOnly Property DeleteBucket As List(Of TBusinessEntity)
    Get
      ' Created on first access. The checks below read m_DeleteBucket directly, so asking about
      ' deletes never allocates a bucket.
      If (Me.m_DeleteBucket Is Nothing) Then
        Me.m_DeleteBucket = New List(Of TBusinessEntity)
      End If
      Return Me.m_DeleteBucket
    End Get
  End Property

  ''' <summary> Returns true if there are items in the DeleteBucket. </summary>
  Public Function HasDeletedEntities() As Boolean Implements IDeleteBucket(Of TBusinessEntity).HasDeletedEntities
    ' A missing bucket and an empty bucket both mean no pending deletes.
    Return If(Me.m_DeleteBucket?.Any(), False)
  End Function

  ''' <summary> Returns the number of deleted entities pending deletion. </summary>
  Public Function PendingDeleteCount() As Integer Implements IDeleteBucket(Of TBusinessEntity).PendingDeleteCount
    Return If(Me.m_DeleteBucket?.Count, 0)
  End Function

#Region "PersistedList tree persistence methods"

  ''' <summary> Cancels the save operation on its items, and clears the delete bucket. </summary>
  Public Overridable Function CancelSaveEntities() As PersistedList(Of TBusinessEntity)
    ' Runs over a snapshot, so callbacks that change the list do not break the loop.
    Me.ToList.ForEach(Sub(x) x.CancelSaveEntity)
    ' Cancelling keeps the deleted items in the bucket so a later save can retry them. Only
    ' EndSaveDeletedEntities empties it.
    Me.CancelSaveDeletedEntities()
    Return Me
  End Function

  ''' <summary> Cancels the save operation after an attempted save of items from the delete bucket. </summary>
  Public Overridable Function CancelSaveDeletedEntities() As PersistedList(Of TBusinessEntity)
    If Not Me.HasDeletedEntities Then Return Me
    Me.m_DeleteBucket.ForEach(Sub(x) x.CancelSaveEntity())
    Return Me
  End Function

  ''' <summary> Wraps up a list's save operation, including the delete bucket. </summary>
  Public Overridable Function EndSaveEntities() As PersistedList(Of TBusinessEntity)
    Me.ToList.ForEach(Sub(x) x.EndSaveEntity)
    Me.EndSaveDeletedEntities()
    Return Me
  End Function

  ''' <summary> Wraps up the save operation from the delete bucket. </summary>
  Public Overridable Function EndSaveDeletedEntities() As PersistedList(Of TBusinessEntity)
    If Not Me.HasDeletedEntities Then Return Me
    Me.m_DeleteBucket.ForEach(Sub(x) x.EndSaveEntity())
    ' The bucket is dropped once the save is complete; the next removal creates a new one.
    Me.m_DeleteBucket = Nothing
    Return Me
  End Function

  ''' <summary> Wraps up the loading operation for its items. </summary>
  Public Overridable Function EndLoadEntities() As PersistedList(Of TBusinessEntity)
    Me.ToList.ForEach(Sub(x) x.EndLoadEntity())
    Return Me
  End Function

#End Region

#Region "Join"

  ''' <summary> Creates a simple persisted list comprised of a list of wrapped objects. </summary>
  Public Shared Function CreateSimple() As PersistedList(Of TBusinessEntity)
    ' Wraps a new empty List, which Source then exposes.
    Return New PersistedList(Of TBusinessEntity, List(Of TBusinessEntity))(New List(Of TBusinessEntity))
  End Function

#End Region

  ''' <summary> Gets a list of all the Error/Warning messages from it's items. </summary>
  Public Overridable Function GetVerboseErrors(Optional indentation As Integer = 0) As System.Text.StringBuilder
    Dim sb As New System.Text.StringBuilder(128)
    ' Returns an empty builder when no item has errors. Otherwise each item's error text starts on
    ' a new line.
    If Not Me.Any(Function(be) be.HasErrors) Then Return sb
    For Each be As TBusinessEntity In Me
      If be.HasErrors Then
        sb.AppendLine()
        sb.Append(be.GetVerboseError(indentation).ToString)
      End If
    Next
    Return sb
  End Function

  ''' <summary> A bulk add operation, in ordered fashion, with ability to supress common calculations. </summary>
  Public Overridable Sub AddRange(items As IEnumerable(Of TBusinessEntity))
    ' Goes to the source directly, not through Insert, so items added this way stay in the delete
    ' bucket if they were there.
    Me.SourceList.AddRange(items)
  End Sub

  ''' <summary> Adds an item from the database in a thread-safe way, synchronizing the access between multilple database-reading threads. </summary>
  Public Sub AddFromDataBase(item As TBusinessEntity)
    Try
      ' spin the current thread until it's safe to enter the section below.
      SpinWait.SpinUntil(Function() Interlocked.CompareExchange(_loadSyncFlag, 1, 0) = 0)
      Me.Add(item)
    Finally
      ' Released in Finally so an Add that throws does not leave other loading threads spinning
      ' forever.
      Interlocked.Exchange(_loadSyncFlag, 0)
    End Try
  End Sub

  ''' <summary> Used by UI layer.  Subclasses can use their own logic here. </summary>
  Public Overridable Sub Validate()
    Me.ToList.ForEach(Sub(x) x.Validate())
  End Sub

#Region "Protected methods"

  ''' <summary> Inserts an item at a specific index. </summary>
  ''' <param name="index">Index at which the item should be inserted.</param>
  ''' <param name="item"  >Item to be inserted.</param>
  Protected Overridable Sub InsertItem(index As Integer, item As TBusinessEntity)
    Me.SourceList.Insert(index, item)
  End Sub

  ''' <summary> Removes an item from the list. </summary>
  ''' <param name="item">The item to be removed.</param>
  Protected Overridable Function RemoveItem(item As TBusinessEntity) As Boolean
    ' Nothing is queued for deletion when the item was not in the source.
    If Not Me.SourceList.Remove(item) Then
      Return False
    End If
    Me.TryAddDeleteBucket(item)
    Return True
  End Function

  ''' <summary> Removes all items from the collection and empties the list of all items. </summary>
  Protected Overridable Sub ClearItems()
    Me.SourceList.Clear()
  End Sub

#End Region

  Private m_DeleteBucket As List(Of TBusinessEntity)
  Private Function TryAddDeleteBucket(item As TBusinessEntity) As Boolean
    ' A Created item was never stored, so there is nothing to delete; the bucket is left
    ' unchanged.
    If item.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then Return False
    Me.DeleteBucket.Add(item)
    Return True
  End Function

  Protected ReadOnly SourceList As IList(Of TBusinessEntity)
  ''' <summary>
  ''' 0 means free; 1 means an AddFromDataBase call holds the section.
  ''' </summary>
  Private _loadSyncFlag As Integer = 0

  Private Function TryGetIList() As System.Collections.IList
    Return TryCast(Me.SourceList, System.Collections.IList)
  End Function

End Class

''' <summary> Concrete class to expose a standard list of items. </summary>
Public Class PersistedList(Of TBusinessEntity As BusinessEntityBase, TList As IList(Of TBusinessEntity))
  Inherits PersistedList(Of TBusinessEntity)
  Sub New(sourcePersistedList As TList)
    MyBase.New(sourcePersistedList)
  End Sub

  Public ReadOnly Property Source As TList
    Get
      ' Goes through CObj because the field is typed as IList; this returns the same instance that
      ' was passed to the constructor.
      Return DirectCast(CObj(Me.SourceList), TList)
    End Get
  End Property

End Class

''' <summary> Concrete class to expose a specific list of sequenced items. </summary>
Public Class PersistedSequencedList(Of TItem As {BusinessEntityBase, ISequencedItem})
  Inherits PersistedList(Of TItem, SequencedList(Of TItem))
  Sub New()
    MyBase.New(New SequencedList(Of TItem))
  End Sub

#Region "Specialized methods"

  Public Sub Resequence()
    Me.Source.Resequence()
  End Sub

#End Region

#Region "Overridden persisted list methods"

  Public Overrides Sub AddRange(items As IEnumerable(Of TItem))
    ' Using disposes the suppressor after the range is added, even if AddRange throws.
    Using Me.GetResequenceSuppressor()
      MyBase.AddRange(items)
    End Using
  End Sub

  Public Function GetResequenceSuppressor() As Suppressor
    Return Me.Source.GetResequenceSuppressor
  End Function

  Protected Overrides Sub ClearItems()
    ' Using disposes the suppressor after clearing, even if ClearItems throws.
    Using Me.GetResequenceSuppressor()
      MyBase.ClearItems()
    End Using
  End Sub

#End Region

End Class
