''' <summary> Event args to contain which item was inserted and in what order </summary>
Public Class SourceListItemInserted(Of TType)
  Inherits EventArgs

  ''' <summary> Constructor generating the added item </summary>
  ''' <param name="index">The sequence in which the item was inserted.</param>
  ''' <param name="insertedItem">The item that was inserted.</param>
  Sub New(index As Integer, insertedItem As TType)
    _InsertedItem = insertedItem
    ' The index is stored as given and is not checked against the list's bounds.
    _Index = index
  End Sub

  Private _InsertedItem As TType
  Private _Index As Integer

  ''' <summary>
  ''' Both values are fixed at construction.
  ''' </summary>
  Public ReadOnly Property InsertedItem() As TType
    Get
      Return Me._InsertedItem
    End Get
  End Property

  Public ReadOnly Property Index As Integer
    Get
      Return _Index
    End Get
  End Property

End Class
