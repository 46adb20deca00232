''' <summary> Event args to contain the added item id that wasn't shown. </summary>
Public Class AddedItemNotDisplayedEventArgs(Of TType)
  Inherits EventArgs

  ''' <summary> Constructor accepting the added item that is not displayed. </summary>
  ''' <param name="addedItem">The item that was added but is not displayed in the combobox.</param>
  Sub New(addedItem As TType)
    ' The item is set once here, and there is no setter, so every handler sees the same value.
    _AddedItem = addedItem
  End Sub

  Private _AddedItem As TType

  Public ReadOnly Property AddedItem() As TType
    Get
      Return _AddedItem
    End Get
  End Property

End Class
