Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Text

''' <summary>Represents a SaveCreatedSqlBuilder</summary>
Public Class SaveCreatedSqlBuilder : Inherits SqlBuilder

  Private m_SqlParameters As List(Of KeyValuePair(Of String, Object))

  ''' <summary>Default constructor that prevents the use of this class without and db domain and persistence state</summary>
  Protected Sub New()
    ' Only for derived classes. It passes no entity to the base and skips the Created-state
    ' check.
    MyBase.New(Nothing)
  End Sub

  ''' <summary>Default constructor that prevents the use of this class without a valid db domain and persistence state</summary>
  Public Sub New(businessEntity As BusinessEntityBase)
    MyBase.New(businessEntity)

    ' The base constructor has already run with the entity. Any entity not in the Created state
    ' is rejected here.
    If businessEntity.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
      Throw New ArgumentException("The Business Entity must be in a Created Persistence State.")
    End If
  End Sub

#Region " Public Properties "

  ''' <summary>Gets or Sets a Where Clause that will be used to determine if the records should be saved</summary>
  Public Property PreCondition As String

#End Region

  ''' <summary>Adds a parameter to the list parameters that get passed to the sql server assuming either they aren't part of the entity object or if there just isn't a corresponding BusinessEntityPropertyDescriptor for them</summary>
  Public Sub AddParameter(propDescriptor As BusinessEntityPropertyDescriptor, value As Object)
    If m_SqlParameters Is Nothing Then m_SqlParameters = New List(Of KeyValuePair(Of String, Object))
    ' Extra parameters are keyed by column name. They are added after the entity's own column
    ' parameters in PopulateSqlCommand.
    m_SqlParameters.Add(New KeyValuePair(Of String, Object)(propDescriptor.DatabaseColumnName, value))
  End Sub

  ''' <summary>Gets the Default save intent for Creating of tables</summary>
  ''' <returns>The enumation representing Create</returns>
  Protected Overrides Function GetDefaultSaveIntent() As SaveIntentEnum
    Return SaveIntentEnum.Create
  End Function

  ''' <summary>Populates the passes sqlCommand with the CommandText and Paramters for executing a Sql command</summary>
  Protected Overrides Sub PopulateSqlCommand(tableName As String, sqlCommand As SqlCommand)
    Dim sql = New StringBuilder(256)

    ' In T-SQL an IF governs the single statement that follows. PreCondition therefore gates the
    ' whole insert, or the whole update/insert block.
    If Not String.IsNullOrEmpty(Me.PreCondition) Then sql.Append("IF ").AppendLine(Me.PreCondition)

    ' The list is materialised once, so both loops and the Last comparisons see the same column
    ' objects in the same order.
    Dim includedColumns = Me.IncludedColumns(Me.GetDefaultSaveIntent()).ToList

    If m_ChangeInsertToUpdateIfPrimaryKeyExists Then
      Dim updateInfo = Me.GenerateUpdateSqlCommand(tableName)
      ' With no update SQL this reads IF NOT EXISTS, so the insert runs only when the key is
      ' absent. Otherwise it reads IF EXISTS (update) ELSE (insert).
      sql.Append("IF ").Append(If(updateInfo Is Nothing, "NOT ", Nothing)).Append("EXISTS(SELECT TOP 1 NULL FROM ").Append(tableName).Append(" WHERE ")
      ' For two key columns Id and Code this yields "Id = @PK0 AND Code = @PK1".
      sql.Append(String.Join(" AND ", Me.PrimaryKeyColumns.Select(Function(pkc, i) pkc.PropertyDescriptor.DatabaseColumnName & " = @PK" & i.ToString)))
      ' The parameter names PK0, PK1... come from the same Select index as the WHERE text, so
      ' each name matches its column.
      sqlCommand.Parameters.AddRange(Me.PrimaryKeyColumns.Select(Function(pkc, i) New SqlParameter("PK" & i.ToString, pkc.Value)).ToArray)
      sql.AppendLine(")")
      ' Item1 holds the update SQL, and ELSE makes the INSERT below the alternative branch.
      If updateInfo IsNot Nothing Then sql.Append(updateInfo.Item1).AppendLine.AppendLine(" ELSE ")
    End If

    sql.Append("INSERT INTO ").AppendLine(tableName).Append("(")

    For Each c In includedColumns
      sql.Append("[").Append(c.PropertyDescriptor.DatabaseColumnName).Append("]")
      ' This omits the separator after the final column.
      If c IsNot includedColumns.Last Then sql.Append(", ")
    Next

    sql.AppendLine(")").AppendLine("VALUES").Append("(")

    For Each c In includedColumns
      ' Placeholders follow the column loop's order, so each value lines up with its column.
      sql.Append("@").Append(c.PropertyDescriptor.DatabaseColumnName)
      If c IsNot includedColumns.Last Then sql.Append(", ")
    Next

    sql.Append(")")

    For Each c In includedColumns
      sqlCommand.Parameters.AddDescriptor(c.PropertyDescriptor).Value = c.Value
    Next

    ' The generated INSERT does not reference these parameters. They are only reachable from SQL
    ' such as PreCondition.
    If m_SqlParameters IsNot Nothing Then m_SqlParameters.ForEach(Sub(kvp As KeyValuePair(Of String, Object)) sqlCommand.Parameters.AddWithValue(kvp.Key, kvp.Value))

    sqlCommand.CommandText = sql.ToString
  End Sub

End Class
