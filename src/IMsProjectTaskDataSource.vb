''' <summary>
''' Read-only task contract with a name, start and finish, completion percent and an active flag. It
''' links to predecessor tasks and assigned resources, and is also a sequenced item.
''' </summary>
Public Interface IMsProjectTaskDataSource
    Inherits IMsProjectChildDataSource
    Inherits ISequencedItem

    ReadOnly Property Name() As String
    ReadOnly Property [Start]() As DateTime
    ReadOnly Property Finish() As DateTime
    ReadOnly Property Predecessors() As IEnumerable(Of IMsProjectTaskDataSource)
    ReadOnly Property PercentComplete() As Integer
    ReadOnly Property AssignedResources() As IEnumerable(Of IMsProjectResourceDataSource)
    ReadOnly Property IsActive() As Boolean

End Interface
