' Builds and runs a parameterized UPDATE for an entity that must already be in the Modified state;
' any other state is rejected at construction. Callers register key columns through AddPrimaryKey
' and value columns through the base AddColumn methods. The base UpdateDatabase then calls
' PopulateSqlCommand, which copies the SQL text and parameters produced by
' GenerateUpdateSqlCommand into the command.
Imports System.Data.SqlClient
Imports System.Linq.Expressions

Public Class SaveModifiedSqlBuilder
	Inherits SqlBuilder

	Public Sub New(businessEntity As BusinessEntityBase)
		MyBase.New(businessEntity)
		If businessEntity.PersistenceState <> IPersistenceState.PersistenceStateEnum.Modified Then
			Throw New ArgumentException("The Business Entity must be in a Modified Persistence State.")
		End If
	End Sub

	Public Sub AddPrimaryKey(Of TPropertyType)([property] As Expression(Of Func(Of TPropertyType)), value As Object)
		AddPrimaryKey(BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of TPropertyType)([property]), value)
	End Sub

	Public Sub AddPrimaryKey(propertyDescriptor As BusinessEntityPropertyDescriptor, value As Object)
		' Goes through AddColumn, so registering an already added descriptor reuses that column,
		' overwrites its value and only adds the key flag.
		AddColumn(propertyDescriptor, value).IsPrimaryKeyColumn = True
	End Sub

	''' <summary>
	''' True when at least one persisted column's property has changed, which is exactly when
	''' UpdateDatabase goes on to build and execute a statement instead of returning 0.
	''' </summary>
	Public Function DoPendingChangesExist() As Boolean
		Return (IncludedColumns(Me.GetDefaultSaveIntent)).Any()
	End Function

	Protected Overrides Function GetDefaultSaveIntent() As SaveIntentEnum
		Return SqlBuilder.SaveIntentEnum.Update
	End Function

	Protected Overrides Sub PopulateSqlCommand(tableName As String, sqlCommand As SqlCommand)
		Dim sql = Me.GenerateUpdateSqlCommand(tableName)
		sqlCommand.CommandText = sql.Item1
		sqlCommand.Parameters.AddRange(sql.Item2.ToArray)
	End Sub

End Class
