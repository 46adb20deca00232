''' <summary>
''' Read-only calendar contract: a name plus its collection of exception entries.
''' </summary>
Public Interface IMsProjectCalendarDatasource
    Inherits IMsProjectChildDataSource
    ReadOnly Property Exceptions() As IEnumerable(Of IMsProjectExceptionDataSource)
    ReadOnly Property Name() As String
End Interface
