''' <summary>
''' Read-only resource contract exposing a name and an untyped Object identifier.
''' </summary>
Public Interface IMsProjectResourceDataSource
    Inherits IMsProjectChildDataSource
    ReadOnly Property Name() As String
    ReadOnly Property Identifier() As Object

End Interface
