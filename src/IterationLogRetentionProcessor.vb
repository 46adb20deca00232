Imports System.Data.SqlClient

''' <summary>Handles the maintenance of Iteration Log entries. It deletes expired entries from the database.</summary>
Public Class IterationLogRetentionProcessor
    Inherits CsServiceIterationProcessor


#Region "Constants"
    ''' <summary> The minimum Iteration Log Retention number of Days. </summary>
    Public Const RETENTRION_DAYS_MIN_INTEGER As Integer = 1
    ''' <summary> The maximum Iteration Log Retention number of Days. </summary>
    Public Const RETENTRION_DAYS_MAX_INTEGER As Integer = 9999
#End Region


#Region "Constructors"
    ''' <summary>Handles the maintenance of Iteration Log entries. It deletes expired entries from the database.</summary>
    Public Sub New()
        ' Default table list. The trace message for each name T also refers to a "TEvent"
        ' table.
        Tables = New List(Of String) From {"IterationLog"}
    End Sub
#End Region


#Region "Properties"

    ''' <summary>
    ''' The delegate that gets the Iteration Log Retention Number of Days. This is then used as the Configuration.
    ''' <para>NOTE: A value greater than <see cref="RETENTRION_DAYS_MAX_INTEGER" /> is limited to <see cref="RETENTRION_DAYS_MAX_INTEGER" />; a value of 0 or less skips deleting entries by age.</para>
    ''' </summary>
    Public Property GetIterationLogRetention As Func(Of Integer)


    ''' <inheritdoc cref="ConnectivitySqlConnection" />
    Public Property GatewayConnectivity As ConnectivitySqlConnection

    ''' <summary> The names of the Iteration Log Tables to maintain. </summary>
    Public Property Tables As List(Of String)

#End Region


#Region "Methods"

    ''' <inheritdoc />
    Protected Overrides Sub ThreadIterationExecutionStub()
        Dim _Caller As String = Me.GetType().Name & ".ThreadIterationExecutionStub"

        ' Must be set; this call is outside the Try, so a failure here is not logged by the
        ' catch below.
        Dim _Retention As Integer = GetIterationLogRetention.Invoke()
        If _Retention > RETENTRION_DAYS_MAX_INTEGER Then _Retention = RETENTRION_DAYS_MAX_INTEGER
        ' Counts back from the current time of day, for example 30 gives exactly 30 days
        ' before now. When the retention is 0 or less, this date is computed but not used.
        Dim _FromDate As Date = Date.Now.AddDays(-_Retention)

        Try
            Using _SqlConnection As SqlConnection = GatewayConnectivity.GetSqlConnection()
                _SqlConnection.Open()

                ' An exception on any table ends the loop, so the remaining tables are not
                ' processed in this iteration.
                For Each _Table As String In Tables
                    LogFile.EnterTrace(_Caller, String.Format("Deleting from the IterationLog Tables: ""{0}"" and ""{0}Event"".", _Table))

                    LogFile.EnterTrace(_Caller, "Deleting Iteration Log entries where there are more than 1,000,000 records.")
                    ' The record-count cap is applied to every table on every iteration,
                    ' before and regardless of the age-based deletion.
                    Dim _RecordsDeleted As Integer = IterationLog.DeleteTooManyRecords(1000000, _SqlConnection, _Table)
                    LogFile.EnterTrace(_Caller, $"Deleted {_RecordsDeleted:N0} records from the database.")

                    If _Retention > 0 Then
                        LogFile.EnterTrace(_Caller, $"Deleting Iteration Log entries older than {_Retention:N0} days ({_FromDate:d-MMM-yy} {_FromDate:T}).")
                        _RecordsDeleted = IterationLog.DeleteLogEntries(_FromDate, _SqlConnection, Nothing, _Table)
                        LogFile.EnterTrace(_Caller, $"Deleted {_RecordsDeleted:N0} records from the database.")
                    End If
                Next
            End Using

        Catch _Exception1 As Threading.ThreadAbortException
            ' Rethrown so that a thread abort is not logged as a deletion failure by the
            ' general catch.
            Throw

        Catch _Exception2 As Exception
            LogFile.EnterException(_Caller, _Exception2, "An exception occurred while deleting Iteration Log entries.")
        End Try
    End Sub

#End Region

End Class
