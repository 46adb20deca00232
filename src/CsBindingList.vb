' Keeps a list of sort keys and reorders the list's own items to match them, using compiled LINQ
' OrderBy/OrderByDescending delegates cached per element type, property name and direction. Each
' added key triggers a full re-sort: ApplySortInternal copies the items, runs one stable ordering
' per key from the front of the key list to the back, and ResetItems writes the result back by
' index with change events off. Because the last ordering applied dominates, the entry at the end
' of the key list is the primary key, and newer keys, inserted at the front, only break ties.
' ReSort rebuilds the keys from a snapshot while SortComplete and list-change events are held off,
' then raises each once. The class also adds insert/remove events, linear searches and index-based
' moves.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent
Imports System.Linq.Expressions
Imports System.Threading

''' <summary>
''' Extends the System.ComponentModel.BindingList(Of T)
''' <para>Provides a collection with multiple columns for sorting and the ApplySort abilities, 
''' plus some extra stuff like AddRange and Find/FindCore and an index swapping function.</para>
''' </summary>
''' <typeparam name="T">Any class-type to be added to the list</typeparam>
Public Class CsBindingList(Of T)
    Inherits BindingList(Of T)
    Implements IMultiSortableBindingList

    ''' <summary>
    ''' Raised after the base insert, and only for items that are not Nothing; ItemRemoved follows
    ''' the same rule in RemoveItem.
    ''' </summary>
    Public Event ItemInserted(newItem As T)
    Public Event ItemRemoved(removed As T)

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New()

        ' SortComplete is raised only while this flag is True; ReSort turns it off so its
        ' intermediate sorts stay silent.
        m_RaiseOnSortCompleteEvent = True

    End Sub


    ''' <summary>
    ''' Alternative constructor
    ''' </summary>
    Public Sub New(items As IEnumerable(Of T))

        Me.New()
        Me.AddRange(items)

    End Sub


    '-------------------------------------------------
    '- IMultiSortableBindingList Create SortComplete Event
    Public Event SortComplete As IMultiSortableBindingList.SortCompleteEventHandler Implements IMultiSortableBindingList.SortComplete


    '-------------------------------------------------
    '- IMultiSortableBindingList properties

    ''' <remarks>Always returns True for this class!</remarks>
    Protected Overrides ReadOnly Property SupportsSortingCore As Boolean
        <DebuggerStepThrough()>
        Get
            Return True
        End Get
    End Property


    ''' <remarks>In this class "IsSorted" returns True when there is something in the SortOrderList.  If nothing in the 
    ''' SortOrderList then False (obviously).</remarks>
    Protected Overrides ReadOnly Property IsSortedCore As Boolean
        <DebuggerStepThrough()>
        Get
            ' Reading SortOrderList creates the empty key list on first use, so this never sees
            ' Nothing.
            Return SortOrderList.Any
        End Get
    End Property


    Protected Overrides ReadOnly Property SortDirectionCore As ListSortDirection
        <DebuggerStepThrough()>
        Get
            If SortOrderList.Any Then
                ' The last entry is applied last in ApplySortInternal and so is the primary key:
                ' with keys [Age, Name] the items are ordered by Name first, and this returns
                ' Name's direction.
                Return SortOrderList.Last.SortDirection
            Else
                Return ListSortDirection.Ascending
            End If
        End Get
    End Property


    Protected Overrides ReadOnly Property SortPropertyCore As PropertyDescriptor
        <DebuggerStepThrough()>
        Get
            If SortOrderList.Any Then
                Return SortOrderList.Last.SortProperty
            Else
                Return Nothing
            End If
        End Get
    End Property

    Protected Overrides ReadOnly Property SupportsSearchingCore As Boolean
        <DebuggerStepThrough()>
        Get
            Return True
        End Get
    End Property


    '-------------------------------------------------
    '- List to store the lists of SortItems and SortDirections
    Private m_SortOrderList As List(Of IMultiSortableBindingList.SortOrderItem)

    ''' <summary>
    ''' RemoveSortCore tests the field instead, so it can skip work when no key was ever added.
    ''' </summary>
    Private ReadOnly Property SortOrderList As List(Of IMultiSortableBindingList.SortOrderItem)
        Get
            If m_SortOrderList Is Nothing Then
                m_SortOrderList = New List(Of IMultiSortableBindingList.SortOrderItem)
            End If
            Return m_SortOrderList
        End Get
    End Property

    Public Function GetSortOrdering() As ReadOnlyCollection(Of IMultiSortableBindingList.SortOrderItem) Implements IMultiSortableBindingList.GetSortOrdering
        Dim sortList As IEnumerable(Of IMultiSortableBindingList.SortOrderItem) = m_SortOrderList
        If sortList Is Nothing Then sortList = Enumerable.Empty(Of IMultiSortableBindingList.SortOrderItem)
        ' The list is copied, so ReSort keeps the keys after RemoveSortCore clears the live list;
        ' the SortOrderItem objects themselves are shared, not copied.
        Dim sortOrdering = sortList.ToList
        Return New ReadOnlyCollection(Of IMultiSortableBindingList.SortOrderItem)(sortOrdering)
    End Function


    ''' <summary>
    ''' Returns a Property Descriptor for this underlying binding list type
    ''' </summary>
    ''' <remarks>Has application when creating SortOrderItems for multi-sort.</remarks>
    Public Overridable Function GetPropertyDescriptor(propertyName As String) As PropertyDescriptor Implements IMultiSortableBindingList.GetPropertyDescriptor

        ' Case-insensitive lookup among T's type-level properties; returns Nothing when no
        ' property has that name.
        Return TypeDescriptor.GetProperties(GetType(T)).Find(propertyName, True)

    End Function


    ''' <summary>
    ''' Add a sort that will stack on top of any present sorts.
    ''' </summary>
    Public Overridable Sub AddMultiSort(sortOrderItem As IMultiSortableBindingList.SortOrderItem) Implements IMultiSortableBindingList.AddMultiSort

        AddMultiSortCore(sortOrderItem)

    End Sub


    ''' <summary>
    ''' Add a new sort on the property given, this will stack on top of any other sorts
    ''' </summary>
    Public Overridable Sub AddMultiSort(propertyName As String, direction As ListSortDirection)

        AddMultiSort(New IMultiSortableBindingList.SortOrderItem(GetPropertyDescriptor(propertyName), direction))

    End Sub


    '-------------------------------------------------
    '- Re-Sort Methods - Re-creates the given sort order
    Public Sub ReSort(Optional raiseListChangedEvents As Boolean = True) Implements IMultiSortableBindingList.ReSort

        ReSort(GetSortOrdering(), raiseListChangedEvents)

    End Sub

    ''' <summary>
    ''' Just performs the sort - you need to specify the sort items.
    ''' </summary>
    ''' <param name="sortOrdering">IEnumerable of IMultiSortableBindingList.SortOrderItem</param>
    Public Sub ReSort(sortOrdering As IEnumerable(Of IMultiSortableBindingList.SortOrderItem), Optional raiseListChangedEvents As Boolean = True) Implements IMultiSortableBindingList.ReSort


        If sortOrdering Is Nothing Then Return

        Dim raiseSortEvent As Boolean = m_RaiseOnSortCompleteEvent
        Dim raiseListEvents As Boolean = Me.RaiseListChangedEvents

        Try

            m_RaiseOnSortCompleteEvent = False
            Me.RaiseListChangedEvents = False
            RemoveSortCore()

            ' The snapshot is in key-list order and AddMultiSortCore inserts at index 0, so
            ' feeding it reversed rebuilds the same order: [Age, Name] is re-added as Name then
            ' Age, giving [Age, Name] again. Each AddMultiSort runs a full sort, so N keys cost N
            ' sorts.
            For Each orderItem In sortOrdering.Reverse.ToList
                AddMultiSort(orderItem)
            Next

        Finally

            ' Restored in Finally so a failing sort does not leave the list silent.
            m_RaiseOnSortCompleteEvent = raiseSortEvent
            Me.RaiseListChangedEvents = raiseListEvents

        End Try

        ' One SortComplete for the whole rebuild, raised only if the flag was on before the call.
        OnSortComplete(EventArgs.Empty)

        ' ResetItems skipped its own Reset while RaiseListChangedEvents was off, so one is raised
        ' here when both the caller and the list's setting allow it.
        If raiseListChangedEvents = True And Me.RaiseListChangedEvents = True Then OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))

    End Sub


    Private m_RaiseOnSortCompleteEvent As Boolean

    Protected Overridable Sub OnSortComplete(e As EventArgs)

        If m_RaiseOnSortCompleteEvent = True Then

            RaiseEvent SortComplete(Me, e)

        End If

    End Sub


    Protected Overridable Sub AddMultiSortCore(sortOrderItem As IMultiSortableBindingList.SortOrderItem)
        ' Keys are matched by property name, so re-adding a property already present only changes
        ' its direction and keeps its place and priority.
        Dim si As IMultiSortableBindingList.SortOrderItem = SortOrderList.FirstOrDefault(Function(sip) sip.SortProperty.Name = sortOrderItem.SortProperty.Name)
        If si Is Nothing Then
            ' A new key goes to the front, where it is applied first and so ranks lowest: adding
            ' Name and then Age yields [Age, Name], ordering by Name with ties broken by Age.
            SortOrderList.Insert(0, sortOrderItem)
        Else
            si.SortDirection = sortOrderItem.SortDirection
        End If

        ApplySortInternal()

    End Sub

    ''' <summary>
    ''' Called by the standard single-column ApplySort.
    ''' </summary>
    Protected Overrides Sub ApplySortCore(prop As PropertyDescriptor, direction As ListSortDirection)

        ' Clears all existing keys so a single-column sort replaces a multi-column one instead of
        ' stacking on it.
        RemoveSortCore()

        AddMultiSortCore(New IMultiSortableBindingList.SortOrderItem(prop, direction))

    End Sub


    Protected Overrides Sub RemoveSortCore()
        If m_SortOrderList IsNot Nothing Then

            ' Only the keys are cleared; the items keep their current order.
            SortOrderList.Clear()

            OnSortComplete(EventArgs.Empty)

        End If
    End Sub


    Private Sub ApplySortInternal()

        ' Works on a copy so the full ordering is computed before any position in the list is
        ' overwritten.
        Dim itemsToSort = Me.ToList

        ' OrderBy is stable, so each pass keeps the previous pass's order among equal keys, and
        ' the pass for the last entry decides the primary order.
        For Each sortinfo In SortOrderList

            itemsToSort = OrderItemsBy(itemsToSort, sortinfo.SortProperty, sortinfo.SortDirection)

        Next

        ResetItems(itemsToSort)

    End Sub


    ''' <summary>
    ''' Applies the keys in the given sequence, so the last is primary, matching the instance sort
    ''' when given GetSortOrdering's result; returns a new List, or the source itself when there are
    ''' no keys.
    ''' </summary>
    Public Shared Function ApplyMultiSort(sourceItems As IEnumerable(Of T), sortOrder As IEnumerable(Of IMultiSortableBindingList.SortOrderItem)) As IEnumerable(Of T)

        For Each si In sortOrder
            sourceItems = OrderItemsBy(sourceItems, si.SortProperty, si.SortDirection)
        Next

        Return sourceItems

    End Function


    Private Shared Function CreateOrderByMethod(prop As PropertyDescriptor, direction As ListSortDirection) As Func(Of IEnumerable(Of T), IEnumerable(Of T))

        Dim paramLambda As ParameterExpression = Expression.Parameter(GetType(T))

        Dim expr As Expression = Nothing
        ' A property that exists on T is read directly; a descriptor with no matching CLR property
        ' is read through its own GetValue on the item and converted to its PropertyType.
        If GetType(T).GetProperty(prop.Name) Is Nothing Then
            expr = Expression.Convert(Expression.Call(Expression.Constant(prop), "GetValue", Type.EmptyTypes, paramLambda), prop.PropertyType)
        Else
            expr = Expression.Property(paramLambda, prop.Name)
        End If

        Dim propReturn = Expression.Lambda(expr, paramLambda)

        Dim cacheKey = GetCacheKey(prop, direction)

        Dim methodName = GetOrderByMethodName(direction)

        Dim paramIEnumerable = Expression.Parameter(GetType(IEnumerable(Of T)))

        ' Picks the two-parameter Enumerable overload (source and key selector), closes it over T
        ' and the key type, and compiles a delegate of the form items => items.OrderBy(x => key).
        Return Expression.Lambda(Of Func(Of IEnumerable(Of T), IEnumerable(Of T)))(
                    Expression.[Call](GetType(Enumerable).GetMethods().Where(Function(m) m.Name = methodName AndAlso m.GetParameters().Length = 2).[Single]().MakeGenericMethod(New Type() {GetType(T), prop.PropertyType}), New Expression() {paramIEnumerable, propReturn}),
                    New ParameterExpression() {paramIEnumerable}
                ).Compile()

    End Function


    Private Shared Function GetCacheKey(prop As PropertyDescriptor, direction As ListSortDirection) As String
        ' For Name descending this gives T's GUID string followed by "NameOrderByDescending";
        ' since only name and direction are included, two descriptors with the same name and
        ' direction reuse whichever delegate was compiled first.
        Return GetType(T).GUID.ToString & prop.Name & GetOrderByMethodName(direction)
    End Function


    Private Shared Function GetOrderByMethodName(direction As ListSortDirection) As String
        Return If(direction = ListSortDirection.Ascending, "OrderBy", "OrderByDescending")
    End Function


    ''' <summary>
    ''' Shared per closed generic type and created on first use by OrderItemsBy.
    ''' </summary>
    Private Shared _cache As ConcurrentDictionary(Of String, Func(Of IEnumerable(Of T), IEnumerable(Of T)))
    Private Shared Function OrderItemsBy(itemsToOrder As IEnumerable(Of T), prop As PropertyDescriptor, direction As ListSortDirection) As List(Of T)

        ' CompareExchange installs the dictionary only if the field is still Nothing, so
        ' concurrent first calls all use the same instance.
        If _cache Is Nothing Then Interlocked.CompareExchange(_cache, New ConcurrentDictionary(Of String, Func(Of IEnumerable(Of T), IEnumerable(Of T))), Nothing)

        Dim cacheKey = GetCacheKey(prop, direction)

        ' Two threads may both compile here; TryAdd keeps the first delegate and drops the other,
        ' so the lookup below succeeds either way.
        If _cache.ContainsKey(cacheKey) = False Then

            _cache.TryAdd(cacheKey, CreateOrderByMethod(prop, direction))

        End If

        ' ToList materializes the lazy ordering so the next pass and ResetItems work on a fixed
        ' list.
        Return _cache(cacheKey).Invoke(itemsToOrder).ToList

    End Function




    '-------------------------------------------------
    '- Additional "things" added to allow more BindingList functionability

    Public Sub AddRange(collection As IEnumerable(Of T))

        ' Each item goes through InsertItem at the end of the list; an active sort is not
        ' reapplied, so ReSort is needed to restore the order.
        For Each ent In collection

            Me.Add(ent)

        Next

    End Sub

    Public Overloads Sub ApplySort(propertyName As String, direction As ListSortDirection)
        ' Unlike GetPropertyDescriptor, this lookup is case-sensitive.
        ApplySortCore(System.ComponentModel.TypeDescriptor.GetProperties(GetType(T)).Find(propertyName, False), direction)
    End Sub

    Public Overloads Sub ApplySort(prop As PropertyDescriptor, direction As ListSortDirection)
        ApplySortCore(prop, direction)
    End Sub

    Public Overloads Function Find(prop As PropertyDescriptor, key As Object) As T

        For Each ent In Me
            ' Items whose property value is Nothing are passed over unless the key is Nothing.
            ' Without a match, Nothing (the default of T) is returned.
            If Object.Equals(prop.GetValue(ent), key) Then
                Return ent
            End If
        Next

        Return Nothing

    End Function


    Public Overloads Function Find(prop As String, key As Object) As T

        Return Find(
            TypeDescriptor.GetProperties(GetType(T)).Find(prop, False),
            key)

    End Function

    Public ReadOnly Property IsSorted() As Boolean
        Get
            Return IsSortedCore
        End Get
    End Property


    ''' <summary>
    ''' Moves the Item up in the collection - swaps with item above
    ''' </summary>
    ''' <returns>Moved item</returns>
    Public Overridable Function MoveUp(item As T) As T

        ' Returns Nothing for fewer than two items, a Nothing item, an item not in the list, or
        ' the first item. IndexOf finds the first equal entry, so with duplicates the first
        ' occurrence moves.
        If Me.Count < 2 Or item Is Nothing Then Return Nothing
        Dim itemIdx As Integer = Me.IndexOf(item)
        Dim newIdx As Integer = itemIdx - 1

        If itemIdx < 1 Or itemIdx >= Me.Count Then Return Nothing
        If newIdx < 0 Then Return Nothing

        'Do the swap
        Me(itemIdx) = Me(newIdx)
        ' Each assignment goes through SetItem, which raises ItemChanged for its position when
        ' RaiseListChangedEvents is on, before the ItemMoved below.
        Me(newIdx) = item

        'Notify of the move
        OnListChanged(New ListChangedEventArgs(ListChangedType.ItemMoved, newIdx, itemIdx))

        ' Returns the neighbour that took the item's old place: [A, B, C] with MoveUp(C) becomes
        ' [A, C, B] and returns B.
        Return Me(itemIdx)

    End Function


    ''' <summary>
    ''' Moves the Item down in the collection - swaps with item below
    ''' </summary>
    ''' <returns>Moved item</returns>
    Public Overridable Function MoveDown(item As T) As T

        If Me.Count < 2 Or item Is Nothing Then Return Nothing

        Dim itemIdx As Integer = Me.IndexOf(item)
        Dim newIdx As Integer = itemIdx + 1

        ' Rejects an item not found (-1) and the last item, which has nothing below it.
        If itemIdx < 0 Or itemIdx >= (Me.Count - 1) Then Return Nothing
        If newIdx >= Me.Count Then Return Nothing

        'Do the swap
        Me(itemIdx) = Me(newIdx)
        Me(newIdx) = item

        'Notify of the move
        OnListChanged(New ListChangedEventArgs(ListChangedType.ItemMoved, newIdx, itemIdx))

        ' [A, B, C] with MoveDown(A) becomes [B, A, C] and returns B, the neighbour now at the old
        ' index.
        Return Me(itemIdx)

    End Function


    ''' <summary>
    ''' Swap to an index position - particularly useful for "grabben chairs" drag and drop UI
    ''' </summary>
    Public Overridable Function Swap(item As T, newIndex As Integer) As T

        If Me.Count < 2 Then Return Nothing

        Dim newIdx As Integer
        Dim itemIdx As Integer = Me.IndexOf(item)
        newIdx = newIndex

        ' Returns Nothing when the target is the item's own index, the item is absent, or the
        ' index lies outside 0 to Count - 1.
        If newIndex = itemIdx Then Return Nothing
        If itemIdx < 0 Or itemIdx >= Me.Count Then Return Nothing
        If newIdx < 0 Or newIdx >= Me.Count Then Return Nothing

        'Do the swap
        Me(itemIdx) = Me(newIdx)
        ' Exchanges the two positions without shifting those between: [A, B, C, D] with Swap(A, 2)
        ' becomes [C, B, A, D] and returns C.
        Me(newIdx) = item

        'Notify of the move
        OnListChanged(New ListChangedEventArgs(ListChangedType.ItemMoved, newIdx, itemIdx))

        Return Me(itemIdx)

    End Function


    Protected Overridable Sub MoveItem(oldIndex As Integer, newIndex As Integer)

        ' Unlike MoveUp, MoveDown and Swap, invalid input throws here instead of returning
        ' Nothing.
        If Me.Count = 0 Then Throw New InvalidOperationException("Cannot move items in this collection as the collection is empty.")
        If oldIndex < 0 Or oldIndex >= Me.Count Then Throw New ArgumentOutOfRangeException("oldIndex", "Parameter out of Index range for current collection.")
        If newIndex < 0 Or newIndex >= Me.Count Then Throw New ArgumentOutOfRangeException("newIndex", "Parameter out of Index range for current collection.")
        If oldIndex = newIndex Then Return

        Dim item As T
        item = Me.Item(oldIndex)
        Dim listChanged As Boolean = Me.RaiseListChangedEvents
        Me.RaiseListChangedEvents = False
        ' MyBase calls skip this class's RemoveItem and InsertItem overrides, so ItemRemoved and
        ' ItemInserted are not raised, and the suppressed flag hides the base delete and add
        ' notifications.
        MyBase.RemoveItem(oldIndex)
        ' Items in between shift by one: [A, B, C, D] with MoveItem(0, 2) becomes [B, C, A, D].
        MyBase.InsertItem(newIndex, item)
        Me.RaiseListChangedEvents = listChanged
        OnListChanged(New ListChangedEventArgs(ListChangedType.ItemMoved, newIndex, oldIndex))

    End Sub


    Public ReadOnly Property SortDirection As System.ComponentModel.ListSortDirection
        Get
            Return Me.SortDirectionCore
        End Get
    End Property

    Public ReadOnly Property SortProperty As System.ComponentModel.PropertyDescriptor
        Get
            Return Me.SortPropertyCore
        End Get
    End Property

    Protected Overrides Function FindCore(prop As PropertyDescriptor, key As Object) As Integer

        ' Serves the IBindingList Find with a linear scan using Object.Equals; returns the first
        ' matching index, or -1.
        For i As Integer = 0 To (Me.Count - 1)
            Dim element As T = Item(i)
            If Object.Equals(prop.GetValue(element), key) Then _
                Return i
        Next

        Return -1
    End Function

    'Called when an item is inserted into the BindingList.
    Protected Overrides Sub InsertItem(index As Integer, item As T)

        ' The base insert runs first, so ItemInserted handlers see the item already in the list.
        MyBase.InsertItem(index, item)

        If item IsNot Nothing Then

            OnItemInserted(item)

        End If

    End Sub


    Protected Overrides Sub RemoveItem(index As Integer)

        Dim removedItem As T = Nothing

        ' The item is read before removal, since it is gone afterwards; an invalid index is left
        ' for the base call to reject.
        If index >= 0 And index < Me.Count Then

            removedItem = Me(index)

        End If

        MyBase.RemoveItem(index)

        If removedItem IsNot Nothing Then

            OnItemRemoved(removedItem)

        End If


    End Sub


    Protected Overridable Sub OnItemInserted(item As T)

        If ItemInsertedEvent IsNot Nothing Then

            RaiseEvent ItemInserted(item)

        End If

    End Sub

    Protected Overridable Sub OnItemRemoved(item As T)

        If ItemRemovedEvent IsNot Nothing Then

            RaiseEvent ItemRemoved(item)

        End If

    End Sub

    Private Sub ResetItems(items As IEnumerable(Of T))

        Dim lce As Boolean = RaiseListChangedEvents
        RaiseListChangedEvents = False

        For i As Integer = 0 To (Me.Count - 1)

            ' The sequence must hold at least Count items; positions are overwritten in place
            ' while events are off, so no per-item notifications go out.
            Me(i) = items(i)

        Next

        RaiseListChangedEvents = lce
        OnSortComplete(EventArgs.Empty)
        ' Uses the restored setting, so inside ReSort, where it is off, the Reset is left to
        ' ReSort.
        If RaiseListChangedEvents Then OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))

    End Sub

End Class
