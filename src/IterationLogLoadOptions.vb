' Holds the filter settings for listing iteration logs from a table named at construction, and
' turns them into a query builder plus a command with the chosen timeout. Every list is limited by
' the iteration start date range, and each enabled flag adds one more condition. The <Schema> and
' <PrimaryTableAlias> placeholders are left untouched in the SQL text built here.
Imports System.Data.SqlClient
Imports System.Text

Public Class IterationLogLoadOptions
    Inherits BusinessEntityLoadOptions


    ''' <summary>
    ''' Timeout in seconds, applied to the command created in GetSqlCommand.
    ''' </summary>
    Public Property CommandTimeout As Integer = 30
    Public Property LogDateRange As DateRangePickerState
    Public Property HideErrorFreeEntries As Boolean
    Public Property HideActionlessEntries As Boolean
    Public Property MostRecentEntry As Boolean

    Public ReadOnly Property IterationLogTableName As String
        Get
            Return m_IterationLogTableName
        End Get
    End Property
    Private m_IterationLogTableName As String

    Public Sub New(iterationLogTableName As String)
        m_IterationLogTableName = iterationLogTableName
    End Sub

    Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder
        Dim queryBuilder = MyBase.GetPopulatedQueryBuilder()
        ' The log table gets the alias "l", the log ID is the key column, and logs are filtered by
        ' iteration start within LogDateRange.
        queryBuilder.PrimaryTable = New LoadOptionsQueryBuilderTable() With {.TableName = IterationLogTableName, .TableAlias = "l"}
        queryBuilder.PrimaryKeyColumns.Add(IterationLog.IDDescriptor)
        queryBuilder.AddDateRangeFilter(IterationLog.IterationStartDescriptor, LogDateRange)

        If HideErrorFreeEntries Then queryBuilder.AddEqualityFilter(Of Boolean)(IterationLog.ErroneousIterationDescriptor, True)
        If HideActionlessEntries Then
            Dim sqlString As New StringBuilder(128)
            ' Keeps only logs with at least one event row. The event table name is derived exactly
            ' as IterationLogEvent derives it when saving, so both sides point at the same table.
            sqlString.AppendLine("EXISTS (SELECT NULL FROM <Schema>.<IterationLogEventTable> e WHERE <PrimaryTableAlias>.<ID> = e.<IterationLogID>)")
            sqlString.Replace("<IterationLogEventTable>", IterationLogEvent.GetIterationLogEventDatabaseTableName(IterationLogTableName))
            sqlString.Replace("<ID>", IterationLog.IDDescriptor.DatabaseColumnName)
            sqlString.Replace("<IterationLogID>", IterationLogEvent.IterationLogDescriptor.DatabaseColumnName)
            queryBuilder.FilterConditions.Add(sqlString.ToString())
        End If

        If MostRecentEntry Then
            Dim sqlString As New StringBuilder(128)
            ' Matches only the log with the highest ID in the whole table. If that log fails
            ' another active filter, the result is empty.
            sqlString.AppendLine("<PrimaryTableAlias>.<ID> = (SELECT MAX(ile.<ID>) FROM <Schema>.<IterationLogTable> ile)")
            sqlString.Replace("<ID>", IterationLog.IDDescriptor.DatabaseColumnName)
            sqlString.Replace("<IterationLogTable>", IterationLogTableName)
            queryBuilder.FilterConditions.Add(sqlString.ToString())
        End If

        Return queryBuilder
    End Function

    Protected Overrides Function GetSqlCommand() As SqlCommand
        Return New SqlCommand() With {.CommandTimeout = CommandTimeout}
    End Function

End Class
