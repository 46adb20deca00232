''' <summary>
''' Contract for objects exposing a DataKey value that is both readable and writable.
''' </summary>
Public Interface IDataKey
    Property DataKey As DataKey
End Interface
