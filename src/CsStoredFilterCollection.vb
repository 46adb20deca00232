Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Linq.Expressions


Public Class CsStoredFilterCollection

    Inherits BusinessEntityCollection(Of CsStoredFilter)

#Region "Public Methods"

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As CsStoredFilter)
        item.StoredFilterCollection = Me
        MyBase.InsertItem(index, item)
    End Sub

' Fixes all the numbers to just be in order.
    Public Sub Resequence()
        Dim list = (From s In Me Order By s.Sequence).ToList()

        ' Renumbers from 1 in Sequence order, e.g. 5, 2, 9 become 2→1, 5→2, 9→3; LINQ ordering is
        ' stable, so equal values keep list order.
        list.ForEachWithIndex(Sub(s, i) s.Sequence = i + 1)
    End Sub

    ''' <summary>
    ''' Returns the neighbour swapped with, or Nothing when the list is not sorted by ascending
    ''' Sequence or no move happened.
    ''' </summary>
    Public Overrides Function MoveUp(storedFilterMovingUp As CsStoredFilter) As CsStoredFilter
        ' If not sorted by sequence, stop
        If Not IsSortedBySequenceAscending() Then Return Nothing

        ' Jankity fix...if the column is not yet saved in the server (sequence = int min), get it a valid number
        If storedFilterMovingUp.Sequence = Int32.MinValue Then storedFilterMovingUp.Sequence = GetNextSequenceNumber()

        ' Find what the base class thinks should be switched
        Dim theDecrement = MyBase.MoveUp(storedFilterMovingUp)

        ' Swap the sequences too
        If theDecrement IsNot Nothing Then
            ' The base call only moves the item, so the sequences are swapped to keep the numbers
            ' matching the new order.
            Dim newIncrement = storedFilterMovingUp.Sequence
            storedFilterMovingUp.Sequence = theDecrement.Sequence
            theDecrement.Sequence = newIncrement
        End If

        Return theDecrement
    End Function

Public Overrides Function MoveDown(storedFilterMovingDown As CsStoredFilter) As CsStoredFilter
    ' If not sorted by sequence, stop
    If Not IsSortedBySequenceAscending() Then Return Nothing

    ' Find what the base class thinks should be switched
    Dim theIncrement = MyBase.MoveDown(storedFilterMovingDown)

    ' Swap the sequences too
    If theIncrement IsNot Nothing Then

        ' Jankity fix...if the column is not yet saved in the server (sequence = int max), get it a valid number
        If theIncrement.Sequence = Int32.MaxValue Then theIncrement.Sequence = GetNextSequenceNumber()

        Dim newIncrement = storedFilterMovingDown.Sequence
        storedFilterMovingDown.Sequence = theIncrement.Sequence
        theIncrement.Sequence = newIncrement
    End If

    Return theIncrement
End Function

    Public Function IsSortedBySequenceAscending() As Boolean
        If Not Any() Then Return True

        Return MyBase.IsSortedCore _
            And MyBase.SortDirectionCore = ListSortDirection.Ascending _
            AndAlso String.Equals(MyBase.SortPropertyCore.Name, CsStoredFilter.SequenceDescriptor.Name) _
            AndAlso Me.Select(Function(s, i) i).All(Function(index) index = 0 OrElse Me(index).Sequence >= Me(index - 1).Sequence)
    End Function

    Public Function GetNextSequenceNumber() As Integer
        ' An empty list starts at 0, while Resequence numbers from 1. Filters still holding the
        ' unsaved marker Int32.MaxValue are left out, so adding one cannot overflow.
        Dim numberedFilters = Me.Where(Function(s) s.Sequence <> Int32.MaxValue)
        If Not numberedFilters.Any() Then Return 0
        Return numberedFilters.Max(Function(s) s.Sequence) + 1
    End Function

    Public Function IsLastInSequence(filterToCheck As CsStoredFilter) As Boolean
        Dim currentFilterSequence = filterToCheck.Sequence
        ' With no filters, the max is taken as 0, so any non-negative Sequence counts as last.
        Dim maxFilterSequence = If(Not Any(), 0, Me.Max(Function(s) s.Sequence))

        Return currentFilterSequence >= maxFilterSequence
    End Function

    Public Function IsFirstInSequence(filterToCheck As CsStoredFilter) As Boolean
        Dim currentFilterSequence = filterToCheck.Sequence
        Dim minFilterSequence = If(Not Any(), 0, Me.Min(Function(s) s.Sequence))

        Return currentFilterSequence <= minFilterSequence
    End Function

#End Region

End Class
