''' <summary>
''' Root read-only source for a project: its name, its start date, and the calendars, tasks and
''' resources it holds.
''' </summary>
Public Interface IMicrosoftProjectDataSource
    ReadOnly Property StartDate() As DateTime
    ReadOnly Property Name() As String
    ReadOnly Property Calendars() As IEnumerable(Of IMsProjectCalendarDatasource)
    ReadOnly Property Tasks() As IEnumerable(Of IMsProjectTaskDataSource)
    ReadOnly Property Resources() As IEnumerable(Of IMsProjectResourceDataSource)

End Interface
