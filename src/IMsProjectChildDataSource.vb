''' <summary>
''' The common base of the data sources of a project's children (tasks, resources, calendars and
''' exceptions).
''' </summary>
Public Interface IMsProjectChildDataSource
End Interface
