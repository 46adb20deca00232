' Processor whose iteration reads trace and warning logging switches from a configuration table
' and applies them to the global LogFile flags. Each pass builds a SELECT from configurable table
' and column names, optionally filtered by the columns of a data key. It runs the query through
' the shared connection factory and logs an information entry for each flag that changes. If no
' row matches, the current flags are kept.
Option Explicit On
Option Infer Off

Imports System.Data
Imports System.Data.SqlClient
Imports System.Text

Public Class LogFileTraceWarningUpdaterProcessor : Inherits CsServiceIterationProcessor

#Region "Declarations"

#End Region

#Region "Constructors"

  Public Sub New()
    MyBase.New
  End Sub

#End Region

#Region "Properties"

  ''' <summary>
  ''' The table and column names are inserted into the SQL text as they stand. Only the data key
  ''' values become parameters.
  ''' </summary>
  Public Property LogFileConfigurationTableName As String = "ServiceConfiguration"

  ''' <summary>
  ''' When it is Nothing, no WHERE clause is added and every row of the table is read.
  ''' </summary>
  Public Property LogFileConfigurationDataKey As DataKey

  Public Property WriteTraceLogEntriesColumnName As String = "WriteTraceLogEntries"

  Public Property WriteWarningLogEntriesColumnName As String = "WriteWarningLogEntries"

#End Region

#Region "Methods"

  Protected Overrides Sub ThreadIterationExecutionStub()
    Dim moduleLocation As String
    Dim writeTraceLogEntries As Boolean
    Dim writeWarningLogEntries As Boolean
    Dim sqlStringBuilder As StringBuilder
    Dim sqlParameters As List(Of SqlParameter)

    moduleLocation = Me.GetType.Name & ".ThreadIterationExecutionStub"

    ' The current global values act as defaults, so an empty result leaves logging unchanged.
    writeTraceLogEntries = LogFile.WriteTraceEntries
    writeWarningLogEntries = LogFile.WriteWarningEntries

    'Compose the Sql Statement used to acquire the values.
    sqlParameters = New List(Of SqlParameter)
    sqlStringBuilder = New StringBuilder(64)
    ' AppendLine ends the SELECT line, so any WHERE clause starts on its own line.
    sqlStringBuilder.AppendLine("SELECT <WriteTraceEntries>, <WriteWarningEntries> FROM <ConfigurationTable>")
    sqlStringBuilder.Replace("<WriteTraceEntries>", WriteTraceLogEntriesColumnName)
    sqlStringBuilder.Replace("<WriteWarningEntries>", WriteWarningLogEntriesColumnName)
    sqlStringBuilder.Replace("<ConfigurationTable>", LogFileConfigurationTableName)
  If LogFileConfigurationDataKey IsNot Nothing Then
    Dim dataKeyList As List(Of DataKeyElement) = LogFileConfigurationDataKey.GetElements.ToList
    sqlStringBuilder.Append("WHERE ")
    For Each dataKeyElement As DataKeyElement In dataKeyList
      ' Names come from the running parameter count. Two key elements give @KeyValue0 and
      ' @KeyValue1, producing "WHERE ColA = @KeyValue0 AND ColB = @KeyValue1".
      Dim parameterName As String = "@KeyValue" & sqlParameters.Count.ToString
      sqlStringBuilder.Append(dataKeyElement.PropertyDescriptor.DatabaseColumnName)
      sqlStringBuilder.Append(" = ")
      sqlStringBuilder.Append(parameterName)
      ' A key value of Nothing is sent as DBNull.Value.
      sqlParameters.Add(New SqlParameter(parameterName, If(dataKeyElement.GetValue(), DBNull.Value)))

      ' Checks by reference against the final element, so AND goes between conditions and never
      ' after the last one.
      If dataKeyElement IsNot dataKeyList.Last Then
        sqlStringBuilder.Append(" AND ")
        End If
      Next dataKeyElement
      sqlStringBuilder.AppendLine()
    End If


    'Query the record to get the configured values.
    Using sqlConnection As SqlConnection = GetSqlConnectionFunction.Invoke
      sqlConnection.Open()
      Using sqlCommand As New SqlCommand With {.Connection = sqlConnection, .CommandText = sqlStringBuilder.ToString}
        sqlCommand.Parameters.AddRange(sqlParameters.ToArray)
        Using sqlDataReader As SqlDataReader = sqlCommand.ExecuteReader
          If sqlDataReader.HasRows Then
            Dim traceLogOrdinal As Integer = sqlDataReader.GetOrdinal(WriteTraceLogEntriesColumnName)
            Dim warningLogOridinal As Integer = sqlDataReader.GetOrdinal(WriteWarningLogEntriesColumnName)

            ' Every row is read and the last row's values win. GetBoolean throws if either column
            ' holds NULL.
            Do While sqlDataReader.Read
              writeTraceLogEntries = sqlDataReader.GetBoolean(traceLogOrdinal)
              writeWarningLogEntries = sqlDataReader.GetBoolean(warningLogOridinal)
            Loop
          End If
        End Using
      End Using
    End Using

    'Update Values as needed.
    If writeTraceLogEntries <> LogFile.WriteTraceEntries Then
      LogFile.WriteTraceEntries = writeTraceLogEntries
      LogFile.EnterInformation(moduleLocation, "Logging of Tracing entries is now turned " & If(LogFile.WriteTraceEntries, "ON", "OFF") & ".")
    End If

    If writeWarningLogEntries <> LogFile.WriteWarningEntries Then
      LogFile.WriteWarningEntries = writeWarningLogEntries
      LogFile.EnterInformation(moduleLocation, "Logging of Warning entries is now turned " & If(LogFile.WriteWarningEntries, "ON", "OFF") & ".")
    End If

  End Sub

#End Region

#Region "Events"

#End Region

#Region "Nested Structures/Classes"

#End Region
End Class
