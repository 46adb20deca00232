' Binding list contract that sorts by several properties at once. It adds a SortComplete event and
' calls to read, extend or reapply the ordering. SortOrderItem pairs one property descriptor with
' a direction and is the unit passed to AddMultiSort and ReSort.
Imports System.ComponentModel
Imports System.Collections.ObjectModel

Public Interface IMultiSortableBindingList
    Inherits IBindingList

    Event SortComplete As SortCompleteEventHandler

    Function GetSortOrdering() As ReadOnlyCollection(Of SortOrderItem)
    Function GetPropertyDescriptor(propertyName As String) As PropertyDescriptor
    Sub AddMultiSort(sortOrderItem As SortOrderItem)
    Sub ReSort(Optional raiseListChangedEvents As Boolean = True)
    Sub ReSort(sortOrdering As IEnumerable(Of SortOrderItem), Optional raiseListChangedEvents As Boolean = True)

    ''' <summary>
    ''' The property is fixed at construction, while the direction can be flipped later through
    ''' SortDirection.
    ''' </summary>
    Class SortOrderItem
        Public Sub New(prop As PropertyDescriptor, direction As ListSortDirection)
            m_SortProperty = prop
            m_SortDirection = direction
        End Sub

        Public ReadOnly Property SortProperty As PropertyDescriptor
            Get
                Return m_SortProperty
            End Get
        End Property
        Private m_SortProperty As PropertyDescriptor

        Public Property SortDirection As ListSortDirection
            Get
                Return m_SortDirection
            End Get
            Set(value As ListSortDirection)
                m_SortDirection = value
            End Set
        End Property
        Private m_SortDirection As ListSortDirection

    End Class

    ''' <summary>
    ''' Handler for SortComplete that takes a plain EventArgs, so no sort details travel with the
    ''' event.
    ''' </summary>
    Delegate Sub SortCompleteEventHandler(sender As Object, e As EventArgs)

End Interface
