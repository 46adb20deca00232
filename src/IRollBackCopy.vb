''' <summary>
''' Contract to check for pending changes and to revert them.
''' </summary>
Public Interface IRollBackCopy
    Function DoChangesExist() As Boolean
    Sub Revert()
End Interface
