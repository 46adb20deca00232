Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Text
Partial Public MustInherit Class CsSqlScript
  Inherits CsSqlScriptBase
  '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------7
  ' PROPERTIES
  '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------7
  Protected Shared Property CurrentlyRunningSqlScript As CsSqlScript
    Get
      Return s_CurrentlyRunningSqlScript
    End Get
    Set(value As CsSqlScript)
      s_CurrentlyRunningSqlScript = value
    End Set
  End Property

  ''' <summary>
  ''' Valid only between PreExecuteScriptWork and PostExecuteScriptWork. Outside that window
  ''' CurrentlyRunningSqlScript is Nothing and this throws NullReferenceException.
  ''' </summary>
  Protected Shared ReadOnly Property s_SqlTransaction As SqlTransaction
    Get
      Return CurrentlyRunningSqlScript.DatabaseSqlTransaction
    End Get
  End Property

  ''' <summary>
  ''' Setting the value walks the counter one step at a time through the base increment and
  ''' decrement methods, so each step takes the same path as a single change. From 3 to 5 calls
  ''' IncrementActualChanges twice; setting the current value does nothing.
  ''' </summary>
  Public Property m_ActualChanges As Integer
    Get
      Return ActualChanges
    End Get
    Set(value As Integer)
      If value > ActualChanges Then
        While value > ActualChanges
          IncrementActualChanges()
        End While
      ElseIf value < ActualChanges Then
        While value < ActualChanges
          DecrementActualChanges()
        End While
      End If
    End Set
  End Property

  ''' <summary>
  ''' Same stepping as m_ActualChanges, applied to possible changes.
  ''' </summary>
  Public Property m_PossibleChanges As Integer
    Get
      Return PossibleChanges
    End Get
    Set(value As Integer)
      If value > PossibleChanges Then
        While value > PossibleChanges
          IncrementPossibleChanges()
        End While
      ElseIf value < PossibleChanges Then
        While value < PossibleChanges
          DecrementPossibleChanges()
        End While
      End If
    End Set
  End Property

  '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------7
  ' FIELDS
  '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------7
  Private Shared s_CurrentlyRunningSqlScript As CsSqlScript

  '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------7
  ' HELPER METHODS
  '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------7
  ''' <summary>
  ''' Checks whether a Record or Value exists (dependant on the condition parameter).
  ''' </summary>
  ''' <param name="condition">The SQL that will return records, if they exist.</param>
  ''' <returns>True if records are returned.</returns>
  Protected Shared Function Exists(condition As String) As Boolean
    ' The command is bound to the script's transaction. ADO.NET refuses to run a command on a
    ' connection with a pending local transaction unless Transaction is set, and running inside it
    ' lets the check see changes made earlier in the same script.
    Using existsCommand As New SqlCommand(condition,
                                          CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction.Connection,
                                          CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction)

      Using dr As SqlDataReader = existsCommand.ExecuteReader()
        ' Only the presence of a row matters and the selected value is ignored, hence the SELECT
        ' NULL conditions used by callers.
        Return dr.HasRows
      End Using
    End Using
  End Function


  ''' <summary>
  ''' Determines if the specified table exists.
  ''' </summary>
  ''' <param name="tableName">
  ''' Table Name including the dbo prefix. Otherwise, this returns false. Example "dbo.TableName".
  ''' </param>
  ''' <returns>True if the table exists.</returns>
  Protected Shared Function TableExists(tableName As String) As Boolean
    If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName", "tableName not specified")
    ' OBJECT_ID with type N'U' matches user tables only. The IF returns a row only when the table
    ' is found, so a missing table gives False. Null, empty or whitespace names throw before any
    ' SQL is built.
    Return Exists("IF OBJECT_ID(N'" & tableName & "', N'U') IS NOT NULL SELECT NULL")
  End Function


  ''' <summary>
  ''' Determines if the specified column exists.
  ''' </summary>
  ''' <param name="columnName">Column Name.</param>
  ''' <param name="tableName">Table Name including the dbo prefix. Example "dbo.TableName".</param>
  ''' <returns>True if the column exists in the table..</returns>
  Protected Shared Function ColumnExists(columnName As String, tableName As String) As Boolean
    If String.IsNullOrWhiteSpace(columnName) Then Throw New ArgumentNullException("columnName", "columnName not specified")
    If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName", "tableName not specified")
    ' When the table is missing, OBJECT_ID yields NULL, no sys.columns row matches, and the result
    ' is False rather than an error.
    Return Exists("SELECT NULL FROM sys.columns WHERE name = N'" & columnName & "' AND object_id = OBJECT_ID(N'" & tableName & "', N'U')")
  End Function


  ''' <summary>
  ''' Returns the first value of a SELECT query.
  ''' </summary>
  ''' <param name="selectField">The field to return.</param>
  ''' <param name="fromTableWhereCondition">
  ''' The Table to query from and the Conditions to check against. Not including 'WHERE'.
  ''' e.g. 'tblTable WHERE FieldX = 'Value''.
  ''' </param>
  ''' <returns>The First Record's value.</returns>
  Protected Shared Function [Select](Of T)(selectField As String, fromTableWhereCondition As String) As T
    ' The second argument follows the field list after a single space, so it must begin with FROM.
    ' For example, ("name", "FROM Users WHERE Id = 1") runs "SELECT name FROM Users WHERE Id = 1".
    Using selectCommand As New SqlCommand(String.Format("SELECT {0} {1}", selectField, fromTableWhereCondition))
      selectCommand.Connection = CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction.Connection
      selectCommand.Transaction = CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction
      Dim value = selectCommand.ExecuteScalar
      ' SQL NULL or no row gives Nothing, the default of T. DirectCast needs the exact runtime type,
      ' so T must match the column's .NET type, e.g. Integer for an int column, not Long.
      If value IsNot Nothing AndAlso value IsNot DBNull.Value Then
        Return DirectCast(value, T)
      Else
        Return Nothing
      End If
    End Using
  End Function

  ''' <summary>
  ''' Returns the number of records in a table.
  ''' </summary>
  ''' <param name="tableName">The table to query from.</param>
  ''' <param name="whereCondition">The conditions to check against. Not including 'WHERE'. e.g. 'Ngn_Width = 10'.</param>
  ''' <returns>The number of records that meet the conditions.</returns>
  Protected Shared Function SelectCount(tableName As String, Optional whereCondition As String = "") As Integer
    ' whereCondition is appended as given, so a filter must include its WHERE keyword; the default
    ' empty string counts every row. tableName may be a join expression, as RenameColumn passes.
    Using selectCountCommand As New SqlCommand(String.Format("SELECT Count(*) FROM {0} {1}", tableName, whereCondition))
      selectCountCommand.Connection = CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction.Connection
      selectCountCommand.Transaction = CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction
      ' COUNT(*) returns int, so the exact-type DirectCast to Integer holds.
      Return DirectCast(selectCountCommand.ExecuteScalar(), Integer)
    End Using
  End Function


  '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------7
  ' SQL OPERATION METHODS
  '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------7
  ''' <summary>
  ''' Generates the SQL to add/alter/drop a column on the table. Designed to be used in conjunction with the Column method.
  ''' </summary>
  ''' <example>Example: ALTER TABLE [TableName] ADD <CsSqlScript.Column( ... )></example>
  ''' <param name="tableName">Table Name including the dbo prefix. Example "dbo.TableName".</param>
  ''' <returns>An SQLAlterTableOperation object which can be used to Add, Alter or Drop a column.</returns>
  Protected Shared Function AlterTable(tableName As String) As SQLAlterTableOperation
    ' No SQL runs here. Each method on the returned object runs one statement when called.
    Return New SQLAlterTableOperation() With {.Table = tableName}
  End Function


  ''' <summary>
  ''' Generates the SQL to create a non-clustered index.
  ''' </summary>
  ''' <example>Example: CREATE NONCLUSTERED INDEX ON dbo.[TableName] (dbo.[Column1 ASC], dbo.[Column2 ASC]) ON [PRIMARY]</example>
  ''' <param name="indexName">The name of the nonclustered index.</param>
  ''' <returns>An SQLCreateIndexOperation object which can be used to create a Nonclustered Index.</returns>
  Protected Shared Function CreateNonClusteredIndex(indexName As String) As SQLCreateIndexOperation
    Return New SQLCreateIndexOperation(isClusteredIndex:=False) With {.Name = indexName}
  End Function

  ''' <summary>
  ''' Generates the SQL to create a clustered index.
  ''' </summary>
  ''' <example>Example: CREATE CLUSTERED INDEX ON dbo.[TableName] (dbo.[Column1 ASC], dbo.[Column2 ASC]) ON [PRIMARY]</example>
  ''' <param name="indexName">The name of the nonclustered index.</param>
  ''' <returns>An SQLCreateIndexOperation object which can be used to create a Clustered Index.</returns>
  Protected Shared Function CreateClusteredIndex(indexName As String) As SQLCreateIndexOperation
    Return New SQLCreateIndexOperation(isClusteredIndex:=True) With {.Name = indexName}
  End Function

  ''' <summary>
  ''' Generates the SQL to drop an index.
  ''' </summary>
  ''' <example>Example: DROP INDEX dbo.[TableName].[IX_IndexName].</example>
  ''' <param name="tableName">Table Name including the dbo prefix. Example "dbo.TableName".</param>
  ''' <param name="indexName">Index Name including the IX or PK prefix. Example "IX_IndexName".</param>
  Protected Shared Sub DropIndex(tableName As String, indexName As String)
    Dim customOperation As New SQLCustomOperation() With {.Table = tableName}
    ' Table yields "[dbo].[name]", so tableName is a bare name; indexName is used as given. For
    ' example, ("Users", "IX_Email") runs "DROP INDEX [dbo].[Users].IX_Email".
    customOperation.ExecuteCommand("DROP INDEX " & customOperation.Table & "." & indexName)
  End Sub

  ''' <summary>
  ''' Generates the SQL to insert into a table. If you specify columns, the values entered for each column must be passed in the same order. 
  ''' If you do not specify column names for all columns in the table, the value for each column must be specified in the same order as 
  ''' the columns are listed in the CREATE TABLE statement. DEFAULT values or NULL need to be explicitly specified for columns for which no 
  ''' DEFAULT values were defined, and for identity columns. The value DEFAULT is not valid for identity columns.
  ''' </summary>
  ''' <param name="tableName">Table Name including the dbo prefix. Example "dbo.TableName".</param>
  ''' <param name="columns">The column names. Generated from the Columns Method.</param>
  ''' <returns>An SQLInsertIntoOperation object which can be used to Insert records.</returns>
  Protected Shared Function InsertInto(tableName As String, columns As String()) As SQLInsertIntoOperation
    Return New SQLInsertIntoOperation() With {.Table = tableName, .Columns = columns}
  End Function


  ''' <summary>
  ''' Generates the SQL to update a table.
  ''' </summary>
  ''' <param name="tableName">Table Name including the dbo prefix. Example "dbo.TableName".</param>
  ''' <returns>An SQLUpdateOperation object which can be used to update records.</returns>
  Protected Shared Function Update(tableName As String) As SQLUpdateOperation
    Return New SQLUpdateOperation() With {.Table = tableName}
  End Function

  ''' <summary>
  ''' Generates the SQL to Delete records from a table.
  ''' </summary>
  ''' <param name="tableName">Table Name including the dbo prefix. Example "dbo.TableName".</param>
  Protected Shared Function DeleteFrom(tableName As String) As SQLDeleteFromOperation
    Return New SQLDeleteFromOperation() With {.Table = tableName}
  End Function


  ''' <summary>
  ''' Generates the SQL to Execute a command (such as a Stored Procedure, or Function).
  ''' </summary>
  ''' <param name="name">The name of the command to Execute.</param>
  ''' <param name="operations">The parameters to be passed in.</param>
  Protected Shared Sub Exec(name As String, ParamArray operations() As String)
    With New SQLExecOperation
      .Go(name, operations)
    End With
  End Sub


  ''' <summary>
  ''' Generates the SQL to create a unique index.
  ''' </summary>
  ''' <example>
  ''' Example:
  ''' <para>CREATE UNIQUE INDEX idx_Name</para>
  ''' <para>ON dbo.[TableName] (Column1, Column2 DESC)</para>
  ''' </example>
  ''' <param name="indexName">The name of the index.</param>
  ''' <returns>An SQLCreateUniqueIndexOperation object which can be used to create a Unique Index.</returns>
  Protected Shared Function CreateUniqueIndex(indexName As String) As SQLCreateUniqueIndexOperation
    Return New SQLCreateUniqueIndexOperation() With {.Name = indexName}
  End Function

  '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------7
  ' PROTECTED METHODS
  '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------7
  Protected Overrides Sub PreExecuteScriptWork()
    MyBase.PreExecuteScriptWork()
    ' The shared reference is set after the base pre-work, so every Shared helper and nested
    ' operation uses this script's transaction. Because it is Shared, only one script can be
    ' current at a time.
    s_CurrentlyRunningSqlScript = Me
  End Sub

  Protected Overrides Sub PostExecuteScriptWork()
    MyBase.PostExecuteScriptWork()
    ' Cleared after the base post-work. Helpers called after this point have no transaction to
    ' use.
    s_CurrentlyRunningSqlScript = Nothing
  End Sub


  '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------7
  ' PARAMETER CREATION METHODS
  '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------7
  ''' <summary>
  ''' Creates an array of columns for use in an Insert Statement.
  ''' </summary>
  ''' <param name="columnParamArray">The column names (to be passed as a parameter array).</param>
  ''' <returns>An array of columns for use in an Insert Statement.</returns>
  ''' <example>
  ''' Full Example:
  ''' <para>q                   Dim sqlColumns as String() = InsertInto("TableName", </para>
  ''' <para>q                q                 Columns(</para>
  ''' <para>q                q                 q                Column("Ngn_Id"),</para>
  ''' <para>q                q                 q                Column("Ngn_Name"),</para>
  ''' <para>q                q                 q                Column("Ngn_CreatedByNgnId"),</para>
  ''' <para>q                q                 q                Column("Ngn_CreateDateTime")))</para>
  ''' </example>
  Protected Shared Function Columns(ParamArray columnParamArray() As String) As String()
    Return columnParamArray
  End Function

  ''' <summary>
  ''' Creates a column for use in the AlterTable, InsertInto, Update and Set Methods.
  ''' </summary>
  ''' <param name="columnName">Column Name.</param>
  ''' <returns>A Column.</returns>
  Protected Shared Function [Column](columnName As String) As String
    Return [Column](columnName, String.Empty, String.Empty)
  End Function

  ''' <summary>
  ''' Creates a column for use in the AlterTable, InsertInto, Update and Set Methods.
  ''' </summary>
  ''' <param name="columnName">Column Name.</param>
  ''' <param name="columnType">Column Type. Such as "Int", "varchar" etc.</param>
  ''' <param name="nullable">Nullable Statement. Example: "NOT NULL".</param>
  ''' <returns>A Column.</returns>
  Protected Shared Function [Column](columnName As String, columnType As String, nullable As String) As String
    Return [Column](columnName, columnType, 0, nullable)
  End Function

  ''' <summary>
  ''' Creates a column for use in the AlterTable, InsertInto, Update and Set Methods.
  ''' </summary>
  ''' <param name="columnName">Column Name.</param>
  ''' <param name="columnType">Column Type. Such as "Int", "varchar" etc.</param>
  ''' <param name="columnLength">Column Length. For Decimal Columns this is the Precision.</param>
  ''' <param name="nullable">Nullable Statement. Example: "NOT NULL".</param>
  ''' <returns>A Column.</returns>
  Protected Shared Function [Column](columnName As String, columnType As String, columnLength As Integer, nullable As String) As String
    Return [Column](columnName, columnType, columnLength, 0, nullable)
  End Function

  ''' <summary>
  ''' Creates a column for use in the AlterTable, InsertInto, Update and Set Methods.
  ''' </summary>
  ''' <param name="columnName">Column Name.</param>
  ''' <param name="columnType">Column Type. Such as "Int", "varchar" etc.</param>
  ''' <param name="columnLength">Column Length. For Decimal Columns this is the Precision.</param>
  ''' <param name="columnDepth">Column Depth. For Decimal Columns this is the Scale.</param>
  ''' <param name="nullable">Nullable Statement. Example: "NOT NULL".</param>
  ''' <returns>A Column.</returns>
  Protected Shared Function [Column](columnName As String, columnType As String, columnLength As Integer, columnDepth As Integer, nullable As String) As String
    ' ("Price", "decimal", 18, 2, "NOT NULL") gives "[Price] [decimal](18, 2) NOT NULL", and
    ' length 50 with depth 0 gives "(50)". A length of 0 or less writes no size, and depth is used
    ' only when length is above 0. Column("Id") gives "[Id]" followed by two spaces.
    Dim formattedColumnType = If(String.IsNullOrEmpty(columnType), String.Empty, $"[{columnType}]")
    Dim formattedLength = String.Empty
    If columnLength > 0 And columnDepth > 0 Then
      formattedLength = $"({columnLength.ToString}, {columnDepth.ToString})"
    ElseIf columnLength > 0 Then
      formattedLength = $"({columnLength.ToString})"
    End If
    Return $"[{columnName}] {formattedColumnType}{formattedLength} {nullable}"
  End Function


  ''' <summary>
  ''' Creates a Constraint Object. This class will create Sql commands including the Default and Foreign Key Constraints.
  ''' </summary>
  ''' <param name="constraintName">The name of the new constraint.</param>
  Protected Shared Function Constraint(constraintName As String) As SQLConstraint
    Return New SQLConstraint() With {.Name = constraintName}
  End Function

  Protected MustInherit Class SQLOperationBase
    Private Shared s_dboRegex As New Text.RegularExpressions.Regex("(dbo\.)|(\[dbo\]\.)")

    Protected Function GetFormattedTable(tableName As String) As String
      ' Every dbo prefix and bracket is removed and the name is placed back in the dbo schema.
      ' "dbo.Users", "[dbo].[Users]" and "Users" all give "[dbo].[Users]".
      Dim unformattedTable = s_dboRegex.Replace(tableName, String.Empty).Replace("[", String.Empty).Replace("]", String.Empty)
      Return $"[dbo].[{unformattedTable}]"
    End Function
  End Class

  Protected Class SQLConstraint
    Inherits SQLOperationBase
    Private m_ConstraintName As String

    ''' <summary>
    ''' Name is bracketed on read. The derived constraints receive UnformattedName so the brackets
    ''' are added once, not twice.
    ''' </summary>
    Public Property Name As String
      Get
        Return $"[{m_ConstraintName}]"
      End Get
      Set(value As String)
        m_ConstraintName = value
      End Set
    End Property

    Protected ReadOnly Property UnformattedName As String
      Get
        Return m_ConstraintName
      End Get
    End Property

    ''' <summary>
    ''' Nothing means neither WITH CHECK nor WITH NOCHECK. The value is copied to the constraint
    ''' objects built below.
    ''' </summary>
    Public Property WithCheck As Boolean?

    ''' <summary>
    ''' Creates a Default Constraint added to Values, based on a table: INSERT INTO .. VALUES(...).
    ''' Electing not to specify WithCheck or WithNoCheck IF the table has no data. The default is WithCheck.
    ''' For more information, consult the following webpage:
    ''' https://docs.microsoft.com/en-us/sql/t_sql/statements/insert-transact-sql 
    ''' </summary>
    ''' <param name="defaultValue">
    ''' The default value to add to the constraint (string representation of the value).
    ''' </param>
    Public Overloads Function [Default](defaultValue As String) As String
      ' The text starts with a space so it can follow a column definition, e.g. " CONSTRAINT
      ' [DF_Users_Active] DEFAULT (1)".
      Return $" CONSTRAINT {Name} DEFAULT ({defaultValue})"
    End Function

    ''' <summary>
    ''' Creates a Default Constraint added to Values, based on a table: INSERT INTO .. VALUES(...).
    ''' Electing not to specify WithCheck or WithNoCheck IF the table has no data. The default is WithCheck.
    ''' For more information, consult the following webpage:
    ''' https://docs.microsoft.com/en-us/sql/t_sql/statements/insert-transact-sql 
    ''' </summary>
    ''' <param name="defaultVal">
    ''' The default value to add to the constraint.
    ''' </param>
    Public Overloads Function DefaultValue(defaultVal As String) As SQLDefaultConstraint
      Return New SQLDefaultConstraint() With
          {
            .Name = UnformattedName,
            .WithCheck = Me.WithCheck,
            .DefaultVal = defaultVal
          }
    End Function

    ''' <summary>
    ''' Creates a Foreign Key Constraint. 
    ''' Electing not to specify WithCheck or WithNoCheck IF the table has no data. The default is WithCheck.
    ''' For more information, consult the following webpage:
    ''' https://docs.microsoft.com/en-us/sql/t_sql/statements/alter-table-transact-sql 
    ''' </summary>
    ''' <param name="localColumns">
    ''' The columns in the table that the constraint will be added to.
    ''' </param>
    Public Function ForeignKey(localColumns As String()) As SQLForeignKeyConstraint
      Return New SQLForeignKeyConstraint() With
      {
        .Name = UnformattedName,
        .Columns = localColumns,
        .WithCheck = Me.WithCheck
      }
    End Function

    ''' <summary>
    ''' Creates a Primary Constraint. 
    ''' Electing not to specify WithCheck or WithNoCheck IF the table has no data. The default is WithCheck.
    ''' For more information, consult the following webpage:
    ''' https://docs.microsoft.com/en-us/sql/t_sql/statements/alter-table-transact-sql 
    ''' </summary>
    ''' <param name="columns">
    ''' The columns in the table that the constraint will be added to.
    ''' </param>
    Public Function PrimaryKeyClustered(ParamArray columns As String()) As SQLPrimaryKeyClusteredConstraint
      Return New SQLPrimaryKeyClusteredConstraint() With
      {
        .Name = UnformattedName,
        .WithCheck = Me.WithCheck,
        .Columns = columns
      }
    End Function
  End Class

  Protected Class SQLDefaultConstraint
    Inherits SQLConstraint
    Private m_DefaultValue As String

    Public Property DefaultVal As String
      Get
        Return m_DefaultValue
      End Get
      Set(value As String)
        m_DefaultValue = value
      End Set
    End Property

    Public Function [For](columnName As String) As String
      ' For ALTER TABLE ... ADD. Constraint("DF_Users_Active").DefaultValue("1").For("Active")
      ' gives " CONSTRAINT [DF_Users_Active] DEFAULT (1) FOR [Active]".
      Return $" CONSTRAINT {Name} DEFAULT ({DefaultVal}) FOR [{columnName}]"
    End Function
  End Class

  Protected MustInherit Class SQLKeyConstraint
    Inherits SQLConstraint
    Private m_Columns As String()

    Public Property Columns As String()
      Get
        Return m_Columns
      End Get
      Set(value As String())
        m_Columns = value
      End Set
    End Property
  End Class

  Protected Class SQLForeignKeyConstraint
    Inherits SQLKeyConstraint

    Public Function References(foreignTableName As String, ParamArray foreignColumns As String()) As String
      ' The referenced table goes through GetFormattedTable, so "Users" and "dbo.Users" both
      ' become [dbo].[Users]. With local column UserId and foreign column Id: " CONSTRAINT
      ' [FK_Orders_Users] FOREIGN KEY([UserId]) REFERENCES [dbo].[Users] ([Id])".
      Dim localColumnsString = Columns.ToCommaSeperatedString(Function(c) $"[{c}]")
      Dim foreignColumnsString = foreignColumns.ToCommaSeperatedString(Function(c) $"[{c}]").Trim
      Return $" CONSTRAINT {Name} FOREIGN KEY({localColumnsString}) REFERENCES {GetFormattedTable(foreignTableName)} ({foreignColumnsString})"
    End Function
  End Class

  Protected Class SQLPrimaryKeyClusteredConstraint
    Inherits SQLKeyConstraint

    Public Function OnPrimary() As String
      ' Each column is written " [name] ASC", and the leading space of the result is trimmed.
      Dim columnsString = Columns.ToCommaSeperatedString(Function(c) $" [{c}] ASC").Trim
      Return $" CONSTRAINT {Name} PRIMARY KEY CLUSTERED ({columnsString}) ON [PRIMARY]"
    End Function
  End Class


  Protected MustInherit Class SQLOperation
    Inherits SQLOperationBase

    Private m_Table As String
    Public Property Table As String
      Get
        ' Stored raw and bracketed with dbo on read. Chained objects receive UnformattedTable so
        ' the name is not wrapped in "[dbo].[...]" a second time.
        Return $"[dbo].[{m_Table}]"
      End Get
      Set(value As String)
        m_Table = value
      End Set
    End Property
    Protected ReadOnly Property UnformattedTable As String
      Get
        Return m_Table
      End Get
    End Property

    ''' <summary>
    ''' Runs in the script's transaction with a 300-second timeout for long schema changes. On
    ''' failure the SQL Server error and command text go to the log, and the exception thrown has
    ''' the command text as its message.
    ''' </summary>
    Protected Sub Execute(executeCommand As String)
      Using nonQuerySqlCommand As New SqlCommand(executeCommand)
        nonQuerySqlCommand.Connection = CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction.Connection
        nonQuerySqlCommand.Transaction = CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction
        nonQuerySqlCommand.CommandTimeout = 300
        Try
          nonQuerySqlCommand.ExecuteNonQuery()
        Catch ex As Exception
          LogFile.EnterException("DatabaseSchemaManagement.SQLOperation.Execute", ex, "Command Text:" & vbNewLine & nonQuerySqlCommand.CommandText)
          Throw New Exception(nonQuerySqlCommand.CommandText)
        End Try
      End Using
    End Sub
  End Class

  Protected Class SQLCustomOperation
    Inherits SQLOperation
    Public Sub ExecuteCommand(executeCommand As String)
      Execute(executeCommand)
    End Sub
  End Class

  Protected Class SQLAlterTableOperation
    Inherits SQLOperation

    Private Sub ExecuteColumnOperation(operation As String, columnDefinition As String, constraintDefinition As String)
      ' Add(Column("Active", "bit", "NOT NULL"), Constraint("DF_T_Active").Default("1")) runs
      ' "ALTER TABLE [dbo].[T] ADD [Active] [bit] NOT NULL  CONSTRAINT [DF_T_Active] DEFAULT (1)".
      Execute($"ALTER TABLE {Table} {operation} {columnDefinition} {constraintDefinition}")
    End Sub

    ''' <summary>
    ''' Adds a column to a table.
    ''' </summary>
    ''' <param name="columnDefinition">The column definition. Generated from the Column Method.</param>
    Public Sub Add(columnDefinition As String)
      Add(columnDefinition, String.Empty)
    End Sub
    Public Sub Add(columnDefinition As String, constraintDefinition As String)
      ExecuteColumnOperation("ADD", columnDefinition, constraintDefinition)
    End Sub

    ''' <summary>
    ''' Changes characteristics of a column.
    ''' </summary>
    ''' <param name="columnDefinition">The column definition. Generated from the Column Method.</param>
    Public Sub Alter(columnDefinition As String)
      ExecuteColumnOperation("ALTER COLUMN", columnDefinition, String.Empty)
    End Sub

    ''' <summary>
    ''' Drops a column from a table.
    ''' </summary>
    ''' <param name="columnName">The column name to Drop.</param>
    Public Sub DropColumn(columnName As String)
      ' The name is written as given, without brackets.
      ExecuteColumnOperation("DROP COLUMN", columnName, String.Empty)
    End Sub

    Private Sub AddConstraint(constraintDefinition As String, withCheck As Boolean?)
      ' Nothing leaves the choice to SQL Server, which by default checks existing rows for a new
      ' constraint. True adds " WITH CHECK" and False adds " WITH NOCHECK", placed between the
      ' table and ADD.
      Dim withCheckClause As String = If(withCheck.HasValue, If(withCheck.Value, " WITH CHECK", " WITH NOCHECK"), String.Empty)
      Execute($"ALTER TABLE {Table}{withCheckClause} ADD {constraintDefinition}")
    End Sub

    ''' <summary>
    ''' Adds a Constraint. Designed to be used in conjunction with the Constraint method.
    ''' Electing not to specify WithCheck or WithNoCheck IF the table has no data. The default is WithCheck.
    ''' For more information, consult the following webpage:
    ''' https://docs.microsoft.com/en-us/sql/t_sql/statements/alter-table-transact-sql 
    ''' </summary>
    ''' <example>
    ''' Example: ALTER TABLE [TableName] ADD <CsSqlScript.Constraint("ConstraintName").Default("Value") For [ColumnName]>
    ''' </example>
    ''' <param name="constraintDefinition">The constraint to be added.</param>
    Public Sub AddConstraint(constraintDefinition As String)
      AddConstraint(constraintDefinition, Nothing)
    End Sub

    ''' <summary>
    ''' Adds a Constraint. Designed to be used in conjunction with the Constraint method.
    ''' Electing not to specify WithCheck or WithNoCheck IF the table has no data. The default is WithCheck.
    ''' For more information, consult the following webpage:
    ''' https://docs.microsoft.com/en-us/sql/t_sql/statements/alter-table-transact-sql 
    ''' </summary>
    ''' <example>
    ''' Example: ALTER TABLE [TableName] WITH NOCHECK ADD <CsSqlScript.Constraint("ConstraintName").Default("Value") For [ColumnName]>
    ''' </example>
    ''' <param name="constraintDefinition">The constraint to be added.</param>
    Public Sub WithNoCheckAddConstraint(constraintDefinition As String)
      AddConstraint(constraintDefinition, False)
    End Sub

    ''' <summary>
    ''' Adds a Constraint. Designed to be used in conjunction with the Constraint method.
    ''' Electing not to specify WithCheck or WithNoCheck IF the table has no data. The default is WithCheck.
    ''' For more information, consult the following webpage:
    ''' https://docs.microsoft.com/en-us/sql/t_sql/statements/alter-table-transact-sql
    ''' </summary>
    ''' <example>
    ''' Example: ALTER TABLE [TableName] WITH CHECK ADD <CsSqlScript.Constraint("ConstraintName").Default("Value") For [ColumnName]>
    ''' </example>
    ''' <param name="constraintDefinition">The constraint to be added.</param>
    Public Sub WithCheckAddConstraint(constraintDefinition As String)
      AddConstraint(constraintDefinition, True)
    End Sub

    ''' <summary>
    ''' Enables a Constraint. Designed to be used in conjunction with the Constraint method.
    ''' </summary>
    ''' <example>
    ''' Example: ALTER TABLE [TableName] CHECK CONSTRAINT [ConstraintName]
    ''' </example>
    ''' <param name="constraintName">The constraint to be enabled.</param>
    Public Sub CheckConstraint(constraintName As String)
      ' Enables the constraint. Without WITH CHECK, existing rows are not revalidated.
      Execute($"ALTER TABLE {Table} CHECK CONSTRAINT [{constraintName}]")
    End Sub

    ''' <summary>
    ''' Drops a Constraint. Designed to be used in conjunction with the Constraint method.
    ''' </summary>
    ''' <example>
    ''' Example: ALTER TABLE [TableName] DROP CONSTRAINT [ConstraintName]
    ''' </example>
    ''' <param name="constraintName">The constraint to be dropped.</param>
    Public Sub DropConstraint(constraintName As String)
      Execute($"ALTER TABLE {Table} DROP CONSTRAINT [{constraintName}]")
    End Sub
  End Class

  Protected Class SQLCreateIndexOperation
    Inherits SQLOperation
    Private m_Name As String, m_IsClusteredIndex As Boolean

    Public Sub New(isClusteredIndex As Boolean)
      m_IsClusteredIndex = isClusteredIndex
    End Sub

    Public Property Name As String
      Get
        Return m_Name
      End Get
      Set(value As String)
        m_Name = value
      End Set
    End Property

    Public Sub [On](tableName As String, columns As String())
      Me.Table = tableName
      Dim createIndexCommand = New StringBuilder()
      ' CreateNonClusteredIndex("IX_Users_Email").On("Users", {"Email"}) gives "CREATE
      ' NONCLUSTERED INDEX [IX_Users_Email] ON [dbo].[Users]" with "[Email] ASC" in the column
      ' list.
      createIndexCommand.AppendLine($"CREATE {If(m_IsClusteredIndex, "CLUSTERED", "NONCLUSTERED")} INDEX [{Name}] ON {Me.Table}")
      createIndexCommand.AppendLine("(")
      createIndexCommand.AppendLine(String.Join("," & vbCrLf, columns.Select(Function(c) vbTab & "[" & c & "] ASC")))
      createIndexCommand.AppendLine(") ON [PRIMARY]")
      Execute(createIndexCommand.ToString())
    End Sub
  End Class

  Protected Class SQLDeleteFromOperation
    Inherits SQLOperation

    ''' <summary>
    ''' The condition follows WHERE as given. An empty one leaves a bare WHERE, and the statement
    ''' fails.
    ''' </summary>
    Public Sub [Where](whereCondition As String)
      Dim insertCommand = New StringBuilder()
      insertCommand.AppendLine($"DELETE FROM {Me.Table}")
      insertCommand.AppendLine($"WHERE {whereCondition}")
      Execute(insertCommand.ToString())
    End Sub

    ''' <summary>
    ''' Generates the SQL to Delete records from a table using From.
    ''' </summary>
    ''' <example>
    ''' Example:
    ''' <para>q                q          Dim source As String = </para>
    ''' <para>q                q          q "Temp_ActualsConversion price </para>
    ''' <para>q                q          q INNER JOIN Temp_Currencies curr ON price.ID = curr.ID"</para>
    ''' <para>q                q          DeleteFrom("HCL_Group").From(source)</para>
    ''' </example>
    ''' <param name="fromTable">The source table.</param>
    Public Sub From(fromTable As String)
      Dim insertCommand = New StringBuilder()
      insertCommand.AppendLine($"DELETE FROM {Me.Table}")
      ' The source follows a second FROM as given (T-SQL's DELETE ... FROM form). Which target
      ' rows are removed depends on how the source references the target table.
      insertCommand.AppendLine($"FROM {fromTable}")
      Execute(insertCommand.ToString())
    End Sub
  End Class

  Protected Class SQLInsertIntoOperation
    Inherits SQLOperation

    Private m_Columns As String()

    Public Property Columns As String()
      Get
        Return m_Columns
      End Get
      Set(value As String())
        m_Columns = value
      End Set
    End Property

    Public Function [Select](ParamArray selections As String()) As SQLInsertIntoSelectOperation
      ' The counts must match before any SQL is built.
      If selections.Count() <> Columns.Count() Then Throw New ArgumentException($"{selections.Count()} values were passed into {Columns.Count()} columns.")
      Return New SQLInsertIntoSelectOperation() With {.Table = UnformattedTable, .Columns = Me.Columns, .Selections = selections}
    End Function

    ''' <summary>
    ''' Generates the SQL to insert values into a table. The order of the values must match the order of the columns. 
    ''' 
    ''' Be sure to use CONCAT to enter strings e.g.
    ''' <para>q               q          Insert!!Values(</para>
    ''' <para>q               q          q "TextBox1",</para>
    ''' <para>q               q          q "CONCAT('00',pATCFName, aATCBarcode)",</para>
    ''' <para>q               q          q "eAttribValues.attributeValueId",</para>
    ''' <para>q               q          q "State.stateId",</para>
    ''' <para>q               q          q "3",</para>
    ''' <para>q               q          q "User1.cdsUserId")</para>
    ''' </summary>
    ''' <param name="valueParamArray">The values to be inserted in same order as the columns.</param>
    Public Sub [Values](ParamArray valueParamArray As String())
      ' Values are written as SQL expressions, not parameters. Text therefore needs its own
      ' quotes, e.g. "'abc'", or a function such as CONCAT.
      If valueParamArray.Count() <> Columns.Count() Then Throw New ArgumentException($"{valueParamArray.Count()} values were passed into {Columns.Count()} columns.")
      Dim columnString = Columns.ToCommaSeperatedString(Function(c) $"[{c}]")
      Dim columnValueString = valueParamArray.ToCommaSeperatedString(Function(v) v)
      Dim insertCommand = New StringBuilder()
      insertCommand.AppendLine($"INSERT INTO {Table} ({columnString})")
      insertCommand.AppendLine($"VALUES ({columnValueString})")
      Execute(insertCommand.ToString())
    End Sub
  End Class

  Protected Class SQLInsertIntoSelectOperation
    Inherits SQLInsertIntoOperation

    Private m_Selections As String()

    Public Property Selections As String()
      Get
        Return m_Selections
      End Get
      Set(value As String())
        m_Selections = value
      End Set
    End Property
    ''' <summary>
    ''' Generates the SQL to insert into a table from a query. Designed to be used in conjunction with Select.
    ''' When inserting a value into a table that is a String or has limited characters make sure to use the
    ''' appropriate casting or concatenation command for the data type. For instance, the [cds_displayId] column
    ''' is varchar(13). When inserting a number, use something like CAST(<ngn_Id> as varchar(13)). When you are
    ''' concatenating a number and string, use something like CONCAT(CAST(<ngn_Id> as varchar(13)), '_Country').
    ''' </summary>
    ''' <example>
    ''' Example:
    ''' <para>q                   InsertInto("cds_Users",</para>
    ''' <para>q                   Columns(Column("cds_Ngn_Id"),</para>
    ''' <para>q                   Column("cds_AlternateName"), Column("cds_Title"), Column("cds_displayId"))).</para>
    ''' <para>q                   Select("Ngn_Id, PersonTitle, Ngn_Name", "Ngn_Users")</para>
    ''' </example>
    ''' <param name="tableName">The source table.</param>
    Public Overloads Sub From(tableName As String)
      ' No count check here, because Select already checked the selections against the columns.
      Dim columnString = Columns.ToCommaSeperatedString(Function(c) $"[{c}]")
      Dim selectionString = Selections.ToCommaSeperatedString(Function(s) s)
      Dim insertCommand = New StringBuilder()
      insertCommand.AppendLine($"INSERT INTO {Table} ({columnString})")
      insertCommand.AppendLine($"SELECT {selectionString}")
      insertCommand.AppendLine($"FROM {tableName}")
      Execute(insertCommand.ToString())
    End Sub
  End Class

  Protected Class SQLUpdateOperation
    Inherits SQLOperation

    ''' <summary>
    ''' Generates the SQL to update a table. Place method Set() before the Update() method as follows:
    ''' 'Update(<table name>).Set(
    ''' <para>q                q          q <column> & " = " & <value> ,</para>
    ''' <para>q                q          q <column> & " = " & <value>...)</para>
    ''' </summary>
    ''' <example>
    ''' Example:
    ''' <para>Update("tblTable")</para>
    ''' <para>          .Set(Column("FieldName") & " = '" & ValueBeingInserted & "'"")</para>
    ''' <para>          .Where(String.Format("Ngn_Id = {0}", idNumber))</para>
    ''' </example>
    ''' <param name="columnsEqualValues">The Columns and their Values.</param>
    Public Function [Set](ParamArray columnsEqualValues As String()) As SQLUpdateSetOperation
      ' Each item must be a full "column = value" assignment; the items are joined with commas.
      Dim SetStatement = columnsEqualValues.ToCommaSeperatedString(Function(cev) cev)
      Return New SQLUpdateSetOperation() With {.Table = UnformattedTable, .SetOperation = SetStatement}
    End Function
  End Class

  Protected Class SQLUpdateSetOperation
    Inherits SQLUpdateOperation

    Private m_SetOperation As String

    Public Property SetOperation As String
      Get
        Return m_SetOperation
      End Get
      Set(value As String)
        m_SetOperation = value
      End Set
    End Property

    ''' <summary>
    ''' Generates the SQL to update values in one table from another. Designed to be used in conjunction with the Set method (and the Update method).
    ''' </summary>
    ''' <example>
    ''' Example:
    ''' <para>m          m         m         q       Update("Temp_ActualCreationIDs")</para>
    ''' <para>m          m         m         q                  .Set(Column("ngn_Create_UserId") & " = Workflo_Users.Ngn_Id")</para>
    ''' <para>m          m         m         q                  .From("Temp_ActualCreationIDs INNER JOIN </para>
    ''' <para>m          m         m         q                  q       Workflo_Users ON Temp_ActualCreationIDs.Dcm_CreateID = Workflo_Users.Cdm_Id")</para>
    ''' </example>
    ''' <param name="fromLocation">The source table.</param>
    Public Function From(fromLocation As String) As SQLUpdateSetFromOperation
      Return New SQLUpdateSetFromOperation() With {.Table = UnformattedTable, .SetOperation = Me.SetOperation, .FromLocation = fromLocation}
    End Function

    ''' <summary>
    ''' Generates the SQL to update values in a table. Designed to be used in conjunction with the Set method (and the Update method).
    ''' </summary>
    ''' <example>
    ''' Example: 
    ''' <para>qqqqqqqUpdate("Temp_ActualCreateDateTimes_All")</para>
    ''' <para>qqqqqqq          .Set(Column("Ngn_CreateDateTime) & " = '" & CreateDateTime & "'")</para>
    ''' <para>qqqqqqq          .Where(String.Format("Ngn_Id = {0}", Id))</para>
    ''' </example>
    ''' <param name="whereCondition">The where condition to match the corresponding records.</param>
    Public Overridable Sub Where(whereCondition As String)
      Dim updateCommand = New StringBuilder()
      updateCommand.AppendLine($"UPDATE {Table} SET {SetOperation}")
      updateCommand.AppendLine($"WHERE {whereCondition}")
      Execute(updateCommand.ToString())
    End Sub
  End Class

  Protected Class SQLUpdateSetFromOperation
    Inherits SQLUpdateSetOperation

    Private m_FromLocation As String

    Public Property FromLocation As String
      Get
        Return m_FromLocation
      End Get
      Set(value As String)
        m_FromLocation = value
      End Set
    End Property

    ''' <summary>
    ''' T-SQL's UPDATE ... FROM form puts FROM between SET and WHERE so that joined tables can
    ''' supply the new values.
    ''' </summary>
    Public Overrides Sub Where(whereCondition As String)
      Dim updateCommand = New StringBuilder()
      updateCommand.AppendLine($"UPDATE {Table} SET {SetOperation}")
      updateCommand.AppendLine($"FROM {FromLocation}")
      updateCommand.AppendLine($"WHERE {whereCondition}")
      Execute(updateCommand.ToString())
    End Sub
  End Class

  Protected Class SQLExecOperation
    Inherits SQLOperation

    Private m_SetOperation As String

    Public Property SetOperation As String
      Get
        Return m_SetOperation
      End Get
      Set(value As String)
        m_SetOperation = value
      End Set
    End Property

    ''' <summary>
    ''' Generates the SQL to Execute a command (such as a Stored Procedure, or Function).
    ''' </summary>
    ''' <param name="operations">The parameters to be passed in.</param>
    Public Sub Go(name As String, ParamArray operations As String())
      ' Parameters follow the name as given, without parentheses, e.g. Exec("usp_Clean", "@Days =
      ' 30").
      Dim strSet = operations.ToCommaSeperatedString(Function(o) o)
      Execute($"EXEC {name} {strSet}")
    End Sub
  End Class

  Protected Class SQLCreateUniqueIndexOperation
    Inherits SQLOperation

    Private m_Name As String
    ''' <summary>
    ''' The name of the Unique Index.
    ''' </summary>
    Public Property Name As String
      Get
        Return m_Name
      End Get
      Set(value As String)
        m_Name = value
      End Set
    End Property

    ''' <summary>
    ''' Generates the SQL to create a unique index.
    ''' </summary>
    ''' <example>
    ''' CREATE UNIQUE INDEX idx_Name
    ''' ON tblTable (Field1, Field2 DESC)
    ''' </example>
    ''' <param name="table">The table to create the index on.</param>
    ''' <param name="columns">The columns to index.</param>
    Public Function [On](table As String, ParamArray columns As String()) As SQLCreateUniqueIndexOnOperation
      ' A new object is returned with the name copied and the table set from the argument.
      Return New SQLCreateUniqueIndexOnOperation With {.Table = table, .Name = Name, .Columns = columns}
    End Function
  End Class

  Protected Class SQLCreateUniqueIndexOnOperation
    Inherits SQLCreateUniqueIndexOperation
    Private m_Columns As String()
    Public Property Columns As String()
      Get
        Return m_Columns
      End Get
      Set(value As String())
        m_Columns = value
      End Set
    End Property

    Public Sub OnPrimary()
      Dim primaryIndexColumns = Columns.ToCommaSeperatedString(Function(o) $"{o} ASC")
      ' Name and columns are written as given, without brackets, each column followed by ASC, and
      ' no filegroup clause is added.
      Execute($"CREATE UNIQUE INDEX {Name} ON {Table} ({primaryIndexColumns})")
    End Sub

  End Class
  '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------7
  ' PUBLIC SUBCLASSES & ENUMERATIONS
  '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------7
  Public Enum NullableEnum
    Null
    NotNull
  End Enum

  Public Enum SqlColumnActionedStateEnum
    None
    Actioned
    Skipped
  End Enum

  <DebuggerDisplay("ColumnName = {ColumnName}, SqlDbType = {SqlDbType}, ActionedState = {ActionedState}")>
  Protected Class SqlColumn
    Public Sub New()
    End Sub

    Public Property ColumnName As String
    ''' <summary>
    ''' Kept nullable so that reading SqlDbType before it is set throws. As a result, columns
    ''' defined by name alone fail in CreateTable, AddColumns and AlterColumns, which all build full
    ''' definitions.
    ''' </summary>
    Private m_SqlDbType As SqlDbType? = Nothing
    ''' <summary>
    ''' The SqlDbType of the column.
    ''' </summary>
    Public Property SqlDbType As SqlDbType
      <DebuggerStepThrough>
      Get
        If Not m_SqlDbType.HasValue Then Throw New Exception(ColumnName & " has not been initialised.")
        Return m_SqlDbType.Value
      End Get
      <DebuggerStepThrough>
      Set(value As SqlDbType)
        m_SqlDbType = value
      End Set
    End Property

    Public Property ColumnLength As Integer?
    Public Property ColumnDepth As Integer?

    Private m_IdentitySeed As Integer? = Nothing
    ''' <summary>
    ''' The seed value of the identity column.
    ''' </summary>
    Public ReadOnly Property IdentitySeed() As Integer?
      <DebuggerStepThrough>
      Get
        Return m_IdentitySeed
      End Get
    End Property

    Private m_IdentityIncrement As Integer? = Nothing
    ''' <summary>
    ''' The Increment value of the identity column.
    ''' </summary>
    Public ReadOnly Property IdentityIncrement() As Integer?
      <DebuggerStepThrough>
      Get
        Return m_IdentityIncrement
      End Get
    End Property

    ''' <summary>
    ''' The enum default is NullableEnum.Null, so a column is nullable unless set otherwise.
    ''' </summary>
    Public Property Nullable As NullableEnum

    Public Property DefaultConstraintValue As String

    Private m_NonClustered As Boolean?
    ''' <summary>
    '''  Specifies a non-clustered primary key column. Only allowed if column is part of a primary key.
    ''' </summary>
    Public Property NonClustered() As Boolean
      <DebuggerStepThrough>
      Get
        ' Unset reads as False, which means clustered.
        Return m_NonClustered.GetValueOrDefault
      End Get
      <DebuggerStepThrough>
      Set(value As Boolean)
        m_NonClustered = value
      End Set
    End Property

    Private m_ActionedState As SqlColumnActionedStateEnum
    ''' <summary>
    '''  Indicates whether the column has been actioned by a schema command yet.
    ''' </summary>
    Public Property ActionedState() As SqlColumnActionedStateEnum
      <DebuggerStepThrough>
      Get
        Return m_ActionedState
      End Get
      <DebuggerStepThrough>
      Friend Set(value As SqlColumnActionedStateEnum)
        m_ActionedState = value
      End Set
    End Property

    Private m_ParentSqlTable As SqlTable

    Friend Sub SetParentSqlTable(parentSqlTable As SqlTable)
      m_ParentSqlTable = parentSqlTable
    End Sub


    ''' <summary>
    ''' Specifies that the column is an identity column using the provided identity seed and increment values.
    ''' Only allowed for integer columns.
    ''' </summary>
    <DebuggerStepThrough>
    Public Function SetIdentity(identitySeed As Integer, identityIncrement As Integer) As SqlColumn
      m_IdentitySeed = identitySeed
      m_IdentityIncrement = identityIncrement
      Return Me
    End Function

    Public Function SetColumnLength(columnLength As Integer) As SqlColumn
      Me.ColumnLength = columnLength
      Return Me
    End Function

    Public Function SetDefaultConstraintValue(defaultConstraintValue As String) As SqlColumn
      Me.DefaultConstraintValue = defaultConstraintValue
      Return Me
    End Function

    Public Function SetNullable(Optional setAsNullable As Boolean = True) As SqlColumn
      Me.Nullable = CType(If(setAsNullable, NullableEnum.Null, NullableEnum.NotNull), NullableEnum)
      Return Me
    End Function

    Public Function SetPrimaryKey() As SqlColumn
      ' Needs a column added through a DefineColumn overload that returns it, because only those
      ' set the parent table.
      m_ParentSqlTable.DefinePrimaryKeyColumn(Me)
      Return Me
    End Function
  End Class

  <DebuggerDisplay("TableName = {TableName}")>
  Protected Class SqlTable
    Public Sub New()
    End Sub

    Public Property TableName As String

    Private m_Columns As New List(Of SqlColumn)
    Private m_PrimaryKeyColumns As New List(Of SqlColumn)
    Private m_ForeignKeyReferenceColumns As New List(Of SqlColumn)
    Private m_ForeignKeyReferenceTable As String
    Private m_ForeignKeyName As String
    ''' <summary>
    ''' Name-only columns carry no type. They serve operations that use just the name, such as
    ''' DropColumns and AddForeignKey.
    ''' </summary>
    Public Sub DefineColumn(columnName As String)
      ' Duplicates are caught here by name.
      If m_Columns.Any(Function(c) c.ColumnName = columnName) Then
        Throw New Exception("Column """ & columnName & """ already added to table """ & TableName & """.")
      End If
      m_Columns.Add(New SqlColumn With {.ColumnName = columnName})
    End Sub

    Public Function DefineColumn(columnName As String,
                                 sqlDbType As SqlDbType,
                                 nullable As NullableEnum) As SqlColumn
      ' Nothing for length and depth writes no size clause.
      Return DefineColumn(columnName, sqlDbType, Nothing, Nothing, nullable)
    End Function

    Public Function DefineColumn(columnName As String,
                                 sqlDbType As SqlDbType,
                                 columnLength As Integer,
                                 nullable As NullableEnum) As SqlColumn
      Return DefineColumn(columnName, sqlDbType, columnLength, Nothing, nullable)
    End Function

    Public Function DefineColumn(columnName As String,
                                 sqlDbType As SqlDbType,
                                 columnLength As Integer?,
                                 columnDepth As Integer?,
                                 nullable As NullableEnum) As SqlColumn
      ' An empty default value writes no DEFAULT constraint.
      Return DefineColumn(columnName, sqlDbType, columnLength, columnDepth, nullable, String.Empty)
    End Function

    Public Function DefineColumn(columnName As String,
                                 sqlDbType As SqlDbType,
                                 columnLength As Integer?,
                                 columnDepth As Integer?,
                                 nullable As NullableEnum,
                                 defaultValue As String) As SqlColumn
      Return DefineColumn(New SqlColumn With {.ColumnName = columnName, .SqlDbType = sqlDbType, .ColumnLength = columnLength, .ColumnDepth = columnDepth, .Nullable = nullable, .DefaultConstraintValue = defaultValue})
    End Function

    Public Function DefineColumn(column As SqlColumn) As SqlColumn
      ' This overload detects duplicates by instance, since SqlColumn does not override Equals. A
      ' second object with an existing name is accepted.
      If m_Columns.Contains(column) Then
        Throw New Exception("Column """ & column.ColumnName & """ already added to table """ & TableName & """.")
      End If
      ' The parent link lets SetPrimaryKey reach this table. Columns added by name only never get
      ' it.
      column.SetParentSqlTable(Me)
      m_Columns.Add(column)
      Return column
    End Function

    Public Sub DefinePrimaryKeyColumn(columnName As String, Optional isClustered As Boolean = True)
      Dim column As SqlColumn = m_Columns.FirstOrDefault(Function(c) c.ColumnName = columnName)
      If column Is Nothing Then
        Throw New Exception("""" & columnName & """ is not a column in table """ & TableName & """.")
      End If
      ' Set before the column is registered. ExecuteCreateTableCommand decides how mixed flags
      ' combine.
      column.NonClustered = Not isClustered
      DefinePrimaryKeyColumn(column)
    End Sub

    Public Sub DefinePrimaryKeyColumn(column As SqlColumn)
      If Not m_Columns.Contains(column) Then
        Throw New Exception("""" & column.ColumnName & """ is not a column in table """ & TableName & """.")
      End If
      ' Each column may appear only once in the key.
      If m_PrimaryKeyColumns.Contains(column) Then
        Throw New Exception("Primary Key Column """ & column.ColumnName & """ already added to table """ & TableName & """.")
      End If
      m_PrimaryKeyColumns.Add(column)
    End Sub


    Public Sub DefineForeignKeyReferencedColumn(columnName As String)
      If m_ForeignKeyReferenceColumns.Any(Function(c) c.ColumnName = columnName) Then
        Throw New Exception("Foreign Key Reference Column """ & columnName & """ already defined in table """ & TableName & """.")
      End If
      m_ForeignKeyReferenceColumns.Add(New SqlColumn With {.ColumnName = columnName})
    End Sub

    Public Sub DefineForeignKeyReferencedTable(tableName As String)
      m_ForeignKeyReferenceTable = tableName
    End Sub

    Public Sub DefineForeignKeyName(foreignKeyName As String)
      m_ForeignKeyName = foreignKeyName
    End Sub
    ''' <summary>
    ''' TableName, the foreign key name and the referenced table survive. Only the column lists are
    ''' emptied, so the object can be reused with new columns.
    ''' </summary>
    Public Sub ClearDefinedColumns()
      m_Columns.Clear()
      m_PrimaryKeyColumns.Clear()
      m_ForeignKeyReferenceColumns.Clear()
    End Sub

    ''' <summary>
    ''' Existence is checked against user tables only. The possible count always goes up, the actual
    ''' count only when the table is created. Column definitions are cleared in both cases, so they
    ''' must be defined again before another call.
    ''' </summary>
    Public Function CreateTable() As Boolean
      Dim success As Boolean = False
      With CsSqlScript.CurrentlyRunningSqlScript
        If Not CsSqlScript.Exists("SELECT NULL FROM sysobjects WHERE id = OBJECT_ID(N'[" & TableName & "]') AND OBJECTPROPERTY(id, N'IsUserTable') = 1") Then
          .OnPrint("Creating " & TableName & " table.")
          ExecuteCreateTableCommand()
          .IncrementActualChanges()
          success = True
        Else
          .OnPrint("SKIPPING: Creating " & TableName & " table. Reason: Already Exists.")
        End If
        .IncrementPossibleChanges()

        ClearDefinedColumns()

        Return success
      End With
    End Function

    Public Function AddColumns() As List(Of SqlColumn)
      With CsSqlScript.CurrentlyRunningSqlScript
        For Each column As SqlColumn In m_Columns
          ' Each column is tested on its own. A rerun adds only the columns still missing and
          ' reports the rest as skipped.
          If Not CsSqlScript.Exists("SELECT NULL FROM SysColumns WHERE ID = OBJECT_ID('" & TableName & "') AND Name = '" & column.ColumnName & "'") Then
            .OnPrint("Adding " & TableName & "." & column.ColumnName & " column.")
            ExecuteAddColumnCommand(column)
            column.ActionedState = SqlColumnActionedStateEnum.Actioned
            .IncrementActualChanges()
          Else
            column.ActionedState = SqlColumnActionedStateEnum.Skipped
            .OnPrint("SKIPPING: Adding " & TableName & "." & column.ColumnName & " column. Reason: Already Exists.")
          End If
          .IncrementPossibleChanges()
        Next

        ' The actioned columns must be collected before ClearDefinedColumns empties m_Columns.
        ' ToList runs the filter now; a deferred Where would run against the cleared list and
        ' return nothing.
        Dim successfulColumns = m_Columns.Where(Function(c) c.ActionedState = SqlColumnActionedStateEnum.Actioned).ToList()
        ClearDefinedColumns()
        Return successfulColumns
      End With
    End Function
    Public Sub AddForeignKey()
      With CsSqlScript.CurrentlyRunningSqlScript
        'Attempt to detect if the Foreign Key already exists. At the moment, 3 variations of a foreign key are:
        '   1: Same owning column(s), different owning table, same reference table and column(s),
        '   2: Same owning column(s), same owning table, different reference table and column(s),
        '   3: Same owning column(s), same owning table, same reference table and column(s).
        '   This handles the first fail case, covers to second and third using the existence condition check.
        Dim foreignKeyName = GetForeignKeyName()
        Dim existingFKName = String.Empty
        ' Builds one OR term per owning column, e.g. columns A and B give "FK_Column.name = 'A' OR
        ' FK_Column.name = 'B'". Aggregate has no seed, so at least one column must be defined.
        Dim fkOwningColumns = m_Columns.Select(Function(c) "FK_Column.name = '" & c.ColumnName & "'").Aggregate(Function(result, column) result & " OR " & column)
        Dim fkDuplicateCheckCommand = New StringBuilder(128)
        fkDuplicateCheckCommand.AppendLine("SELECT TOP 1 FK_Constraint.name as KeyNameAlias")
        fkDuplicateCheckCommand.AppendLine("FROM sys.tables PK_Table")
        fkDuplicateCheckCommand.AppendLine("INNER JOIN sys.foreign_key_columns FK_Links ON PK_Table.object_id = FK_Links.referenced_object_id")
        fkDuplicateCheckCommand.AppendLine("INNER JOIN sys.foreign_keys FK_Constraint ON FK_Links.constraint_object_id = FK_Constraint.object_id")
        fkDuplicateCheckCommand.AppendLine("INNER JOIN sys.columns FK_Column ON FK_Links.parent_object_id = FK_Column.object_id AND FK_Links.parent_column_id = FK_Column.column_id")
        fkDuplicateCheckCommand.AppendLine("INNER JOIN sys.tables FK_Owning_Table ON FK_Links.parent_object_id = FK_Owning_Table.object_id")
        ' Returns a row for any foreign key with a different name on the same owning table that
        ' covers at least one of these columns. The referenced table is not part of the filter.
        fkDuplicateCheckCommand.AppendLine("WHERE (<ForeignKeyOwningColumns>) AND FK_Constraint.name <> '<ForeignKeyName>' AND FK_Owning_Table.name = '<ForeignKeyOwningTable>'")
        fkDuplicateCheckCommand.AppendLine("GROUP BY FK_Constraint.name")
        fkDuplicateCheckCommand.Replace("<ForeignKeyOwningColumns>", fkOwningColumns)
        fkDuplicateCheckCommand.Replace("<ForeignKeyName>", foreignKeyName)
        fkDuplicateCheckCommand.Replace("<ForeignKeyOwningTable>", TableName)
        Using fkDuplicateCheckDBCommand = New SqlCommand
          fkDuplicateCheckDBCommand.CommandText = fkDuplicateCheckCommand.ToString
          fkDuplicateCheckDBCommand.Connection = CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction.Connection
          fkDuplicateCheckDBCommand.Transaction = CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction
          ' No row leaves the name empty, and the add goes on.
          existingFKName = CStr(fkDuplicateCheckDBCommand.ExecuteScalar())
        End Using

        ' A conflicting key stops the script with an exception. Its message carries the DROP
        ' statement to run by hand.
        If Not String.IsNullOrEmpty(existingFKName) Then
          Throw New InvalidOperationException("Cannot add the " & foreignKeyName & " Foreign Key, as a Foreign Key already exists." & vbNewLine &
                                              "To fix the issue, run the following query: " & vbNewLine & vbNewLine &
                                              "ALTER TABLE [" & TableName & "] DROP CONSTRAINT [" & existingFKName & "]")
        End If

        ' Only after the conflict check does the key's own name decide between adding and
        ' skipping.
        If Not CsSqlScript.Exists("SELECT NULL FROM sysobjects WHERE id = OBJECT_ID(N'[" & foreignKeyName & "]') AND type = 'F'") Then
          .OnPrint("Adding " & foreignKeyName & " constraint to the " & TableName & " table.")
          ExecuteAddForeignKeyCommand()
          .IncrementActualChanges()
        Else
          .OnPrint("SKIPPING: Adding " & foreignKeyName & " constraint to the " & TableName & " table. Reason: Already Exists.")
        End If
        .IncrementPossibleChanges()

        ' The name and referenced table are reset along with the columns. The next foreign key on
        ' this object therefore falls back to FK_{table}_{referenced table} unless it is named
        ' again.
        ClearDefinedColumns()
        m_ForeignKeyName = String.Empty
        m_ForeignKeyReferenceTable = String.Empty
      End With
    End Sub

    Public Sub AlterColumns()
      With CsSqlScript.CurrentlyRunningSqlScript
        ' Columns that do not exist are skipped, not created.
        For Each column As SqlColumn In m_Columns
          If CsSqlScript.Exists("SELECT NULL FROM SysColumns WHERE ID = OBJECT_ID('" & TableName & "') AND Name = '" & column.ColumnName & "'") Then
            .OnPrint("Altering " & TableName & "." & column.ColumnName & " column.")
            ExecuteAlterColumnCommand(column)
            column.ActionedState = SqlColumnActionedStateEnum.Actioned
            .IncrementActualChanges()
          Else
            column.ActionedState = SqlColumnActionedStateEnum.Skipped
            .OnPrint("SKIPPING: Altering " & TableName & "." & column.ColumnName & " column. Reason: Doesn't Exist.")
          End If
          .IncrementPossibleChanges()
        Next
        ClearDefinedColumns()
      End With
    End Sub

    Public Sub DropTable()
      With CsSqlScript.CurrentlyRunningSqlScript
        If CsSqlScript.Exists("SELECT NULL FROM sysobjects WHERE id = OBJECT_ID(N'[" & TableName & "]') AND OBJECTPROPERTY(id, N'IsUserTable') = 1") Then
          .OnPrint("Dropping " & TableName & " table.")
          ExecuteDropTableCommand()
          .IncrementActualChanges()
        Else
          .OnPrint("SKIPPING: Dropping " & TableName & " table. Reason: Already Dropped.")
        End If
        .IncrementPossibleChanges()

        ClearDefinedColumns()
      End With
    End Sub

    Public Sub DropColumns()
      With CsSqlScript.CurrentlyRunningSqlScript
        For Each column As SqlColumn In m_Columns
          ' A default constraint bound to the column is dropped first, because SQL Server refuses
          ' DROP COLUMN while a default depends on the column. It counts as one possible and one
          ' actual change only when it exists, so a column without a default adds no skipped
          ' change.
          If CsSqlScript.Exists("SELECT NULL FROM" & vbTab & "sysobjects o INNER JOIN syscolumns c ON o.id = c.cdefault INNER JOIN sysobjects t ON c.id = t.id WHERE(o.xtype = 'D') AND (c.name = '" & column.ColumnName & "') AND (t.name = '" & TableName & "') ") Then
            .OnPrint("Dropping the Default Constraint on the " & column.ColumnName & " column from the " & TableName & " table.")
            ExecuteDropDefaultConstraintCommand(column)
            .IncrementPossibleChanges()
            .IncrementActualChanges()
          End If
          If CsSqlScript.Exists("SELECT NULL FROM SysColumns WHERE ID = OBJECT_ID('" & TableName & "') AND Name = '" & column.ColumnName & "'") Then
            .OnPrint("Dropping " & column.ColumnName & " column from the " & TableName & " table.")
            ExecuteDropColumnCommand(column)
            column.ActionedState = SqlColumnActionedStateEnum.Actioned
            .IncrementActualChanges()
          Else
            column.ActionedState = SqlColumnActionedStateEnum.Skipped
            .OnPrint("SKIPPING: Dropping " & column.ColumnName & " column from the " & TableName & " table. Reason: Already Dropped.")
          End If
          .IncrementPossibleChanges()
        Next
        ClearDefinedColumns()
      End With
    End Sub

    Public Sub DropForeignKey()
      With CsSqlScript.CurrentlyRunningSqlScript
        Dim foreignKeyName = GetForeignKeyName()
        ' When no key has the expected name, the one key linking this table to the referenced
        ' table is used instead. With none or several, the name stays empty and the drop is
        ' skipped.
        If Not CsSqlScript.Exists("SELECT NULL FROM sysobjects WHERE id = OBJECT_ID(N'[" & foreignKeyName & "]') AND type = 'F'") Then
          foreignKeyName = QueryForeignKeyName()
        End If

        If Not String.IsNullOrEmpty(foreignKeyName) Then
          .OnPrint("Dropping the " & foreignKeyName & " constraint from " & TableName & " table.")
          ExecuteDropForeignKeyCommand(foreignKeyName)
          .IncrementActualChanges()
        Else
          .OnPrint("SKIPPING: Dropping the " & foreignKeyName & " constraint from " & TableName & " table. Reason: Already Dropped.")
        End If
        .IncrementPossibleChanges()

        ClearDefinedColumns()
        m_ForeignKeyName = String.Empty
        m_ForeignKeyReferenceTable = String.Empty
      End With
    End Sub

    Public Sub RenameColumn(oldColumnName As String, newColumnName As String)
      With CsSqlScript.CurrentlyRunningSqlScript
        Dim fromIndexJoins As New StringBuilder
        fromIndexJoins.AppendLine("sysindexes i JOIN")
        fromIndexJoins.AppendLine("sysobjects t ON i.id = t.id JOIN")
        fromIndexJoins.AppendLine("sysindexkeys ik ON i.id = ik.id AND i.indid = ik.indid JOIN")
        fromIndexJoins.AppendLine("syscolumns c ON ik.id = c.id AND ik.colid = c.colid")
        ' Each pass drops one statistic on the old column whose name matches '_WA%' (in LIKE the
        ' leading underscore matches any single character). The loop stops when none remain. These
        ' must go before the check below, which throws for any index entry whose name contains the
        ' old column name.
        While CsSqlScript.SelectCount(fromIndexJoins.ToString, $"WHERE t.name = '{TableName}' AND c.name = '{oldColumnName}' AND i.Name LIKE '%{oldColumnName}%' AND i.Name LIKE '_WA%' AND rowcnt = 0") > 0
          ' DROP STATISTICS needs the table.statistic form, so the table name and a dot come
          ' first.
          Dim statisticName As String = TableName & "."
          Using statByNameCommand As New SqlCommand($"SELECT TOP 1 i.name FROM {fromIndexJoins.ToString} WHERE t.name = '{TableName}' AND c.name = '{oldColumnName}' AND i.Name LIKE '%{oldColumnName}%' AND i.Name LIKE '_WA%' AND rowcnt = 0")
            statByNameCommand.Connection = CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction.Connection
            statByNameCommand.Transaction = CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction
            Using statByNameDataReader As SqlDataReader = statByNameCommand.ExecuteReader()
              statByNameDataReader.Read()
              Dim statisticsNameOrdinal = statByNameDataReader.GetOrdinal("name")
              statisticName += statByNameDataReader.GetString(statisticsNameOrdinal)
            End Using
          End Using

          .OnPrint("Dropping Statistic " & statisticName & ".")
          Call New SQLCustomOperation().ExecuteCommand("DROP STATISTICS " & statisticName)
          .IncrementPossibleChanges()
          .IncrementActualChanges()
        End While


        ' Any remaining index or key on this column whose name contains the old column name stops
        ' the rename with an exception. The message asks for the object to be dropped by hand.
        If CsSqlScript.SelectCount(fromIndexJoins.ToString, $"WHERE t.name = '{TableName}' AND c.name = '{oldColumnName}' AND i.Name LIKE '%{oldColumnName}%'") > 0 Then
          Dim errorMessage = New StringBuilder
          errorMessage.AppendFormat("An Index or Primary Key exists who's name contains the column being renamed ({0}.{1}).", TableName, oldColumnName)
          errorMessage.AppendLine()
          errorMessage.AppendLine("Please Manually drop the Constraint from the Table.")
          Throw New Exception(errorMessage.ToString)
        End If

        ' Foreign keys are matched by name only. Any key owned by the table whose name contains
        ' the old column name throws, whatever columns it covers.
        If CsSqlScript.SelectCount("sysforeignkeys fk inner join sysobjects o on fk.constid = o.id", $"where fk.fkeyid = Object_ID('{TableName}') AND o.name LIKE '%{oldColumnName}%'") > 0 Then
          Dim errorMessage = New StringBuilder
          errorMessage.AppendFormat("A Foreign Key exists who's name contains the column being renamed ({0}.{1}).", TableName, oldColumnName)
          errorMessage.AppendLine()
          errorMessage.AppendLine("Please Manually drop the Constraint from the Table.")
          Throw New Exception(errorMessage.ToString)
        End If

        ' Runs before the column is renamed, because its lookup joins on the old column name. Once
        ' the column is renamed, the default would no longer be found.
        RenameDefaultConstraint(oldColumnName, newColumnName)

        If CsSqlScript.Exists("SELECT NULL FROM SysColumns WHERE ID = OBJECT_ID('" & TableName & "') AND Name = '" & oldColumnName & "'") Then
          .OnPrint("Renaming " & TableName & "." & oldColumnName & " to " & newColumnName & ".")
          ExecuteRenameColumnCommand(oldColumnName, newColumnName)
          .IncrementActualChanges()
        Else
          .OnPrint("SKIPPING: Renaming " & TableName & "." & oldColumnName & " to " & newColumnName & ". Reason: Doesn't Exist or Already Renamed.")
        End If
        .IncrementPossibleChanges()
      End With
    End Sub
    Private Sub RenameDefaultConstraint(oldColumnName As String, newColumnName As String)
      With CsSqlScript.CurrentlyRunningSqlScript

        Dim constraintExistsCommand = New StringBuilder
        constraintExistsCommand.AppendLine("SELECT NULL FROM")
        constraintExistsCommand.AppendLine("     sysobjects o INNER JOIN ")
        constraintExistsCommand.AppendLine("     syscolumns c ON o.id = c.cdefault INNER JOIN ")
        constraintExistsCommand.AppendLine("     sysobjects t ON c.id = t.id ")
        ' The default is renamed to DF_{table}_{new column}, the pattern
        ' GetSqlColumnDefinitionAsString uses when it creates defaults. For example, table Users
        ' with new column Email gives DF_Users_Email.
        constraintExistsCommand.AppendFormat("WHERE" & vbTab & "(o.xtype = 'D') AND (c.name = '{0}') AND (t.name = '{1}')", oldColumnName, TableName)
        If CsSqlScript.Exists(constraintExistsCommand.ToString) Then
          .OnPrint($"Renaming the Default Constraint on {TableName}.{oldColumnName} to DF_{TableName}_{newColumnName}.")
          ExecuteRenameDefaultConstraintCommand(oldColumnName, newColumnName)
          .IncrementActualChanges()
          .IncrementPossibleChanges()
        End If
      End With
    End Sub

    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------7
    ' Private Methods
    '---------------------------------------------------------------------------------------------------------------------------------------------------------------------------7
    Private Sub ExecuteCreateTableCommand()
      Dim createCommand = New StringBuilder
      createCommand.AppendFormat("CREATE TABLE [{0}] (", TableName)
      createCommand.AppendLine()
      ' Column definitions are joined with a comma and a line break. Aggregate has no seed, so a
      ' table with no defined columns throws InvalidOperationException before any SQL is sent.
      createCommand.Append(m_Columns.Select(Function(c) GetSqlColumnDefinitionAsString(c)).Aggregate(Function(agg, col) agg & "," & vbCrLf & col))

      If m_PrimaryKeyColumns.Any Then
        ' The key is nonclustered only if every key column is flagged NonClustered. A single
        ' clustered column makes the whole key clustered.
        Dim isNonClusteredPrimaryKey As Boolean = m_PrimaryKeyColumns.All(Function(c) c.NonClustered)
        createCommand.AppendLine(",")
        ' Example: key columns Id and Code on Users give "CONSTRAINT [PK_Users] PRIMARY KEY
        ' CLUSTERED ([Id] ASC,[Code] ASC) ON [PRIMARY]".
        createCommand.AppendFormat("  CONSTRAINT [PK_{0}] PRIMARY KEY {1}CLUSTERED (", TableName, If(isNonClusteredPrimaryKey, "NON", String.Empty))
        createCommand.Append(m_PrimaryKeyColumns.Select(Function(c) "[" & c.ColumnName & "] ASC").Aggregate(Function(agg, col) agg & "," & col))
        createCommand.Append(") ON [PRIMARY]")
      End If
      createCommand.AppendLine()
      createCommand.AppendLine(") ON [PRIMARY]")

      ExecuteCommand(createCommand.ToString)
    End Sub
    Private Sub ExecuteAddColumnCommand(column As SqlColumn)
      Dim addCommand = New StringBuilder
      addCommand.AppendFormat("ALTER TABLE [{0}] ADD {1}", TableName, GetSqlColumnDefinitionAsString(column))
      ExecuteCommand(addCommand.ToString)
    End Sub

    Private Sub ExecuteAddForeignKeyCommand()
      Dim fkCols As String = m_Columns.ToCommaSeperatedString(Function(c) "[" & c.ColumnName & "]")
      Dim refCols As String = m_ForeignKeyReferenceColumns.ToCommaSeperatedString(Function(c) "[" & c.ColumnName & "]")
      Dim addCommand = New StringBuilder()
      ' WITH CHECK makes SQL Server validate existing rows when the key is added. The statement
      ' fails if any row has no matching referenced value.
      addCommand.AppendFormat("ALTER TABLE [{0}] WITH CHECK ADD CONSTRAINT [{1}] ", TableName, GetForeignKeyName())
      addCommand.AppendFormat("FOREIGN KEY ({0}) REFERENCES [{1}] ({2})", fkCols, m_ForeignKeyReferenceTable, refCols)
      ExecuteCommand(addCommand.ToString)
    End Sub

    Private Sub ExecuteAlterColumnCommand(column As SqlColumn)
      Dim alterCommand = New StringBuilder
      alterCommand.AppendFormat("ALTER TABLE [{0}] ALTER COLUMN {1}", TableName, GetSqlColumnDefinitionAsString(column))
      ExecuteCommand(alterCommand.ToString)
    End Sub

    Private Sub ExecuteDropTableCommand()
      Dim dropCommand = New StringBuilder
      dropCommand.AppendFormat("DROP TABLE [{0}]", TableName)
      ExecuteCommand(dropCommand.ToString)
    End Sub

    Private Sub ExecuteDropColumnCommand(column As SqlColumn)
      Dim dropCommand = New StringBuilder
      dropCommand.AppendFormat("ALTER TABLE [{0}] DROP COLUMN [{1}]", TableName, column.ColumnName)
      ExecuteCommand(dropCommand.ToString)
    End Sub

    Private Sub ExecuteDropForeignKeyCommand(foreignKeyName As String)
      Dim dropCommand = New StringBuilder()
      dropCommand.AppendFormat("ALTER TABLE [{0}] DROP CONSTRAINT [{1}] ", TableName, foreignKeyName)
      ExecuteCommand(dropCommand.ToString)
    End Sub

    Private Sub ExecuteDropDefaultConstraintCommand(column As SqlColumn)
      Dim dropCommand = New StringBuilder
      ' The ALTER TABLE ... DROP CONSTRAINT text is built from the default's name found by the
      ' SELECT and run in the same batch. The caller runs this only after confirming such a
      ' default exists.
      dropCommand.AppendLine("DECLARE @sql nvarchar(255)")
      dropCommand.AppendFormat("SELECT @sql = 'Alter Table [{0}] DROP CONSTRAINT ' + o.[Name]", TableName)
      dropCommand.AppendLine()
      dropCommand.AppendLine("FROM     sysobjects o INNER JOIN ")
      dropCommand.AppendLine("     syscolumns c ON o.id = c.cdefault INNER JOIN ")
      dropCommand.AppendLine("     sysobjects t ON c.id = t.id ")
      dropCommand.AppendFormat("WHERE" & vbTab & "(o.xtype = 'D') AND (c.name = '{0}') AND (t.name = '{1}')", column.ColumnName, TableName)
      dropCommand.AppendLine()
      dropCommand.AppendLine("exec sp_executesql @sql")
      ExecuteCommand(dropCommand.ToString)
    End Sub

    Private Sub ExecuteRenameColumnCommand(oldColumnName As String, newColumnName As String)
      Dim renameCommand = New StringBuilder
      ' The batch starts with the procedure name and no EXEC. T-SQL allows this only because it is
      ' the first statement of the batch. Example: "sp_rename 'Users.Mail', 'Email'".
      renameCommand.AppendFormat("sp_rename '{0}.{1}', '{2}'", TableName, oldColumnName, newColumnName)
      ExecuteCommand(renameCommand.ToString)
    End Sub
    Private Sub ExecuteRenameDefaultConstraintCommand(oldColumnName As String, newColumnName As String)
      Dim renameCommand = New StringBuilder
      renameCommand.AppendLine("DECLARE @sql nvarchar(255)")
      ' The doubled quotes build a string literal that holds a second statement, e.g. "sp_rename
      ' 'DF_Users_Mail', 'DF_Users_Email'", which sp_executesql then runs. The default's current
      ' name is known only from the query, so it cannot be written into the text up front.
      renameCommand.AppendFormat("SELECT @sql = 'sp_rename ''' + o.[name] + ''', ''DF_{0}_{1}'''", TableName, newColumnName).AppendLine()
      renameCommand.AppendLine("FROM     sysobjects o INNER JOIN ")
      renameCommand.AppendLine("     syscolumns c ON o.id = c.cdefault INNER JOIN ")
      renameCommand.AppendLine("     sysobjects t ON c.id = t.id ")
      renameCommand.AppendFormat("WHERE" & vbTab & "(o.xtype = 'D') AND (t.name = '{0}') AND (c.name = '{1}')", TableName, oldColumnName).AppendLine()
      renameCommand.AppendLine("exec sp_executesql @sql")
      ExecuteCommand(renameCommand.ToString)
    End Sub

    Private Sub ExecuteCommand(commandString As String)
      Using nonQuerySqlCommand As New SqlCommand(commandString)
        nonQuerySqlCommand.Connection = CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction.Connection
        nonQuerySqlCommand.Transaction = CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction
        nonQuerySqlCommand.CommandTimeout = 300
        Try
          nonQuerySqlCommand.ExecuteNonQuery()
        Catch ex As Exception
          Dim errorMessage = ex.Message & vbNewLine &
                             "Command Text:" & vbNewLine & nonQuerySqlCommand.CommandText
          LogFile.EnterException("DatabaseSchemaManagement.SqlTable.Execute", ex, errorMessage)
          Throw New Exception(errorMessage)
        End Try
      End Using
    End Sub

    Private Function GetSqlColumnDefinitionAsString(sqlColumn As SqlColumn) As String
      ' The SqlDbType member name serves as the T-SQL type name, and T-SQL type names are
      ' case-insensitive, so "NVarChar" is accepted. Variant is mapped because its T-SQL name is
      ' sql_variant.
      Dim columnType As String = If(sqlColumn.SqlDbType = SqlDbType.Variant, "Sql_Variant", sqlColumn.SqlDbType.ToString())
      Dim queryText As New StringBuilder
      queryText.AppendFormat("[{0}] {1}", sqlColumn.ColumnName, columnType)
      If sqlColumn.ColumnLength.HasValue Or sqlColumn.ColumnDepth.HasValue Then
        queryText.Append(" (")
        If sqlColumn.ColumnLength.HasValue Then
          ' A length of -1 stands for max, e.g. NVarChar with length -1 gives "[Notes] NVarChar
          ' (max) NULL". Length 18 and depth 2 on Decimal give "Decimal (18, 2)".
          If sqlColumn.ColumnLength.Value = -1 Then
            queryText.Append("max")
          Else
            queryText.Append(sqlColumn.ColumnLength.Value)
          End If
        End If
        If sqlColumn.ColumnDepth.HasValue Then
          queryText.AppendFormat(", {0}", sqlColumn.ColumnDepth.Value)
        End If
        queryText.Append(")")
      End If
      ' IDENTITY is written only when both seed and increment are set; SetIdentity sets them
      ' together.
      If sqlColumn.IdentitySeed.HasValue And sqlColumn.IdentityIncrement.HasValue Then
        queryText.AppendFormat(" IDENTITY({0},{1})", sqlColumn.IdentitySeed.Value, sqlColumn.IdentityIncrement.Value)
      End If
      queryText.Append(If(sqlColumn.Nullable = NullableEnum.Null, " NULL", " NOT NULL"))
      If Not String.IsNullOrEmpty(sqlColumn.DefaultConstraintValue) Then
        ' Defaults are named DF_{table}_{column}, e.g. DF_Users_Status. RenameDefaultConstraint
        ' relies on the same pattern when it renames a column's default.
        Dim defaultConstraintName = $"DF_{TableName}_{sqlColumn.ColumnName}"
        queryText.AppendFormat(" CONSTRAINT [{0}] DEFAULT ({1})", defaultConstraintName, sqlColumn.DefaultConstraintValue)
      End If
      Return queryText.ToString
    End Function

    Private Function GetForeignKeyName() As String
      ' An explicit name wins. Otherwise the name is derived, e.g. table Orders referencing Users
      ' gives FK_Orders_Users.
      If Not String.IsNullOrEmpty(m_ForeignKeyName) Then Return m_ForeignKeyName
      Return String.Format("FK_{0}_{1}", TableName, m_ForeignKeyReferenceTable)
    End Function

    Private Function QueryForeignKeyName() As String
      Dim fromTable = New StringBuilder
      fromTable.Append("sysforeignkeys ")
      fromTable.Append("INNER JOIN sysobjects As FK_Table on fkeyid = FK_Table.id ")
      fromTable.Append("INNER JOIN sysobjects As Ref_Table on rkeyID = Ref_Table.id ")
      fromTable.Append("INNER JOIN sysobjects As FK_Details on constid = FK_Details.id ")
      Dim whereCondition = New StringBuilder
      whereCondition.AppendFormat("WHERE FK_Table.name = '{0}' and Ref_Table.Name = '{1}'", TableName, m_ForeignKeyReferenceTable)
      ' A name is returned only when exactly one foreign key links the two tables. Zero or several
      ' gives String.Empty.
      If CsSqlScript.SelectCount(fromTable.ToString, whereCondition.ToString) = 1 Then
        ' "FROM " is added here because Select places its second argument straight after the field
        ' list.
        Return CsSqlScript.Select(Of String)("FK_Details.name", "FROM " & fromTable.ToString & whereCondition.ToString)
      End If
      Return String.Empty
    End Function
  End Class

  Protected Class CreateUpdateDeleteEntry
    Public Sub New()
    End Sub
    Private m_PrimaryKeyValueDictionary As New Dictionary(Of String, Object)
    Private m_FieldValueDictionary As New Dictionary(Of String, Object)
    Private m_TableName As String
    Private m_WhereCondition As SqlWhereComponent

    Public Overridable Property TableName As String
      Get
        Return m_TableName
      End Get
      Set(value As String)
        ' Brackets are trimmed and added back once, so "Users" and "[Users]" both become
        ' "[Users]". The value must not be Nothing.
        m_TableName = "[" & value.Trim("["c, "]"c) & "]"
      End Set
    End Property

    Public Overridable Property EntryAlias As String
    Public Overridable Property CustomIntent As String
    Public Overridable Property CustomSkippedReason As String

    Public Sub AddField(columnName As String, value As Object, Optional isPrimaryKeyColumn As Boolean = False)
      ' Column names are kept without brackets because each name serves both as a column ("[Id]")
      ' and as a parameter ("@Id"). A name must therefore also be valid after "@".
      columnName = columnName.Trim("["c, "]"c)
      ' Nothing is stored as DBNull.Value. A SqlParameter whose Value is Nothing counts as not
      ' supplied and the command fails, while DBNull.Value sends SQL NULL.
      value = If(value, DBNull.Value)
      If isPrimaryKeyColumn Then
        ' Dictionary.Add throws if the same column name is added twice to the same dictionary.
        m_PrimaryKeyValueDictionary.Add(columnName, value)
      Else
        m_FieldValueDictionary.Add(columnName, value)
      End If
    End Sub

    Public Function AddWhere(condition As String) As SqlWhereComponent
      ' Only one where condition is allowed per entry; combine conditions with And/Or on the
      ' returned component. ClearWhere, run by DeleteEntry and UpdateEntry by default, allows a
      ' new one.
      If m_WhereCondition IsNot Nothing Then Throw New Exception("Cannot call AddWhere twice.")
      m_WhereCondition = Where(condition)
      Return m_WhereCondition
    End Function

    Public Function AddWhere(columnName As String, [operator] As Op, fieldValue As Object) As SqlWhereComponent
      If m_WhereCondition IsNot Nothing Then Throw New Exception("Cannot call AddWhere twice.")
      m_WhereCondition = Where(columnName, [operator], fieldValue)
      Return m_WhereCondition
    End Function

    Public Function AddWhere(columnName As String, nullOperator As NullOp) As SqlWhereComponent
      If m_WhereCondition IsNot Nothing Then Throw New Exception("Cannot call AddWhere twice.")
      m_WhereCondition = Where(columnName, nullOperator)
      Return m_WhereCondition
    End Function

    Public Function AddWhere(whereComponent As SqlWhereComponent) As SqlWhereComponent
      If m_WhereCondition IsNot Nothing Then Throw New Exception("Cannot call AddWhere twice.")
      m_WhereCondition = Where(whereComponent)
      Return m_WhereCondition
    End Function

    Public Function Where(condition As String) As SqlWhereComponent
      Return Where(New SqlWhereComponent(condition))
    End Function

    Public Function Where(columnName As String, [operator] As Op, fieldValue As Object) As SqlWhereComponent
      Return Where(New SqlWhereComponent(columnName, [operator], fieldValue))
    End Function

    Public Function Where(columnName As String, nullOperator As NullOp) As SqlWhereComponent
      Return Where(New SqlWhereComponent(columnName, nullOperator))
    End Function

    Public Function Where(whereComponent As SqlWhereComponent) As SqlWhereComponent
      ' The given component becomes the first child of a new one, with no joining keyword. The
      ' whole where clause then renders inside parentheses, and later And/Or calls on the returned
      ' object append after it.
      Return New SqlWhereComponent(whereComponent)
    End Function

    Public Class SqlWhereComponent
      Public Sub New(condition As String)
        m_Condition = condition
      End Sub

      Public Sub New(columnName As String, [operator] As Op, fieldValue As Object)
        m_ColumnName = "[" & columnName.Trim("["c, "]"c) & "]"
        m_Operator = [operator]
        m_FieldValue = fieldValue
      End Sub

      Public Sub New(columnName As String, nullOperator As NullOp)
        m_ColumnName = "[" & columnName.Trim("["c, "]"c) & "]"
        m_NullOperator = nullOperator
      End Sub

      Public Sub New(whereComponent As SqlWhereComponent)
        ' The empty key means no AND/OR is written before this first child.
        m_SubComponents.Add(New KeyValuePair(Of String, SqlWhereComponent)(String.Empty, whereComponent))
      End Sub

      Private m_SubComponents As New List(Of KeyValuePair(Of String, SqlWhereComponent))
      Private m_Condition As String
      Private m_ColumnName As String
      Private m_Operator As Op?
      Private m_NullOperator As NullOp?
      Private m_FieldValue As Object

      Public Function [And](condition As String) As SqlWhereComponent
        m_SubComponents.Add(New KeyValuePair(Of String, SqlWhereComponent)("AND", New SqlWhereComponent(condition)))
        Return Me
      End Function

      Public Function [And](columnName As String, [operator] As Op, fieldValue As Object) As SqlWhereComponent
        m_SubComponents.Add(New KeyValuePair(Of String, SqlWhereComponent)("AND", New SqlWhereComponent(columnName, [operator], fieldValue)))
        Return Me
      End Function

      Public Function [And](columnName As String, nullOperator As NullOp) As SqlWhereComponent
        m_SubComponents.Add(New KeyValuePair(Of String, SqlWhereComponent)("AND", New SqlWhereComponent(columnName, nullOperator)))
        Return Me
      End Function

      Public Function [And](whereComponent As SqlWhereComponent) As SqlWhereComponent
        m_SubComponents.Add(New KeyValuePair(Of String, SqlWhereComponent)("AND", whereComponent))
        Return Me
      End Function

      Public Function [Or](condition As String) As SqlWhereComponent
        m_SubComponents.Add(New KeyValuePair(Of String, SqlWhereComponent)("OR", New SqlWhereComponent(condition)))
        Return Me
      End Function

      Public Function [Or](columnName As String, [operator] As Op, fieldValue As Object) As SqlWhereComponent
        m_SubComponents.Add(New KeyValuePair(Of String, SqlWhereComponent)("OR", New SqlWhereComponent(columnName, [operator], fieldValue)))
        Return Me
      End Function

      Public Function [Or](columnName As String, nullOperator As NullOp) As SqlWhereComponent
        m_SubComponents.Add(New KeyValuePair(Of String, SqlWhereComponent)("OR", New SqlWhereComponent(columnName, nullOperator)))
        Return Me
      End Function

      Public Function [Or](whereComponent As SqlWhereComponent) As SqlWhereComponent
        m_SubComponents.Add(New KeyValuePair(Of String, SqlWhereComponent)("OR", whereComponent))
        Return Me
      End Function

      Public Sub AppendSqlCommandText(commandTextBuilder As StringBuilder, sqlCommand As SqlCommand, ByRef parameterIndex As Integer)
        If m_SubComponents.Any() Then commandTextBuilder.Append("(")
        If Not String.IsNullOrEmpty(m_Condition) Then
          commandTextBuilder.Append(m_Condition)
        ElseIf Not String.IsNullOrEmpty(m_ColumnName) Then
          commandTextBuilder.Append(m_ColumnName).Append(" ")
          If m_NullOperator.HasValue Then
            commandTextBuilder.Append(If(m_NullOperator.Value = NullOp.IsNull, "IS NULL", "IS NOT NULL"))
          ElseIf m_Operator.HasValue Then
            If m_Operator.Value = Op.E Then
              commandTextBuilder.Append(" = ")
            ElseIf m_Operator.Value = Op.NE Then
              commandTextBuilder.Append(" <> ")
            End If
            commandTextBuilder.Append("@WP").Append(parameterIndex.ToString)
            sqlCommand.Parameters.AddWithValue("@WP" & parameterIndex.ToString, m_FieldValue)
            parameterIndex += 1
          End If
        End If

        If m_SubComponents.Any() Then
          For Each component In m_SubComponents
            If Not String.IsNullOrEmpty(component.Key) Then
              commandTextBuilder.Append(" ").Append(component.Key).Append(" ")
            End If
            component.Value.AppendSqlCommandText(commandTextBuilder, sqlCommand, parameterIndex)
          Next
          commandTextBuilder.Append(")")
        End If
      End Sub
    End Class


    Public Function CreateEntry(Optional clearFields As Boolean = True) As Boolean
      Dim success As Boolean = False
      With CsSqlScript.CurrentlyRunningSqlScript
        Dim customIntent = Me.CustomIntent
        If String.IsNullOrEmpty(customIntent) Then
          customIntent = $"Creating '{Me.EntryAlias}' entry in the {Me.TableName.Trim("["c, "]"c)} table."
        End If
        If Me.IsPreConditionMet Then
          Dim fields = m_PrimaryKeyValueDictionary.Union(m_FieldValueDictionary).ToList()
          Dim primaryKeysConditionStrings = m_PrimaryKeyValueDictionary.Select(Function(kvp) "[" & kvp.Key & "] = @" & kvp.Key)
          ' Aggregate has no seed, so an entry with no primary key field throws
          ' InvalidOperationException; CreateEntry needs at least one key column. Two keys give
          ' "[A] = @A AND [B] = @B".
          Dim primaryKeysConditionString = primaryKeysConditionStrings.Aggregate(Function(agg, inc) agg & " AND " & inc)
          'Check if record exists, if so skip.
          Dim commandTextBuilder = New StringBuilder(256)
          ' The same @-parameters feed both the existence test and the INSERT. For key Id and
          ' field Name the text is "IF NOT EXISTS (SELECT NULL FROM [Users] WHERE [Id] = @Id)",
          ' then "INSERT INTO [Users] ([Id], [Name])" and "VALUES (@Id, @Name)". Key columns come
          ' first in the column list.
          commandTextBuilder.Append($"IF NOT EXISTS (SELECT NULL FROM {Me.TableName} WHERE {primaryKeysConditionString})").AppendLine()
          commandTextBuilder.Append($"INSERT INTO {Me.TableName} (").Append(fields.ToCommaSeperatedString(Function(kvp) "[" & kvp.Key & "]")).AppendLine(")")
          commandTextBuilder.Append("VALUES (").Append(fields.ToCommaSeperatedString(Function(kvp) "@" & kvp.Key)).AppendLine(")")
          Using insertEntryCommand As New SqlCommand()
            insertEntryCommand.Connection = CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction.Connection
            insertEntryCommand.Transaction = CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction
            insertEntryCommand.CommandText = commandTextBuilder.ToString()
            fields.ForEach(Sub(kvp) insertEntryCommand.Parameters.AddWithValue("@" & kvp.Key, kvp.Value))
            ' When the row already exists the INSERT does not run and no rows are reported as
            ' affected. Success is then False and the entry is logged as skipped.
            success = insertEntryCommand.ExecuteNonQuery > 0
          End Using

          If success Then
            .IncrementActualChanges()
          Else
            ' The reason is CustomSkippedReason when set, otherwise "Already exists".
            customIntent = $"SKIPPING: {customIntent} REASON: {Me.CustomSkippedReason}{If(Me.CustomSkippedReason Is Nothing, "Already exists", "")}."
          End If
        Else
          customIntent = $"SKIPPING: {customIntent} REASON: Pre-condition not met."
        End If
        ' Possible changes are counted on every call, including skips and unmet pre-conditions.
        ' The totals therefore compare changes made against changes that could have been made.
        .IncrementPossibleChanges()
        .OnPrint(customIntent)
        ' Fields are cleared by default so the same entry object can be refilled for the next row.
        ' Passing False keeps them for a repeat call.
        If clearFields Then Me.ClearFields()
        Return success
      End With
    End Function
    Public Function DeleteEntry(Optional clearFields As Boolean = True, Optional clearWhere As Boolean = True) As Boolean
      Dim success As Boolean = False
      With CsSqlScript.CurrentlyRunningSqlScript
        Dim customIntent = Me.CustomIntent
        If String.IsNullOrEmpty(customIntent) Then
          customIntent = $"Deleting '{Me.EntryAlias}' entry from the {Me.TableName.Trim("["c, "]"c)} table."
        End If
        If Me.IsPreConditionMet Then
          'Construct Command Text.
          Dim commandTextBuilder = New StringBuilder(256)
          commandTextBuilder.Append("DELETE FROM ").AppendLine(Me.TableName)

          Using deleteEntryCommand As New SqlCommand()
            deleteEntryCommand.Connection = CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction.Connection
            deleteEntryCommand.Transaction = CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction

            ' Without AddWhere no WHERE clause is written, and the DELETE removes every row of the
            ' table.
            If m_WhereCondition IsNot Nothing Then
              commandTextBuilder.Append("WHERE ")
              ' Where parameters are numbered from 0 for each command.
              m_WhereCondition.AppendSqlCommandText(commandTextBuilder, deleteEntryCommand, 0)
              commandTextBuilder.AppendLine()
            End If
            deleteEntryCommand.CommandText = commandTextBuilder.ToString()
            ' Zero deleted rows is reported as a skip, not an error. The reason is "Condition not
            ' met" unless CustomSkippedReason is set.
            success = deleteEntryCommand.ExecuteNonQuery > 0
          End Using

          If success Then
            .IncrementActualChanges()
          Else
            customIntent = $"SKIPPING: {customIntent} REASON: {Me.CustomSkippedReason}{If(Me.CustomSkippedReason Is Nothing, "Condition not met", "")}."
          End If
        Else
          customIntent = $"SKIPPING: {customIntent} REASON: Pre-condition not met."
        End If
        .IncrementPossibleChanges()
        .OnPrint(customIntent)
        If clearFields Then Me.ClearFields()
        If clearWhere Then Me.ClearWhere()
        Return success
      End With
    End Function
    Public Function UpdateEntry(Optional clearFields As Boolean = True, Optional clearWhere As Boolean = True) As Boolean
      Dim success As Boolean = False
      With CsSqlScript.CurrentlyRunningSqlScript
        Dim customIntent = Me.CustomIntent
        If String.IsNullOrEmpty(customIntent) Then
          customIntent = $"Updating '{Me.EntryAlias}' entry in the {Me.TableName.Trim("["c, "]"c)} table."
        End If
        If Me.IsPreConditionMet Then
          Dim fields = m_PrimaryKeyValueDictionary.Union(m_FieldValueDictionary).ToList()
          'Construct Command Text.
          Dim commandTextBuilder = New StringBuilder(256)
          commandTextBuilder.Append($"UPDATE ").AppendLine(Me.TableName)
          ' The SET list includes the primary key fields as well as ordinary fields. Rows are
          ' chosen by the where condition, not by the key values.
          commandTextBuilder.Append($"SET ").AppendLine(fields.ToCommaSeperatedString(Function(kvp) "[" & kvp.Key & "] = @" & kvp.Key))

          Using updateEntryCommand As New SqlCommand()
            updateEntryCommand.Connection = CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction.Connection
            updateEntryCommand.Transaction = CsSqlScript.CurrentlyRunningSqlScript.DatabaseSqlTransaction

            ' Without AddWhere the UPDATE applies to every row of the table.
            If m_WhereCondition IsNot Nothing Then
              commandTextBuilder.Append("WHERE ")
              m_WhereCondition.AppendSqlCommandText(commandTextBuilder, updateEntryCommand, 0)
              commandTextBuilder.AppendLine()
            End If

            ' Field parameters are named after their columns (@Name) and where parameters are
            ' @WP0, @WP1 and so on, so both sets sit on one command.
            fields.ForEach(Sub(kvp) updateEntryCommand.Parameters.AddWithValue("@" & kvp.Key, kvp.Value))
            updateEntryCommand.CommandText = commandTextBuilder.ToString()
            success = updateEntryCommand.ExecuteNonQuery > 0
          End Using

          If success Then
            .IncrementActualChanges()
          Else
            customIntent = $"SKIPPING: {customIntent} REASON: {Me.CustomSkippedReason}{If(Me.CustomSkippedReason Is Nothing, "Condition not met", "")}."
          End If
        Else
          customIntent = $"SKIPPING: {customIntent} REASON: Pre-condition not met."
        End If
        .IncrementPossibleChanges()
        .OnPrint(customIntent)
        If clearFields Then Me.ClearFields()
        If clearWhere Then Me.ClearWhere()
        Return success
      End With
    End Function

    Private Function GetWhereSqlCommandText(sqlCommand As SqlCommand) As String
      If m_WhereCondition Is Nothing Then Return String.Empty
      Dim whereTextBuilder = New StringBuilder(128)
      whereTextBuilder.Append("WHERE ")
      m_WhereCondition.AppendSqlCommandText(whereTextBuilder, sqlCommand, 0)
      Return whereTextBuilder.ToString()
    End Function


    Private Sub ClearFields()
      m_FieldValueDictionary.Clear()
      m_PrimaryKeyValueDictionary.Clear()
    End Sub

    Private Sub ClearWhere()
      m_WhereCondition = Nothing
    End Sub

    Private Property IsPreConditionMet As Boolean = True


  End Class

End Class
