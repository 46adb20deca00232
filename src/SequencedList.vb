' Keeps items in an order set by each item's own Sequence property rather than by where it sits in
' the backing List, which is unordered. Every read that needs order either sorts by Sequence or
' looks the item up by it. Index n maps to Sequence n + 1, so the IList members rely on sequences
' running contiguously from 1. Resequence restores that after inserts, removals and moves. A
' Sequence-keyed dictionary is built lazily and thrown away whenever sequences may change, and a
' suppressor can defer Resequence so that a batch of changes renumbers only once.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq
Public Class SequencedList(Of TSequencedItem As ISequencedItem)
    Implements IList(Of TSequencedItem)

    Private m_StoredItems As New List(Of TSequencedItem)
    Private m_IndexDictionary As Dictionary(Of Integer, TSequencedItem)  'Do not create until it is needed.
    Private m_ResequenceNeeded As Boolean
    ''' <summary>
    ''' The callbacks clear the pending flag and, if a Resequence was requested while suppressed,
    ''' run it once.
    ''' </summary>
    Private m_ResequenceSuppressor As New SuppressorGenerator(
        Sub() m_ResequenceNeeded = False,
        Sub() If m_ResequenceNeeded Then Me.Resequence())

    ''' <summary>
    ''' Get the ResequenceSuppressor so that the Resequence calls can be suppressed and only handled once.
    ''' </summary>
    Public ReadOnly Property ResequenceSuppressor As SuppressorGenerator
        Get
            Return Me.m_ResequenceSuppressor
        End Get
    End Property

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Me.GetEnumerator
    End Function

    Public Function GetEnumerator() As IEnumerator(Of TSequencedItem) Implements IEnumerable(Of TSequencedItem).GetEnumerator
        ' Sorts on each enumeration, so iteration follows Sequence even though new items are
        ' stored at the front.
        Return (From item In Me.m_StoredItems
                Order By item.Sequence Ascending).GetEnumerator
    End Function

    Public ReadOnly Property Count As Integer Implements ICollection(Of TSequencedItem).Count
        Get
            Return Me.m_StoredItems.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of TSequencedItem).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Function Remove(item As TSequencedItem) As Boolean Implements ICollection(Of TSequencedItem).Remove
        If Me.m_StoredItems.Remove(item) Then
            ' Closes the gap: removing B from A1, B2, C3 leaves A1, C3, which is renumbered to A1,
            ' C2.
            Me.Resequence()
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub Add(item As TSequencedItem) Implements ICollection(Of TSequencedItem).Add
        ' Inserting at Count gives the item Sequence Count + 1, which places it last.
        Me.Insert(Me.Count, item)
    End Sub

    Public Sub Clear() Implements ICollection(Of TSequencedItem).Clear
        Me.m_StoredItems.Clear()
        Me.Resequence()
    End Sub

    Public Sub CopyTo(array() As TSequencedItem, arrayIndex As Integer) Implements ICollection(Of TSequencedItem).CopyTo
        Me.m_StoredItems.OrderBy(Function(x) x.Sequence).ToList.CopyTo(array, arrayIndex)
    End Sub

    Public Function Contains(item As TSequencedItem) As Boolean Implements ICollection(Of TSequencedItem).Contains
        Return Me.m_StoredItems.Contains(item)
    End Function

    Default Public Property Item(index As Integer) As TSequencedItem Implements IList(Of TSequencedItem).Item
        Get
            ' Returns Nothing for an index with no matching Sequence instead of throwing, because
            ' the lookup uses TryGetValue.
            Return Me.GetItemBySequence(index + 1)
        End Get
        Set(ByVal value As TSequencedItem)
            Throw New NotSupportedException("Setting the index of a value should be done by moving the object up or down.")
        End Set
    End Property

    Public Sub Insert(index As Integer, item As TSequencedItem) Implements IList(Of TSequencedItem).Insert
        ' An item that does not ask for resequencing keeps its own Sequence, and no renumbering
        ' follows.
        If item.ShouldResequenceAfterInsert() Then item.Sequence = index + 1
        ' Storage position does not affect order, but putting the new item first makes it win a
        ' tie in the stable OrderBy of Resequence. With A1, B2, Insert(1, C) sets C to 2, and the
        ' result is A1, C2, B3.
        Me.m_StoredItems.Insert(0, item)
        Me.m_IndexDictionary = Nothing
        If item.ShouldResequenceAfterInsert() Then Me.Resequence()
    End Sub

    Public Sub RemoveAt(index As Integer) Implements IList(Of TSequencedItem).RemoveAt
        Me.Remove(Me.GetItemBySequence(index + 1))
    End Sub

    Public Function IndexOf(item As TSequencedItem) As Integer Implements IList(Of TSequencedItem).IndexOf
        If item Is Nothing OrElse Not Me.Contains(item) Then
            Return -1
        Else
            ' Derived from Sequence, so it matches the list position only while sequences run 1 to
            ' n.
            Return item.Sequence - 1
        End If
    End Function

    Public Function GetResequenceSuppressor() As Suppressor
        Return Me.ResequenceSuppressor.GetSuppressor()
    End Function

    Public Function MoveUp(item As TSequencedItem) As TSequencedItem
        Return MoveUp_Internal(item)
    End Function

    Public Function MoveDown(item As TSequencedItem) As TSequencedItem
        ' Moving down is done by moving the next item up. The returned item is that neighbour, or
        ' Nothing when the item is already last.
        Dim itemInPosition = Me.GetItemBySequence(item.Sequence + 1)
        If itemInPosition Is Nothing Then
            Return Nothing
        Else
            MoveUp_Internal(itemInPosition)
            Return itemInPosition
        End If
    End Function

    Public Function IsResequenceSuppressed() As Boolean
        Return Me.ResequenceSuppressor.IsSuppressed()
    End Function


    Public Sub Resequence()
        ' Cleared even while suppressed, because callers have just changed sequences and the
        ' cached lookup would be stale.
        Me.m_IndexDictionary = Nothing
        If Me.ResequenceSuppressor.IsSuppressed() Then
            Me.m_ResequenceNeeded = True
        Else
            Me.m_StoredItems.OrderBy(Function(x) x.Sequence).ToList.ForEachWithIndex(
                Sub(x, i) x.Sequence = i + 1)
        End If
    End Sub

    Private Function MoveUp_Internal(itemToMove As TSequencedItem) As TSequencedItem
        ' Swaps with the item one place above, and an item at Sequence 1 finds nothing, so Nothing
        ' is returned. For A1, B2, MoveUp(B) gives A2, B1 and returns A.
        Dim itemInPosition = GetItemBySequence(itemToMove.Sequence - 1)
        If itemInPosition Is Nothing Then
            Return Nothing
        Else
            itemInPosition.Sequence = itemInPosition.Sequence + 1
            itemToMove.Sequence = itemToMove.Sequence - 1
            ' Needed to discard the stale lookup even when the numbers are already contiguous.
            Me.Resequence()
            Return itemInPosition
        End If
    End Function

    Private Function GetItemBySequence(sequence As Integer) As TSequencedItem
        ' The lookup is keyed by Sequence and is rebuilt lazily after Insert or Resequence discards it.
        ' ToDictionary throws if two stored items share a Sequence.
        If Me.m_IndexDictionary Is Nothing Then Me.m_IndexDictionary = Me.m_StoredItems.ToDictionary(Function(x) x.Sequence)
        Dim result = CType(Nothing, TSequencedItem)
        Me.m_IndexDictionary.TryGetValue(sequence, result)
        Return result
    End Function

    Private Function GetNextSequence() As Integer
        ' One past the highest Sequence, or 1 when the list is empty: sequences 2 and 5 give 6.
        Return If(Me.m_StoredItems.IsNullOrEmpty,
                  0,
                  Me.m_StoredItems.Max(Function(x) x.Sequence)) + 1
    End Function

End Class
