''' <summary>
''' Shows a persisted sequenced list through a bindable view and keeps item moves in step between
''' the view and the source's underlying list. MoveUp and MoveDown require an unfiltered view in
''' which each item's Sequence equals its position plus one. They move the item in the view first
''' and then in SourceCollection.Source, and re-sort the view if the two moves return different
''' items. Refreshes and source inserts call AddEventHandlers, and source removals call
''' RemoveEventHandlers. The second class fixes the list type to PersistedSequencedList.
''' </summary>
Public Class BindableViewPersistedSequenceList(Of TItem As {BusinessEntityBase, ISequencedItem},
        TPersistedList As PersistedSequencedList(Of TItem))

    Inherits BindableViewList(Of TItem, TPersistedList)

    ''' <summary>
    ''' Creates a new instance based on the <paramref name="sourceCollection">base list.</paramref>
    ''' </summary>
    ''' <param name="sourceCollection"></param>
    Public Sub New(ByVal sourceCollection As TPersistedList)
        MyBase.New(sourceCollection)
    End Sub

    Public Overridable Function IsSortedBySequenceAscending() As Boolean
        ' Pairs each item with its one-based position. For example, Sequences 1, 2, 3 pass, but 1,
        ' 3, 4 fail because the second item is expected to be 2. An empty view passes.
        Return Me.Select(Function(x, i) (Item:=x, Sequence:=i + 1)).All(Function(x) x.Item.Sequence = x.Sequence)
    End Function

    Public Overrides Function MoveUp(ByVal item As TItem) As TItem

        If Not IsSortedBySequenceAscending() Then
            Throw New InvalidOperationException("Bindable List must be sorted by Sequence Ascending.")
        End If

        ' The sequence check alone cannot detect a filter, because a filtered view could still
        ' hold items numbered 1 to n while the source holds more.
        If IsFiltered Then
            Throw New InvalidOperationException("Bindable List must not be filtered.")
        End If

        Dim bindableListItem As TItem = MyBase.MoveUp(item)
        Dim sourceListItem As TItem = MyBase.SourceCollection.Source.MoveUp(item)

        ' A reference comparison of the returned items detects that the view and the source
        ' disagree after the move, and ReSort then reorders the view.
        If bindableListItem IsNot sourceListItem Then
            ReSort()
        End If

        Return sourceListItem

    End Function

    Public Overrides Function MoveDown(ByVal item As TItem) As TItem

        If Not IsSortedBySequenceAscending() Then
            Throw New InvalidOperationException("Bindable List must be sorted by Sequence Ascending.")
        End If

        If IsFiltered Then
            Throw New InvalidOperationException("Bindable List must not be filtered.")
        End If

        Dim bindableListItem As TItem = MyBase.MoveDown(item)
        Dim sourceListItem As TItem = MyBase.SourceCollection.Source.MoveDown(item)

        If bindableListItem IsNot sourceListItem Then
            ReSort()
        End If

        Return sourceListItem

    End Function

    Protected Overrides Sub OnSourceListItemInserted(ByVal index As Integer, ByVal insertedItem As TItem)
        MyBase.OnSourceListItemInserted(index, insertedItem)
        AddEventHandlers(insertedItem)
    End Sub

    Protected Overrides Sub OnSourceListItemRemoved(ByVal removedItem As TItem)
        MyBase.OnSourceListItemRemoved(removedItem)
        RemoveEventHandlers(removedItem)
    End Sub

    ''' <summary>
    ''' After the base rebuilds the view, handlers are attached to every source item, including
    ''' items the filter keeps out of the view.
    ''' </summary>
    Protected Overrides Function RefreshList_Internal() As Boolean
        If MyBase.RefreshList_Internal() Then
            For Each sp As TItem In MyBase.SourceCollection()
                AddEventHandlers(sp)
            Next
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Does nothing here. Subclasses can override this and RemoveEventHandlers to subscribe to item
    ''' events.
    ''' </summary>
    Protected Overridable Sub AddEventHandlers(ByVal forItem As TItem)

    End Sub

    Protected Overridable Sub RemoveEventHandlers(ByVal forItem As TItem)

    End Sub

End Class

Public Class BindableViewPersistedSequenceList(Of TItem As {BusinessEntityBase, ISequencedItem})
    Inherits BindableViewPersistedSequenceList(Of TItem, PersistedSequencedList(Of TItem))

    ''' <summary>
    ''' Creates a new instance based on the <paramref name="sourceCollection">base list.</paramref>
    ''' </summary>
    ''' <param name="sourceCollection"></param>
    Public Sub New(ByVal sourceCollection As PersistedSequencedList(Of TItem))
        MyBase.New(sourceCollection)
    End Sub

End Class
