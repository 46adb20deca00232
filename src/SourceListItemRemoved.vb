''' <summary>
''' Stores the item which was removed in the generic event args on
''' removing an item from a data-bound list.
''' </summary>
''' <typeparam name="TType">Type of item removed from a data-bound list</typeparam>
Public Class SourceListItemRemoved(Of TType)
  Inherits EventArgs

  ''' <summary> Constructor generating the removed item </summary>
  ''' <param name="removedItem">The item that was removed.</param>
  Sub New(removedItem As TType)
    ' The removed item is stored as passed, Nothing included, and cannot be changed after
    ' construction.
    _RemovedItem = removedItem
  End Sub

  Private _RemovedItem As TType

  ''' <summary> The item that was removed from a data-bound list </summary>
  Public ReadOnly Property RemovedItem() As TType
    Get
      Return _RemovedItem
    End Get
  End Property

End Class
