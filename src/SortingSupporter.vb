''' <summary>
''' Base for types that describe a sort order as a sequence of items. Each item pairs a direction
''' with a property, and it converts into the multi-sort list's SortOrderItem using a property
''' descriptor that the subclass supplies.
''' </summary>
Public MustInherit Class SortingSupporter
    Public MustOverride ReadOnly Property SortOrderItems() As IEnumerable(Of SortItem)

    Public MustInherit Class SortItem
        Private m_SortDirection As ComponentModel.ListSortDirection

        Protected Sub New(ByVal sortDirection As ComponentModel.ListSortDirection)
            m_SortDirection = sortDirection
        End Sub

        Public ReadOnly Property SortDirection As ComponentModel.ListSortDirection
            Get
                Return m_SortDirection
            End Get
        End Property

        Public MustOverride ReadOnly Property PropertyName As String

        Public MustOverride Function GetPropertyDescriptor() As ComponentModel.PropertyDescriptor

        Public Function ToIMultiSortOrderItem() As IMultiSortableBindingList.SortOrderItem
            ' GetPropertyDescriptor is called anew on each conversion; nothing is cached.
            Return New IMultiSortableBindingList.SortOrderItem(GetPropertyDescriptor, SortDirection)
        End Function
    End Class
End Class
