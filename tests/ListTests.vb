Imports System.ComponentModel

''' <summary>A sequenced item of the tests' own.</summary>
Public Class [Step]
    Inherits BusinessEntityBase
    Implements ISequencedItem

    Public Property Title As String
    Public Property Sequence As Integer Implements ISequencedItem.Sequence
    Public Property KeepsSequence As Boolean

    ''' <summary>
    ''' Returns the opposite of KeepsSequence, so a step created with KeepsSequence True reports
    ''' that it must not be resequenced after insertion. Q8 adds such a step carrying Sequence 4.
    ''' </summary>
    Public Function ShouldResequenceAfterInsert() As Boolean Implements ISequencedItem.ShouldResequenceAfterInsert
        Return Not KeepsSequence
    End Function
End Class

Public Class ListTests

    ''' <summary>
    ''' A plain row with no change notification. ToString joins Name and Size with no separator, so
    ''' Name "a" and Size 2 give "a2", the form several assertions compare against.
    ''' </summary>
    Public Class Row
        Public Property Name As String
        Public Property Size As Integer
        Public Overrides Function ToString() As String
            Return Name & Size
        End Function
    End Class

    ''' <summary>
    ''' Builds fresh rows on each call, in the order b2, a2, c1. Rows b and a share Size 2, so
    ''' ordering by Size alone leaves their relative order to a second key.
    ''' </summary>
    Private Shared Function Rows() As Row()
        Return {New Row With {.Name = "b", .Size = 2}, New Row With {.Name = "a", .Size = 2}, New Row With {.Name = "c", .Size = 1}}
    End Function

    <Fact>
    Public Sub L1_BindingListSortsFindsMovesAndRaisesEvents()
        Dim inserted As New List(Of String), removed As New List(Of String)
        Dim list As New CsBindingList(Of Row)
        ' The handlers receive the row itself and record its name, so the lists capture the order
        ' in which the events fire.
        AddHandler list.ItemInserted, Sub(r) inserted.Add(r.Name)
        AddHandler list.ItemRemoved, Sub(r) removed.Add(r.Name)
        ' AddRange raises ItemInserted once per row in input order, hence b, a, c.
        list.AddRange(Rows())
        Assert.Equal({"b", "a", "c"}, inserted)
        ' Size descending puts b2 and a2, tied on 2, before c1. The second key, Name ascending,
        ' breaks the tie, giving a2, b2, c1.
        list.AddMultiSort("Size", ListSortDirection.Descending)
        list.AddMultiSort("Name", ListSortDirection.Ascending)
        Assert.Equal({"a2", "b2", "c1"}, list.Select(Function(r) r.ToString))
        Assert.Equal(2, list.GetSortOrdering().Count)
        ' Find matches by property name and value and returns the row, or Nothing when no row
        ' matches.
        Assert.Equal("c", list.Find("Size", 1).Name)
        Assert.Null(list.Find("Size", 9))
        ' c holds row "c", which is last after the sort. MoveUp swaps it with the row above and
        ' returns that displaced row, b, leaving a, c, b.
        Dim c = list.Last
        Assert.Equal("b", list.MoveUp(c).Name)
        Assert.Equal({"a", "c", "b"}, list.Select(Function(r) r.Name))
        ' The first row has nothing above it, so MoveUp returns Nothing.
        Assert.Null(list.MoveUp(list.First))
        ' MoveDown swaps the first row, a, with c below it, giving c, a, b.
        list.MoveDown(list.First)
        Assert.Equal({"c", "a", "b"}, list.Select(Function(r) r.Name))
        ' Swap exchanges the given row with the row at index 2: c moves from the front to the end
        ' and b comes to the front.
        list.Swap(list.First, 2)
        Assert.Equal("c", list.Last.Name)
        list.Remove(c)
        Assert.Equal({"c"}, removed)
        list.ApplySort("Name", ListSortDirection.Descending)
        Assert.True(list.IsSorted)
        Assert.Equal({"b", "a"}, list.Select(Function(r) r.Name))
        Dim sortsCompleted = 0
        ' The handler is attached only after the earlier sorts, so the count reflects the ReSort
        ' call alone.
        AddHandler list.SortComplete, Sub(s, e) sortsCompleted += 1
        list.ReSort()
        Assert.Equal(1, sortsCompleted)
        ' The inserted row has no Name, so the Find below must pass over a row whose Name is
        ' Nothing.
        list.Insert(0, New Row With {.Size = 3})
        Assert.Equal("a", list.Find("Name", "a").Name)
        ' The IBindingList Find takes a PropertyDescriptor and returns a position, which must
        ' equal IndexOf of the row that the generic Find returns.
        Assert.Equal(list.IndexOf(list.Find("Name", "a")), DirectCast(list, IBindingList).Find(TypeDescriptor.GetProperties(GetType(Row))("Name"), "a"))
    End Sub

    <Fact>
    Public Sub L2_ViewListFiltersItsSourceAndPassesChangesOn()
        Dim source As New List(Of Row)(Rows())
        ' The view wraps the source list and shows only rows that pass ItemFilterFunction, here
        ' Size 2, so c1 stays hidden.
        Dim view As New BindableViewList(Of Row, List(Of Row))(source) With {.ItemFilterFunction = Function(r) r.Size = 2}
        Assert.Equal({"b", "a"}, view.Select(Function(r) r.Name))
        Assert.True(view.IsFiltered)
        Dim hidden As New List(Of Row), insertedInSource As New List(Of Row), removedFromSource As New List(Of Row)
        AddHandler view.AddedItemNotDisplayed, Sub(s, e) hidden.Add(e.AddedItem)
        AddHandler view.SourceListItemInserted, Sub(s, e) insertedInSource.Add(e.InsertedItem)
        AddHandler view.SourceListItemRemoved, Sub(s, e) removedFromSource.Add(e.RemovedItem)
        Dim small As New Row With {.Name = "d", .Size = 1}
        ' Add writes through to the source even when the filter hides the item; the hidden item is
        ' reported through AddedItemNotDisplayed instead of appearing in the view.
        view.Add(small)
        Assert.Contains(small, source)
        Assert.DoesNotContain(small, view)
        Assert.Equal({small}, hidden)
        Dim large As New Row With {.Name = "e", .Size = 2}
        view.Add(large)
        Assert.Same(large, source.Last)
        Assert.Contains(large, view)
        ' Removing through the view removes from the source too: 3 rows plus 2 added minus 1
        ' leaves 4, and each change raised one source event.
        view.Remove(view.First)
        Assert.Equal(4, source.Count)
        Assert.Equal(2, insertedInSource.Count)
        Assert.Single(removedFromSource)
        view.ItemFilterFunction = Nothing
        Assert.Equal(source.Count, view.Count)
        ' Passing True makes the view read-only: RemoveAt throws ReadOnlyException and the source
        ' keeps its count.
        Dim readOnlyView As New BindableViewList(Of Row, List(Of Row))(source, True)
        Assert.Throws(Of ReadOnlyException)(Sub() readOnlyView.RemoveAt(0))
        Assert.Equal(source.Count, readOnlyView.Count)
    End Sub

    <Fact>
    Public Sub L3_SequenceViewMovesItemsInTheirSource()
        Dim steps As New PersistedSequencedList(Of [Step])
        steps.AddRange({New [Step] With {.Title = "one"}, New [Step] With {.Title = "two"}, New [Step] With {.Title = "three"}})
        ' The view reorders the underlying sequenced list rather than a copy, so positions and
        ' Sequence values change in steps itself.
        Dim view As New BindableViewPersistedSequenceList(Of [Step])(steps)
        Dim three = view.Single(Function(s) s.Title = "three")
        ' Moving three up swaps it with two. Sequence is its new 1-based position, 2.
        view.MoveUp(three)
        Assert.Equal({"one", "three", "two"}, steps.Select(Function(s) s.Title))
        Assert.Equal(2, three.Sequence)
        view.MoveDown(view.Single(Function(s) s.Title = "one"))
        Assert.Equal({"three", "one", "two"}, steps.Select(Function(s) s.Title))
        Assert.Equal({"three", "one", "two"}, view.Select(Function(s) s.Title))
    End Sub

    <Fact>
    Public Sub L5_SortingSupporterOrdersByItsItems()
        ' Keys apply in order: Size ascending puts c1 first, then Name descending orders the two
        ' Size 2 rows as b2 before a2.
        Dim sorter = SortingSupporter(Of Row).Create(("Size", ListSortDirection.Ascending), ("Name", ListSortDirection.Descending))
        Assert.Equal({"c1", "b2", "a2"}, Rows().OrderBy(sorter).Select(Function(r) r.ToString))
        ' A supporter built from a single PropertyDescriptor sorts ascending by that property, as
        ' the last assertion checks.
        Dim byName = SortingSupporter(Of Row).Create(TypeDescriptor.GetProperties(GetType(Row))("Name"))
        Assert.Equal({"a2", "b2", "c1"}, SortingSupporter(Of Row).ApplySort(Rows(), byName).Select(Function(r) r.ToString))
        Assert.Equal("Name", byName.SortOrderItems.Single().PropertyName)
        Assert.Equal(ListSortDirection.Ascending, byName.SortOrderItems.Single().ToIMultiSortOrderItem().SortDirection)
    End Sub

    <Fact>
    Public Sub Q8_PersistedListsTrackDeletesAndResequence()
        Dim steps As New PersistedSequencedList(Of [Step])
        Dim loaded As New [Step] With {.Title = "loaded"}
        ' The Begin and End load calls mark the step as loaded, so AddFromDataBase adds it without
        ' a pending insert. Only the two later Adds count, while all three get sequences 1, 2, 3.
        loaded.BeginLoadEntity()
        loaded.EndLoadEntity()
        steps.AddFromDataBase(loaded)
        steps.Add(New [Step] With {.Title = "new"})
        steps.Add(New [Step] With {.Title = "last"})
        Assert.Equal({1, 2, 3}, steps.Select(Function(s) s.Sequence))
        Assert.Equal(2, steps.PendingInsertCount)
        Assert.True(steps.ShouldSaveEntities)
        ' Removing the unsaved step at index 1 records no deletion. Removing the loaded step
        ' records one pending delete and resequences the remaining step to 1.
        steps.RemoveAt(1)
        Assert.False(steps.HasDeletedEntities())
        steps.Remove(loaded)
        Assert.Equal(1, steps.PendingDeleteCount())
        Assert.Equal(1, steps.Single().Sequence)
        ' Inside the suppressor the source reports resequencing as suppressed. After disposal the
        ' assertions expect sequences 1 and 2 for first and last.
        Using steps.GetResequenceSuppressor()
            steps.Insert(0, New [Step] With {.Title = "first"})
            Assert.True(steps.Source.IsResequenceSuppressed())
        End Using
        Assert.Equal({"first", "last"}, steps.Select(Function(s) s.Title))
        Assert.Equal({1, 2}, steps.Select(Function(s) s.Sequence))
        steps.EndSaveEntities()
        Assert.False(steps.HasDeletedEntities())
        Dim simple = PersistedList(Of [Step]).CreateSimple()
        simple.Add(New [Step])
        Assert.Equal(1, simple.Count)
        ' Through IList, Add returns the new item's index, which is 1 for the second item.
        Assert.Equal(1, CType(simple, IList).Add(New [Step]))

        Dim plain As New SequencedList(Of [Step]) From {New [Step], New [Step], New [Step]}
        Dim kept As New [Step] With {.Sequence = 4, .KeepsSequence = True}
        ' The test expects index 3 of the three-item list to give Nothing, and to give the
        ' KeepsSequence step once it has been added with Sequence 4.
        Assert.Null(plain(3))
        plain.Add(kept)
        Assert.Same(kept, plain(3))
    End Sub

End Class
