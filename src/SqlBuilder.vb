' Collects per-property column values for one business entity and writes them to SQL Server
' through a command that a derived class fills in. Columns live in one list keyed by property
' descriptor, and each column caches whether its property is persisted. The derived class's save
' intent decides whether only changed properties take part (Update) or all persisted ones
' (Create). UpdateDatabase then nullifies and validates values, runs builder pre-save functions,
' executes the command, and runs builder and column post-save functions. It adds up the counts
' that all of these steps return.
Imports System.Data.SqlClient
Imports System.Linq.Expressions
Imports System.Text

Public MustInherit Class SqlBuilder

	''' <summary>
	''' One entry per property descriptor, in the order first added. That order sets the order of
	''' SET clauses and parameters.
	''' </summary>
	Private m_SqlSaveBuilderColumns As New List(Of SqlSaveBuilderColumn)

	''' <summary>
	''' Created lazily on the first Add call; a Nothing list means no functions and contributes 0.
	''' </summary>
	Private m_PreSaveFunctions As List(Of Func(Of SqlConnection, SqlTransaction, Integer))
	Private m_PostSaveFunctions As List(Of Func(Of SqlConnection, SqlTransaction, Integer))

	Protected m_ChangeInsertToUpdateIfPrimaryKeyExists As Boolean

#Region " Constructors "
	Public Sub New(businessEntity As BusinessEntityBase)
		Me.BusinessEntity = businessEntity
	End Sub
#End Region

#Region " Public Methods "

	Public Function AddColumn(Of TPropertyType)([property] As Expression(Of Func(Of TPropertyType)), value As Object) As SqlSaveBuilderColumn
		Return AddColumn(BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of TPropertyType)([property]), value)
	End Function

	Public Function AddUtcDateColumn(propertyDescriptor As BusinessEntityPropertyDescriptor, value As Date?) As SqlSaveBuilderColumn
		' A value is converted with ToUniversalTime before storing; Nothing becomes DBNull. For
		' example, a local time one hour ahead of UTC is stored one hour earlier.
		Return AddColumn(propertyDescriptor, If(value.HasValue, CObj(value.Value.ToUniversalTime), DBNull.Value))
	End Function

	Public Overridable Function AddColumn(propertyDescriptor As BusinessEntityPropertyDescriptor, value As Object) As SqlSaveBuilderColumn

		' Columns are matched by descriptor reference, not by name, so adding the same descriptor
		' twice updates one column: AddColumn(d, "a") then AddColumn(d, Nothing) leaves one column
		' whose Value is DBNull.
		Dim sqlSaveBuilderColumn = m_SqlSaveBuilderColumns.FirstOrDefault(Function(c) c.PropertyDescriptor Is propertyDescriptor)

		If sqlSaveBuilderColumn Is Nothing Then
			sqlSaveBuilderColumn = New SqlSaveBuilderColumn(propertyDescriptor, Me.BusinessEntity)
			m_SqlSaveBuilderColumns.Add(sqlSaveBuilderColumn)
		End If

		sqlSaveBuilderColumn.Value = value

		Return sqlSaveBuilderColumn

	End Function

	Public Overridable Function AddColumn(Of TValue)(propertyDescriptor As BusinessEntityPropertyDescriptor, getValueFunction As Func(Of TValue)) As SqlSaveBuilderColumn

		' OK, I know: This has to look weird. However, if the heavy-duty processing is done conditionally based on the IncludeColumnInSave property then you will get an exception in all its glory if the column is not in the Entity Builder List.

		Dim sqlSaveBuilderColumn = AddColumn(propertyDescriptor, Nothing)

		' Value was just reset to DBNull by the call above, so a non-persisted column ends up
		' DBNull and the getter is never invoked.
		If sqlSaveBuilderColumn.IncludeColumnInSave Then
			sqlSaveBuilderColumn.Value = getValueFunction.Invoke()
		End If

		Return sqlSaveBuilderColumn

	End Function

	Public Sub AddPreSaveFunction(preSaveFunction As Func(Of SqlConnection, SqlTransaction, Integer))

		If m_PreSaveFunctions Is Nothing Then
			m_PreSaveFunctions = New List(Of Func(Of SqlConnection, SqlTransaction, Integer))
		End If

		m_PreSaveFunctions.Add(preSaveFunction)

	End Sub

	Public Sub AddPostSaveFunction(postSaveFunction As Func(Of SqlConnection, SqlTransaction, Integer))

		If m_PostSaveFunctions Is Nothing Then
			m_PostSaveFunctions = New List(Of Func(Of SqlConnection, SqlTransaction, Integer))
		End If

		m_PostSaveFunctions.Add(postSaveFunction)

	End Sub

	''' <summary>
	''' Only sets the protected flag; derived classes can read it.
	''' </summary>
	Public Sub ChangeInsertToUpdateIfPrimaryKeyExists()
		m_ChangeInsertToUpdateIfPrimaryKeyExists = True
	End Sub

	Public Function UpdateDatabase(sqlTrans As SqlTransaction, tableName As String) As Integer
		' Runs on the transaction's own connection.
		Return UpdateDatabase(tableName, sqlTrans.Connection, sqlTrans)
	End Function

	Public Function UpdateDatabase(tableName As String, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer

		' Materialized once, so the same columns drive the early exit and the per-column post-save
		' functions even if properties change later.
		Dim includedColumns = Me.IncludedColumns(Me.GetDefaultSaveIntent).ToList

		If Not includedColumns.Any Then
			' Returns before pre-save functions, validation or any command, so nothing runs when
			' nothing is pending.
			Return 0
		End If

		' Runs before any database work, so a Validate exception leaves this call without side
		' effects on the database.
		Me.NullifyAndValidateColumns()

		Dim re As Integer = Me.InvokePreSaveFunctions(sqlConn, sqlTrans)

		Using sqlCommand As New SqlCommand
			sqlCommand.Connection = sqlConn
			sqlCommand.Transaction = sqlTrans
			sqlCommand.CommandTimeout = Me.CommandTimeout

			PopulateSqlCommand(tableName, sqlCommand)

			' The result sums pre-save counts, this statement's affected rows, builder post-save
			' counts and included columns' post-save counts.
			re += sqlCommand.ExecuteNonQuery
		End Using

		re += Me.InvokePostSaveFunctions(sqlConn, sqlTrans)
		re += includedColumns.Sum(Function(c) c.InvokePostSaveFunctions(sqlConn, sqlTrans))

		' Do not change the DB - logic will throw exception if an entity is already in the DB Context.
		If (Me.BusinessEntity IsNot Nothing) AndAlso (Me.BusinessEntity.PersistenceState = IPersistenceState.PersistenceStateEnum.Created) AndAlso (Me.IsDataContextEntity) Then
			DataContext.RegisterEntity(Me.BusinessEntity)
		End If

		Return re

	End Function

	Protected Function GenerateUpdateSqlCommand(tableName As String) As Tuple(Of String, IEnumerable(Of SqlParameter))

		' Key columns always go into WHERE when persisted, whether or not their property changed.
		Dim primaryKeyColumns = Me.PrimaryKeyColumns.Where(Function(pkc) pkc.IncludeColumnInSave).ToList

		If Not primaryKeyColumns.Any Then
			' Raised before the changed-column check, so a missing key fails even when there is
			' nothing to update.
			Throw New Exception("No Primary Key has been specified or marked as used in the class " & Me.BusinessEntity.GetType.Name & ", so there is no way to identify this entity.")
		End If

		Dim includedColumns = Me.IncludedColumns(SqlBuilder.SaveIntentEnum.Update).ToList

		If Not includedColumns.Any Then
			' Callers must handle Nothing here; UpdateDatabase avoids it by returning early on the
			' same condition.
			Return Nothing
		End If

		Dim sqlParameters As New List(Of SqlParameter)
		Dim sql = New StringBuilder(128)
		sql.Append("UPDATE ").AppendLine(tableName)
		sql.Append("SET ")

		' For changed columns Name and Age with key Id on table T, this yields "UPDATE T / SET
		' [Name] = @Name, [Age] = @Age / WHERE [Id] = @PK0".
		For Each column In includedColumns
			sql.AppendFormat("[{0}] = @{0}", column.PropertyDescriptor.DatabaseColumnName)
			' The comparison is by reference; each descriptor appears once in the list, so only
			' the final column skips the comma.
			If column IsNot includedColumns.Last Then
				sql.Append(", ")
			End If
			sqlParameters.Add(CreateNewSqlParameter(column.PropertyDescriptor, column.Value, Nothing))
		Next

		sql.AppendLine.Append("WHERE ")
		primaryKeyColumns.ForEachWithIndex(Sub(pk, i)
											   ' Key parameters are named PK0, PK1 and so on, so
											   ' they never clash with a SET parameter for the same
											   ' column when the key itself changed.
											   Dim name = "PK" & i.ToString
											   sql.AppendFormat("[{0}] = @{1}", pk.PropertyDescriptor.DatabaseColumnName, name)
											   If pk IsNot primaryKeyColumns.Last Then
												   sql.Append(" AND ")
											   End If
											   sqlParameters.Add(CreateNewSqlParameter(pk.PropertyDescriptor, pk.Value, name))
										   End Sub)

		Return Tuple.Create(sql.ToString, sqlParameters.AsEnumerable)

	End Function

	''' <summary>
	''' Update limits the columns to changed properties; Create takes every persisted column.
	''' </summary>
	Protected Enum SaveIntentEnum
		Update = 0
		Create
	End Enum

	Protected MustOverride Function GetDefaultSaveIntent() As SaveIntentEnum

	Protected MustOverride Sub PopulateSqlCommand(tableName As String, sqlCommand As SqlCommand)

	Protected ReadOnly Property PrimaryKeyColumns() As IEnumerable(Of SqlSaveBuilderColumn)
		Get
			' Deferred query: it reflects columns added or flagged after this property was read.
			Return m_SqlSaveBuilderColumns.Where(Function(c) c.IsPrimaryKeyColumn)
		End Get
	End Property


	Protected Function IncludedColumns(saveIntent As SaveIntentEnum) As IEnumerable(Of SqlSaveBuilderColumn)

		Dim re As IEnumerable(Of SqlSaveBuilderColumn)

		' Columns whose property is not persisted are dropped for both intents.
		re = m_SqlSaveBuilderColumns.Where(Function(c) c.IncludeColumnInSave)

		If saveIntent = SaveIntentEnum.Update Then
			' Deferred, so HasPropertyChanged is evaluated each time the result is enumerated.
			re = re.Where(Function(c) Me.BusinessEntity.HasPropertyChanged(c.PropertyDescriptor))
		End If

		Return re

	End Function

#End Region

#Region " Private Methods "

	Private Sub NullifyAndValidateColumns()
		' Covers the same columns UpdateDatabase saves; columns excluded from the save are neither
		' nullified nor validated.
		For Each column In Me.IncludedColumns(Me.GetDefaultSaveIntent)
			column.Nullify()
			column.Validate()
		Next
	End Sub

	Private Function InvokePreSaveFunctions(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
		If m_PreSaveFunctions Is Nothing Then
			Return 0
		End If
		Return m_PreSaveFunctions.Sum(Function(f) f.Invoke(sqlConn, sqlTrans))
	End Function

	Private Function InvokePostSaveFunctions(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
		If m_PostSaveFunctions Is Nothing Then
			Return 0
		End If
		Return m_PostSaveFunctions.Sum(Function(f) f.Invoke(sqlConn, sqlTrans))
	End Function

#End Region

#Region " Properties "
	Protected ReadOnly BusinessEntity As BusinessEntityBase
	''' <summary>
	''' Applied to the command in UpdateDatabase; defaults to 30.
	''' </summary>
	Public Property CommandTimeout As Integer = 30
	Public Property IsDataContextEntity As Boolean
#End Region

#Region " Nested Classes "
	''' <summary>
	''' Holds one property's pending value together with the per-type rules that decide when that
	''' value is written as NULL.
	''' </summary>
	Public Class SqlSaveBuilderColumn

		Private m_PropertyDescriptor As BusinessEntityPropertyDescriptor
		Private m_Value As Object
		Private m_PostSaveFunctions As List(Of Func(Of SqlConnection, SqlTransaction, Integer))
		Private m_IncludeColumnInSave As Boolean

		Public Sub New(propertyDescriptor As BusinessEntityPropertyDescriptor, businessEntity As BusinessEntityBase)
			Me.m_PropertyDescriptor = propertyDescriptor
			' Cache this because the calculation is expensive.
			Me.m_IncludeColumnInSave = businessEntity Is Nothing OrElse businessEntity.IsPropertyPersisted(propertyDescriptor)
		End Sub

		Public ReadOnly Property PropertyDescriptor As BusinessEntityPropertyDescriptor
			<System.Diagnostics.DebuggerStepThrough()>
			Get
				Return Me.m_PropertyDescriptor
			End Get
		End Property

		Public Property Value As Object
			<System.Diagnostics.DebuggerStepThrough()>
			Get
				Return Me.m_Value
			End Get
			Friend Set(value As Object)
				' Nothing is stored as DBNull, so Value is never Nothing and Validate only needs
				' to test for DBNull.
				Me.m_Value = If(value, DBNull.Value)
			End Set
		End Property

		Public ReadOnly Property IncludeColumnInSave As Boolean
			Get
				Return Me.m_IncludeColumnInSave
			End Get
		End Property

		Public Property IsPrimaryKeyColumn As Boolean
		Public Property SaveDateTimeMinValueAsNull As Boolean
		Public Property SaveDecimalMinValueAsNull As Boolean
		Public Property SaveGuidEmptyAsNull As Boolean
		Public Property SaveIntegerMinValueAsNull As Boolean
		Public Property SaveSingleMinValueAsNull As Boolean
		''' <summary>
		''' On by default, unlike the other NULL conversion flags.
		''' </summary>
		Public Property SaveStringEmptyOrWhiteSpaceAsNull As Boolean = True
		Public Property SaveDateAsUTCTime As Boolean

		Public Sub AddPostSaveFunction(postSaveFunction As Func(Of SqlConnection, SqlTransaction, Integer))

			If Me.m_PostSaveFunctions Is Nothing Then
				Me.m_PostSaveFunctions = New List(Of Func(Of SqlConnection, SqlTransaction, Integer))
			End If

			Me.m_PostSaveFunctions.Add(postSaveFunction)

		End Sub

		Public Function InvokePostSaveFunctions(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
			If m_PostSaveFunctions Is Nothing Then
				Return 0
			End If
			' Called by UpdateDatabase only for included columns, after the main statement.
			Return m_PostSaveFunctions.Sum(Function(f) f(sqlConn, sqlTrans))
		End Function

		Public Sub Nullify()
			' It's a nullable field, not empty and EITHER the SaveStringEmptyOrWhiteSpaceAsNull or SaveDateTimeMinValueAsNull properties are true 
			' and the field value is that empty or minimum value (then it's set to DBNull.Value).
			If Me.PropertyDescriptor.IsNullable AndAlso (Not DBNull.Value.Equals(Me.Value)) Then
				If (TypeOf Me.Value Is String) And Me.SaveStringEmptyOrWhiteSpaceAsNull Then
					If String.IsNullOrWhiteSpace(CStr(Me.Value)) Then
						Me.Value = DBNull.Value
					End If
				ElseIf (TypeOf Me.Value Is DateTime) And Me.SaveDateTimeMinValueAsNull Then
					If CDate(Me.Value) = DateTime.MinValue Then
						Me.Value = DBNull.Value
					End If
				ElseIf (TypeOf Me.Value Is Integer) And Me.SaveIntegerMinValueAsNull Then
					If CInt(Me.Value) = Integer.MinValue Then
						Me.Value = DBNull.Value
					End If
				ElseIf (TypeOf Me.Value Is Guid) And Me.SaveGuidEmptyAsNull Then
					If CType(Me.Value, Guid) = Guid.Empty Then
						Me.Value = DBNull.Value
					End If
				ElseIf (TypeOf Me.Value Is Decimal) And Me.SaveDecimalMinValueAsNull Then
					If CDec(Me.Value) = Decimal.MinValue Then
						Me.Value = DBNull.Value
					End If
				ElseIf (TypeOf Me.Value Is Single) And Me.SaveSingleMinValueAsNull Then
					If CSng(Me.Value) = Single.MinValue Then
						Me.Value = DBNull.Value
					End If
				End If
			End If
		End Sub

		Public Sub Validate()
			' Runs after Nullify, so a blank string on a non-nullable column stays as is, while
			' Nothing (stored as DBNull) throws.
			If (Not Me.PropertyDescriptor.IsNullable) AndAlso (DBNull.Value.Equals(Me.Value)) Then
				Throw New InvalidOperationException("The '" & Me.PropertyDescriptor.Name & "' property value is DBNull when its PropertyDescriptor.IsNullable = False.")
			End If
		End Sub

	End Class
#End Region

End Class
