' Runs a fluent SQL Server schema-migration toolkit: a script subclass defines tables, columns,
' keys and row changes in memory, and each operation first probes the system catalogs, then either
' runs its DDL or DML or prints a SKIPPING line. Helper objects derived from SqlSupportBase keep a
' reference to the owning script and send their commands through its DatabaseSqlTransaction, so
' that transaction must be open before any helper is used. SqlTable gathers SqlColumn,
' SqlPrimaryKey and SqlForeignKey definitions until a bulk action such as CreateTable, AddColumns,
' AlterColumns, DropColumns or DropTable consumes them and clears them. Row builders collect
' parameterised values and run only when Commit is called. Operations bump the script's
' possible-change counter and, when they actually execute, its actual-change counter.
Imports System.Text
Imports System.Data.SqlClient

Partial Public MustInherit Class CsSqlScriptV2
    Inherits CsSqlScriptBase


    ''' <summary>
    ''' Read by SqlTable.Schema whenever a table was given no schema of its own, so one override
    ''' sets the schema for every unqualified table in the script.
    ''' </summary>
    Protected MustOverride ReadOnly Property DefaultSchema As String

#Region " Protected Methods "

    ''' <summary>
    ''' Each call returns a new, independent SqlTable bound to this script. Its schema stays unset,
    ''' so the DefaultSchema fallback applies when the name is rendered.
    ''' </summary>
    Protected Function DefineTable(tableName As String) As SqlTable
        Return New SqlTable(Me) With {.TableName = tableName}
    End Function

    Protected Function DefineTable(schemaName As String, tableName As String) As SqlTable
        Return New SqlTable(Me) With {.Schema = schemaName, .TableName = tableName}
    End Function

    ''' <summary>
    ''' Builds exactly the same object as DefineTable. The two names only let a call site show
    ''' whether the table is being shaped or merely pointed at.
    ''' </summary>
    Protected Function ReferenceTable(tableName As String) As SqlTable
        Return New SqlTable(Me) With {.TableName = tableName}
    End Function

    Protected Function ReferenceTable(schemaName As String, tableName As String) As SqlTable
        Return New SqlTable(Me) With {.Schema = schemaName, .TableName = tableName}
    End Function

    ''' <summary>
    ''' Creates a throwaway table and registers a column on it that has only a name and no
    ''' SqlDbType. The result works for Exists checks and as a foreign-key target, but reading its
    ''' SqlDbType, for example through GetSqlDefinition, throws.
    ''' </summary>
    Protected Function ReferenceTableColumn(tableName As String, columnName As String) As SqlColumn
        Return New SqlTable(Me) With {.TableName = tableName}.GetColumn(columnName)
    End Function

    Protected Function ReferenceTableColumn(schemaName As String, tableName As String, columnName As String) As SqlColumn
        Return New SqlTable(Me) With {.Schema = schemaName, .TableName = tableName}.GetColumn(columnName)
    End Function

    ''' <summary>
    ''' Runs the query inside the script's transaction and returns True as soon as the reader has at
    ''' least one row; the row's values are ignored. That is why callers pass "SELECT NULL ..."
    ''' queries.
    ''' </summary>
    Protected Function Exists(condition As String) As Boolean
        Using cmd As New SqlCommand(condition, DatabaseSqlTransaction.Connection, DatabaseSqlTransaction)
            Using rdr As SqlDataReader = cmd.ExecuteReader
                Return rdr.HasRows
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Builds "SELECT {selectField} {fromTableWhereCondition}", so the second argument must begin
    ''' with FROM. ExecuteScalar returns the first column of the first row. When no row comes back,
    ''' or the value is DBNull, the result is Nothing, which means the default (0 or False) when T
    ''' is a value type. DirectCast needs the exact runtime type, for example String for a sysname
    ''' column.
    ''' </summary>
    Protected Function [Select](Of T)(selectField As String, fromTableWhereCondition As String) As T
        Using cmd As New SqlCommand($"SELECT {selectField} {fromTableWhereCondition}")
            cmd.Connection = DatabaseSqlTransaction.Connection
            cmd.Transaction = DatabaseSqlTransaction
            Dim result As Object = cmd.ExecuteScalar
            Return If(result IsNot Nothing AndAlso result IsNot DBNull.Value, DirectCast(result, T), Nothing)
        End Using
    End Function

    ''' <summary>
    ''' The table name and the optional clause are pasted in verbatim, and the clause must carry its
    ''' own WHERE keyword. Example: SelectCount("Test_Domain", "WHERE DomainNumber = 0") sends
    ''' "SELECT Count(*) FROM Test_Domain WHERE DomainNumber = 0". COUNT(*) comes back as an Int32,
    ''' so the DirectCast to Integer succeeds.
    ''' </summary>
    Protected Function SelectCount(tableName As String, Optional whereCondition As String = Nothing) As Integer
        Using cmd As New SqlCommand($"SELECT Count(*) FROM {tableName} {whereCondition}", DatabaseSqlTransaction.Connection, DatabaseSqlTransaction)
            Return DirectCast(cmd.ExecuteScalar, Integer)
        End Using
    End Function

#End Region

#Region " Base Classes "

    ''' <summary>
    ''' One column definition that is built fluently: each Set* method returns Me. AddColumn,
    ''' AlterColumn and DropColumn run only after an existence check, so a script that calls them
    ''' can be re-run.
    ''' </summary>
    <DebuggerDisplay("ColumnName = {ColumnName}, SqlDbType = {SqlDbType}")>
    Protected Class SqlColumn
        Inherits SqlSupportBase

        ''' <summary>
        ''' Chooses how GetSqlDefinition renders the default constraint: inline for ADD, or as a
        ''' separate statement for ALTER COLUMN.
        ''' </summary>
        Public Enum ColumnOperationEnum
            AddColumn
            AlterColumn
        End Enum

#Region " Public Properties "

        ''' <summary>
        ''' Rendered as the second number in the type's parentheses; the decimal helper stores the
        ''' scale here.
        ''' </summary>
        Public Property ColumnDepth As Integer?

        ''' <summary>
        ''' Rendered as the first number in the parentheses; -1 becomes "max".
        ''' </summary>
        Public Property ColumnLength As Integer?

        Private m_ColumnName As String
        Public Property ColumnName As String
            Get
                Return m_ColumnName
            End Get
            Set(value As String)
                ' Names are stored bare because every generated statement adds its own square
                ' brackets, and a pre-bracketed name would end up double-bracketed.
                If value.StartsWithOrEndsWithSquareBrackets Then Throw New ArgumentException("ColumnName cannot start or end with square brackets.")
                m_ColumnName = value
            End Set
        End Property
        ''' <summary>
        ''' Raw SQL expression placed inside DEFAULT (...) as written, for example "1" or "0".
        ''' String defaults therefore need their own quotes.
        ''' </summary>
        Public Property DefaultConstraintValue As String
        ''' <summary>
        ''' When True, AlterColumn first drops whatever default constraint is on the column before
        ''' it issues ALTER COLUMN.
        ''' </summary>
        Public Property DropDefaultConstraintValue As Boolean
        Private m_IdentityIncrement As Integer? = Nothing
        ''' <summary>
        ''' Set only through SetIdentity, which assigns the seed and the increment together.
        ''' </summary>
        Public ReadOnly Property IdentityIncrement As Integer?
            <DebuggerStepThrough()>
            Get
                Return m_IdentityIncrement
            End Get
        End Property
        Private m_IdentitySeed As Integer? = Nothing
        Public ReadOnly Property IdentitySeed As Integer?
            <DebuggerStepThrough()>
            Get
                Return m_IdentitySeed
            End Get
        End Property
        Private m_Nullable As Boolean
        Public Property Nullable As Boolean
            Get
                ' Sparse forces the reported value to True, because SQL Server only accepts SPARSE
                ' on nullable columns. Setting Nullable to False on a sparse column therefore
                ' changes nothing in the generated SQL.
                Return m_Nullable Or Sparse
            End Get
            Set(value As Boolean)
                m_Nullable = value
            End Set
        End Property
        Private m_ParentTable As SqlTable
        Public ReadOnly Property ParentTable As SqlTable
            <DebuggerStepThrough()>
            Get
                Return m_ParentTable
            End Get
        End Property
        Private m_SqlDbType As SqlDbType? = Nothing
        Public Property SqlDbType As SqlDbType
            <DebuggerStepThrough()>
            Get
                ' Columns created by name only, through GetColumn, ReferenceTableColumn,
                ' DropColumn or the primary-key list, never set a type. Reading this property on
                ' them throws, and GetSqlDefinition is the place that reads it.
                If m_SqlDbType.HasValue = False Then Throw New Exception(ColumnName & " has not been initialised. SqlDbType is not specified.")
                Return m_SqlDbType.Value
            End Get
            <DebuggerStepThrough()>
            Set(value As SqlDbType)
                m_SqlDbType = value
            End Set
        End Property

        Public Property Sparse As Boolean

#End Region

        Public Sub New(parentTable As SqlTable, columnName As String)
            ' The column shares its table's script and therefore the same transaction and
            ' counters.
            MyBase.New(parentTable.ExecutingScript)
            m_ParentTable = parentTable
            ' Assigned through the property so that the bracket check runs at construction.
            Me.ColumnName = columnName
        End Sub

        Public Sub New(parentTable As SqlTable, columnName As String, type As SqlDbType)
            Me.New(parentTable, columnName)
            Me.SqlDbType = type
        End Sub

#Region " Public Methods "

        Public Function AddColumn() As Boolean
            ' Passes False as the expected existence, so the ALTER TABLE ... ADD runs only while
            ' the column is missing; a second run prints SKIPPING. Any default constraint is
            ' included inline in the same statement.
            Return PerformSqlAction(Sub() ExecuteCommand(
           $"ALTER TABLE {ParentTable.SchemaTableWithBrackets} ADD {GetSqlDefinition(ColumnOperationEnum.AddColumn)}"), "Adding", False)
        End Function


        Public Function AlterColumn() As Boolean
            ' Runs only when the column already exists. The old default is dropped first, when
            ' asked, because the definition for AlterColumn appends its own ADD CONSTRAINT with
            ' the same DF_ name. That constraint would clash if the old one were still there.
            Return PerformSqlAction(
                Sub()
                    If DropDefaultConstraintValue = True Then ExecuteDropDefaultConstraintCommand()
                    ExecuteCommand($"ALTER TABLE {ParentTable.SchemaTableWithBrackets} ALTER COLUMN {GetSqlDefinition(ColumnOperationEnum.AlterColumn)}")
                End Sub,
               "Altering", True)
        End Function

        Public Function DropColumn() As Boolean
            Return PerformSqlAction(
                Sub()
                    ' SQL Server will not drop a column that still has a default constraint, so
                    ' any default is looked up and removed before DROP COLUMN. That removal is
                    ' counted as its own possible and actual change.
                    Dim str As New StringBuilder(512)
                    With str
                        .AppendLine("SELECT NULL")
                        .AppendLine("FROM Sys.Default_Constraints As d")
                        .AppendLine("     JOIN Sys.Columns As c On d.Parent_Object_Id = c.Object_Id AND d.Parent_Column_Id = c.Column_Id")
                        .AppendLine("WHERE d.Parent_Object_Id = OBJECT_ID(N'<Table>', N'U') AND")
                        .AppendLine("      c.Name = '<ColumnName>'")
                        ' The placeholders are filled by plain text substitution. The column name
                        ' lands inside single quotes and the table inside N'...', so the catalog
                        ' lookup is scoped to this one table.
                        .Replace("<Table>", ParentTable.SchemaTableWithBrackets)
                        .Replace("<ColumnName>", ColumnName)

                        If ExecutingScript.Exists(str.ToString) Then
                            ExecutingScript.OnPrint($"Dropping the Default Constraint on the {ColumnName} column from the {ParentTable.SchemaTableWithoutBrackets} table.")
                            ExecuteDropDefaultConstraintCommand()
                            ExecutingScript.IncrementPossibleChanges()
                            ExecutingScript.IncrementActualChanges()
                        End If
                    End With
                    ' Runs whether or not a default was found, because PerformSqlAction has
                    ' already confirmed that the column exists.
                    ExecuteCommand($"ALTER TABLE {ParentTable.SchemaTableWithBrackets} DROP COLUMN [{ColumnName}]")
                End Sub,
               "Dropping", True)
        End Function

        ''' <summary>
        ''' The fluent setters below only record state; nothing touches the database until a table
        ''' operation consumes the column.
        ''' </summary>
        Public Function SetDefaultConstraintValue(defaultConstraintValue As String) As SqlColumn
            Me.DefaultConstraintValue = defaultConstraintValue
            Return Me
        End Function

        Public Function SetDropDefaultConstraintValue(Optional dropDefaultConstraint As Boolean = True) As SqlColumn
            DropDefaultConstraintValue = dropDefaultConstraint
            Return Me
        End Function

        ''' <summary>
        ''' The parent table groups this column into a new or existing SqlForeignKey. The constraint
        ''' itself is created later by AddColumns, CreateTable or AddForeignKeys.
        ''' </summary>
        Public Function SetForeignKey(referencedColumn As SqlColumn,
                                      Optional foreignKeyDeleteRule As SqlForeignKey.ForeignKeyDeleteRuleEnum = SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction,
                                      Optional foreignKeyName As String = Nothing) As SqlColumn
            ParentTable.DefineForeignKey(Me, referencedColumn, foreignKeyDeleteRule, foreignKeyName)
            Return Me
        End Function

        ''' <summary>
        ''' Both values are needed; GetSqlDefinition emits IDENTITY(seed, increment) only when both
        ''' are present.
        ''' </summary>
        Public Function SetIdentity(identitySeed As Integer, identityIncrement As Integer) As SqlColumn
            m_IdentitySeed = identitySeed
            m_IdentityIncrement = identityIncrement
            Return Me
        End Function

        Public Function SetNullable(Optional setAsNullable As Boolean = True) As SqlColumn
            Nullable = setAsNullable
            Return Me
        End Function

        ''' <summary>
        ''' Position Nothing places the column after the highest position already used in the key.
        ''' The key stores only this column's name and the sort order.
        ''' </summary>
        Public Function SetPrimaryKey(Optional position As Integer? = Nothing,
                                      Optional order As SortOrder = SortOrder.Ascending) As SqlColumn
            ParentTable.DefinePrimaryKeyColumn(Me, position, order)
            Return Me
        End Function

        Public Function SetSparse(Optional setAsSparse As Boolean = True) As SqlColumn
            Sparse = setAsSparse
            Return Me
        End Function


#End Region

#Region " Friend Methods "

        Public Function Exists() As Boolean
            ' Placeholders are replaced textually. The table goes inside OBJECT_ID with type 'U',
            ' so only user tables match, and the column name goes into an N'' literal.
            Dim str As New StringBuilder("SELECT NULL FROM Sys.Columns WHERE object_id = OBJECT_ID(N'<Table>', N'U') AND Name = N'<ColumnName>'", 128)
            str.Replace("<Table>", ParentTable.SchemaTableWithBrackets)
            str.Replace("<ColumnName>", ColumnName)
            Return ExecutingScript.Exists(str.ToString())
        End Function

        ''' <summary>
        ''' Fills a fixed template piece by piece; parts that do not apply become empty, and only
        ''' the outer whitespace is trimmed. Example: DefineNVarCharColumn("Name", 50) yields
        ''' "[Name] NVarChar (50)" followed by several spaces and "NOT NULL". The extra inner spaces
        ''' do no harm to the SQL.
        ''' </summary>
        Public Function GetSqlDefinition(columnOperation As ColumnOperationEnum) As String
            Dim str As New StringBuilder(64)
            str.Append("[<ColumnName>] <SqlDbType> <LengthAndDepth> <IdentitySeed> <Sparse> <Nullable> <DefaultConstraint>")
            str.Replace("<ColumnName>", ColumnName)
            ' The enum name Variant is not a T-SQL type, so the text Sql_Variant is used instead.
            ' The other names used here, such as BigInt, NVarChar, UniqueIdentifier and Xml, match
            ' T-SQL type names, which are case-insensitive.
            str.Replace("<SqlDbType>", If(SqlDbType <> SqlDbType.Variant, SqlDbType.ToString, "Sql_Variant"))

            Dim columnLengths As New List(Of String)
            ' Example: DefineNVarCharColumn("String1", -1) renders as NVarChar (max).
            If ColumnLength.HasValue Then columnLengths.Add(If(ColumnLength = -1, "max", ColumnLength.Value.ToString))
            ' Example: a decimal with precision 18 and scale 2 renders as "(18,2)". A depth with
            ' no length renders as "(2)".
            If ColumnDepth.HasValue Then columnLengths.Add(ColumnDepth.Value.ToString)
            str.Replace("<LengthAndDepth>", If(columnLengths.Any, "(" & String.Join(",", columnLengths) & ")", Nothing))

            ' Uses a non-short-circuit And, which is harmless here because both operands are
            ' simple HasValue reads.
            str.Replace("<IdentitySeed>", If(IdentitySeed.HasValue And IdentityIncrement.HasValue, $"IDENTITY({IdentitySeed.Value}, {IdentityIncrement.Value})", Nothing))
            str.Replace("<Nullable>", If(Nullable, "NULL", "NOT NULL"))
            str.Replace("<Sparse>", If(Sparse, "SPARSE", Nothing))

            Dim defaultConstraint As String = Nothing
            If String.IsNullOrWhiteSpace(DefaultConstraintValue) = False Then
                ' The name is built from the table and column names without the schema, for
                ' example DF_Test_Domain_Active. RenameDefaultConstraint follows the same pattern.
                Dim defaultConstraintName = $"DF_{ParentTable.TableName}_{ColumnName}"
                If columnOperation = ColumnOperationEnum.AddColumn Then
                    ' For ADD, the constraint is part of the column definition itself.
                    defaultConstraint = $"CONSTRAINT [{defaultConstraintName}] DEFAULT ({DefaultConstraintValue})"
                ElseIf columnOperation = ColumnOperationEnum.AlterColumn Then
                    ' ALTER COLUMN cannot carry a DEFAULT, so a second statement is chained after
                    ' ";" and both run in one batch. Example: "...ALTER COLUMN [Active] Bit NOT
                    ' NULL ;" followed by "ALTER TABLE [s].[T] ADD CONSTRAINT [DF_T_Active]
                    ' DEFAULT (1) For [Active]".
                    defaultConstraint = ";" & vbCrLf & $"ALTER TABLE {ParentTable.SchemaTableWithBrackets} ADD CONSTRAINT [{defaultConstraintName}] DEFAULT ({DefaultConstraintValue}) For [{ColumnName}]"
                End If
            End If
            str.Replace("<DefaultConstraint>", defaultConstraint)
            ' The Trim removes the trailing spaces left by empty placeholders at the end of the
            ' template.
            Return str.ToString.Trim
        End Function

        Private Sub ExecuteDropDefaultConstraintCommand()
            Dim str As New StringBuilder(512)
            With str
                .AppendLine("DECLARE @sql nvarchar(255)")
                .AppendLine("SELECT @sql = 'Alter Table <Table> DROP CONSTRAINT ' + d.[Name]")
                .AppendLine("FROM Sys.Default_Constraints As d")
                .AppendLine("     JOIN Sys.Columns As c On d.Parent_Object_Id = c.Object_Id AND d.Parent_Column_Id = c.Column_Id")
                .AppendLine("WHERE d.Parent_Object_Id = OBJECT_ID(N'<Table>', N'U') AND")
                .AppendLine("      c.Name = '<ColumnName>'")
                .AppendLine("exec sp_executesql @sql")

                .Replace("<Table>", ParentTable.SchemaTableWithBrackets)
                .Replace("<ColumnName>", ColumnName)
            End With
            ExecuteCommand(str.ToString)
            ' The message is printed after the command has run, so it appears only when the drop
            ' succeeded.
            ExecutingScript.OnPrint($"Dropping the Default Constraint for {ParentTable.SchemaTableWithoutBrackets}.{ColumnName}")
            str = Nothing
        End Sub

        Private Function PerformSqlAction(actionToPerform As Action, actionVerb As String, columnShouldExistInTable As Boolean) As Boolean
            ' Example message: "Adding the <schema>.Test_Code.String2 column."
            Dim action As String = actionVerb & " the " & ParentTable.SchemaTableWithoutBrackets & "." & ColumnName & " column."
            ' True when the live state matches what the action needs. AddColumn passes False, so a
            ' missing column gives False = False, which is True, and the action runs. AlterColumn
            ' and DropColumn pass True, so they run only on an existing column.
            Dim hasBeenExecuted As Boolean = Me.Exists() = columnShouldExistInTable
            If hasBeenExecuted Then
                ExecutingScript.OnPrint(action)
                actionToPerform.Invoke()
                ExecutingScript.IncrementActualChanges()
            Else
                ExecutingScript.OnPrint("SKIPPING: " & action)
            End If
            ' Counted every time, including skips, while the actual-change count rises only when
            ' the action ran. Returning the flag lets ActionColumns report which columns changed.
            ExecutingScript.IncrementPossibleChanges()
            Return hasBeenExecuted
        End Function

#End Region

    End Class

    ''' <summary>
    ''' A table definition that accumulates pending columns, a primary key and foreign keys. Every
    ''' bulk operation clears them afterwards, so one instance can be reused for several batches
    ''' while its schema and name stay the same.
    ''' </summary>
    <DebuggerDisplay("TableName = {TableName}")>
    Protected Class SqlTable
        Inherits SqlSupportBase

#Region " Private Variables "

        ''' <summary>
        ''' Definition order is the column order in CREATE TABLE and the order in which AddColumns,
        ''' AlterColumns and DropColumns visit the columns.
        ''' </summary>
        Private m_Columns As New List(Of SqlColumn)
        ''' <summary>
        ''' Filled by DefineForeignKey; several columns may share one entry when they form a
        ''' composite key.
        ''' </summary>
        Private m_ForeignKeys As New List(Of SqlForeignKey)
        Private m_Schema As String
        Private m_TableName As String

#End Region

        Public Sub New(executingScript As CsSqlScriptV2)
            MyBase.New(executingScript)
        End Sub

#Region " Public Properties "

        Public Property Schema As String
            Get
                ' An empty string counts as unset, just like Nothing, so both fall back to the
                ' script's DefaultSchema.
                If String.IsNullOrEmpty(m_Schema) = False Then Return m_Schema
                Return ExecutingScript.DefaultSchema
            End Get
            Set(value As String)
                If value.StartsWithOrEndsWithSquareBrackets Then Throw New ArgumentException("Schema cannot start or end with square brackets.")
                m_Schema = value
            End Set
        End Property

        Public ReadOnly Property SchemaTableWithBrackets As String
            Get
                ' Used wherever a statement or OBJECT_ID needs the quoted two-part name.
                Return $"[{Schema}].[{TableName}]"
            End Get
        End Property

        Public ReadOnly Property SchemaTableWithoutBrackets As String
            Get
                ' Used only in printed messages.
                Return $"{Schema}.{TableName}"
            End Get
        End Property

        Public Property TableName As String
            <DebuggerStepThrough()>
            Get
                Return m_TableName
            End Get
            Set(value As String)
                If value.StartsWithOrEndsWithSquareBrackets Then Throw New ArgumentException("TableName cannot start or end with square braces.")
                m_TableName = value
            End Set
        End Property

        Private m_PrimaryKey As SqlPrimaryKey
        Public ReadOnly Property PrimaryKey As SqlPrimaryKey
            Get
                ' Created lazily. ClearTableInformation sets it back to Nothing, so the next
                ' access starts a fresh empty key.
                If m_PrimaryKey Is Nothing Then m_PrimaryKey = New SqlPrimaryKey(Me)
                Return m_PrimaryKey
            End Get
        End Property

#End Region

#Region " Friend Methods "

        ''' <summary>
        ''' A foreign key is added right after the last defined column that it involves, so all of
        ''' its defined columns exist by then. This runs whether or not the columns were newly
        ''' added, and AddForeignKey skips keys that already exist. Keys that touch none of the
        ''' defined columns are not added here.
        ''' </summary>
        Public Function AddColumns() As List(Of SqlColumn)
            ' ActionColumns enumerates this lambda once per column, in definition order, so a
            ' foreign key's last column is reached only after its earlier columns have been added.
            Return ActionColumns(Function(c)
                                     Dim result As Boolean = c.AddColumn()
                                     ' Picks the keys that reference this column and that
                                     ' reference no column later in the list. Example: key X spans
                                     ' A then B. After A, B is still to come, so X waits; after B,
                                     ' X is added.
                                     m_ForeignKeys.Where(Function(fk) fk.ReferencesColumn(c) AndAlso Not m_Columns.Skip(m_Columns.IndexOf(c) + 1).Any(AddressOf fk.ReferencesColumn)).ToList.ForEach(Sub(fk) fk.AddForeignKey())
                                     Return result
                                 End Function)
        End Function

        Public Sub AddForeignKeys()
            ' Adds every pending key. Each key checks the database itself, so existing keys are
            ' skipped rather than re-created.
            m_ForeignKeys.ForEach(Sub(fk) fk.AddForeignKey())
        End Sub

#End Region

#Region " Public Methods "

        Public Function AlterColumns() As List(Of SqlColumn)
            ' Returns the columns that existed and were altered; missing columns are skipped and
            ' left out of the result.
            Return ActionColumns(Function(c) c.AlterColumn)
        End Function

        ''' <summary>
        ''' Schema and TableName survive, so the same object can define the next batch for the same
        ''' table.
        ''' </summary>
        Public Sub ClearTableInformation()
            m_Columns.Clear()
            m_PrimaryKey = Nothing
            m_ForeignKeys.Clear()
        End Sub

        Public Function CreateTable() As Boolean
            Dim result As Boolean = False
            ' Example: Creating the "<schema>.Test_Domain" table.
            Dim action As String = $"Creating the ""{SchemaTableWithoutBrackets}"" table."
            If Exists() = False Then
                ExecutingScript.OnPrint(action)
                ' Columns and the primary key go into a single CREATE TABLE, and the foreign keys
                ' follow because their columns must exist first.
                ExecuteCreateTableCommand()
                ExecutingScript.IncrementActualChanges()
                Me.AddForeignKeys()
                result = True
            Else
                ExecutingScript.OnPrint("SKIPPING: " & action & " Reason: Already Exists.")
            End If
            ExecutingScript.IncrementPossibleChanges()
            ' Definitions are discarded even when creation was skipped. Foreign keys defined in
            ' that batch are therefore not applied to an existing table by this call.
            ClearTableInformation()
            Return result
        End Function

        Public Function DefineBigIntColumn(columnName As String) As SqlColumn
            Return DefineColumn(New SqlColumn(Me, columnName, SqlDbType.BigInt))
        End Function

        Public Function DefineBitColumn(columnName As String) As SqlColumn
            Return DefineColumn(New SqlColumn(Me, columnName, SqlDbType.Bit))
        End Function

        Public Function DefineDateTimeColumn(columnName As String) As SqlColumn
            Return DefineColumn(New SqlColumn(Me, columnName, SqlDbType.DateTime))
        End Function

        Public Function DefineDecimalColumn(columnName As String, precision As Integer, scale As Integer) As SqlColumn
            ' Precision is stored as ColumnLength and scale as ColumnDepth, which gives
            ' "(precision,scale)".
            Return DefineColumn(New SqlColumn(Me, columnName, SqlDbType.Decimal) With {.ColumnLength = precision, .ColumnDepth = scale})
        End Function

        Public Function DefineIntColumn(columnName As String) As SqlColumn
            Return DefineColumn(New SqlColumn(Me, columnName, SqlDbType.Int))
        End Function

        Public Function DefineMoneyColumn(columnName As String) As SqlColumn
            Return DefineColumn(New SqlColumn(Me, columnName, SqlDbType.Money))
        End Function

        Public Function DefineNVarCharColumn(columnName As String, length As Integer) As SqlColumn
            ' A length of -1 produces NVarChar (max).
            Return DefineColumn(New SqlColumn(Me, columnName, SqlDbType.NVarChar) With {.ColumnLength = length})
        End Function

        Public Function DefineUniqueIdentifierColumn(columnName As String) As SqlColumn
            Return DefineColumn(New SqlColumn(Me, columnName, SqlDbType.UniqueIdentifier))
        End Function

        Public Function DefineVarCharColumn(columnName As String, length As Integer) As SqlColumn
            Return DefineColumn(New SqlColumn(Me, columnName, SqlDbType.VarChar) With {.ColumnLength = length})
        End Function

        Public Function DefineCharColumn(columnName As String, length As Integer) As SqlColumn
            Return DefineColumn(New SqlColumn(Me, columnName, SqlDbType.[Char]) With {.ColumnLength = length})
        End Function

        Public Function DefineVariantColumn(columnName As String) As SqlColumn
            Return DefineColumn(New SqlColumn(Me, columnName, SqlDbType.Variant))
        End Function

        Public Function DefineXmlColumn(columnName As String) As SqlColumn
            Return DefineColumn(New SqlColumn(Me, columnName, SqlDbType.Xml))
        End Function

        Public Function DeleteRecords(Optional tableAlias As String = "t") As SqlDeleteRow
            ' The alias is used both after DELETE and after the table name. That form lets Join
            ' conditions refer to the target table through the alias.
            Return New SqlDeleteRow(Me, tableAlias)
        End Function

        ''' <summary>
        ''' This is a convenience function. It allows a SqlColumn to be referenced
        ''' before it is defined.
        ''' </summary>
        ''' <param name="columnName"></param>
        ''' <returns></returns>
        Public Function GetColumn(columnName As String) As SqlColumn
            ' Registers a typeless column in the pending list. A later Define* call with the same
            ' name on this instance therefore throws. Such a column suits DropColumns and
            ' name-only checks, but CreateTable, AddColumns and AlterColumns read its missing type
            ' and throw.
            Return DefineColumn(New SqlColumn(Me, columnName))
        End Function

        Public Function DropColumn(columnName As String) As SqlTable
            ' The column is created on the table but not added to the pending list, so the drop
            ' runs at once and leaves other pending definitions untouched.
            Dim column As New SqlColumn(Me, columnName)
            column.DropColumn()
            Return Me
        End Function

        Public Function DropColumns() As List(Of SqlColumn)
            ' Only the names matter for a drop, so columns registered through GetColumn are enough
            ' here.
            Return ActionColumns(Function(c) c.DropColumn)
        End Function

        Public Sub DropTable()
            Dim action As String = $"Dropping the ""{SchemaTableWithoutBrackets}"" table."
            ' Skips when the table is missing; SQL Server would reject DROP TABLE on a table that
            ' is not there.
            If Exists() Then
                ExecutingScript.OnPrint(action)
                ExecuteDropTableCommand()
                ExecutingScript.IncrementActualChanges()
            Else
                ExecutingScript.OnPrint("SKIPPING: " & action & " Reason: Already Dropped.")
            End If
            ExecutingScript.IncrementPossibleChanges()
            ' Like CreateTable, the definitions are cleared whether or not the table was dropped.
            ClearTableInformation()
        End Sub

        Public Function Exists() As Boolean
            Dim str As New StringBuilder(128)
            With str
                ' The CTE produces a row only when OBJECT_ID resolves, which turns a NULL id into
                ' the "no rows" result that Exists expects.
                .AppendLine("WITH cte_ID AS (SELECT OBJECT_ID(N'<Table>', N'U') AS ID)")
                .AppendLine("SELECT NULL FROM cte_ID WHERE ID IS NOT NULL")
                .Replace("<Table>", Me.SchemaTableWithBrackets)
            End With
            Return ExecutingScript.Exists(str.ToString)
        End Function

        Public Function HasRows() As Boolean
            ' TOP 1 stops the scan at the first row, since Exists only looks at whether any row
            ' came back.
            Return ExecutingScript.Exists($"SELECT TOP 1 NULL FROM {SchemaTableWithBrackets}")
        End Function

        Public Function HasRows(whereStatement As String) As Boolean
            If String.IsNullOrWhiteSpace(whereStatement) Then Throw New ArgumentException("There Where Statement cannot be null or whitespace.", NameOf(whereStatement))
            ' The caller supplies the condition without the WHERE keyword, which is added here.
            Return ExecutingScript.Exists($"SELECT TOP 1 NULL FROM {SchemaTableWithBrackets} WHERE {whereStatement}")
        End Function


        Public Function InsertRecord() As SqlInsertRow
            ' Returns a builder; nothing is inserted until its Commit is called.
            Return New SqlInsertRow(Me)
        End Function

        Public Sub RenameColumn(oldColumnName As String,
                                newColumnName As String)
            Dim str As New StringBuilder(512)
            With str
                ' Collects the auto-created statistics (names starting with _WA_) on the old
                ' column; these are dropped before the rename.
                .AppendLine("SELECT s.name AS StatisticName")
                .AppendLine("FROM  sys.stats              AS s")
                .AppendLine("      JOIN sys.stats_columns AS sc ON s.object_id  = sc.object_id AND s.stats_id   = sc.stats_id")
                .AppendLine("      JOIN sys.columns       AS c  ON sc.object_id = c.object_id  AND sc.column_id = c.column_id")
                .AppendLine("WHERE s.object_id = OBJECT_ID(N'<Table>', N'U')")
                .AppendLine("      AND c.name = N'<OldColumnName>'")
                .AppendLine("      AND s.name LIKE '_WA_%'")
                .Replace("<Table>", SchemaTableWithBrackets)
                .Replace("<OldColumnName>", oldColumnName)
            End With

            'first, select all autogenerated statistics on the table
            Dim statNames As New List(Of String)
            ' Every name is read into a list before any drop runs, because the open data reader
            ' keeps the connection busy until it is disposed.
            Using cmd As New SqlCommand(str.ToString) With {.Connection = ExecutingScript.DatabaseSqlTransaction.Connection, .Transaction = ExecutingScript.DatabaseSqlTransaction}
                Using rdr As SqlDataReader = cmd.ExecuteReader
                    Dim statNameOrdinal = rdr.GetOrdinal("StatisticName")
                    While rdr.Read
                        statNames.Add(rdr.GetString(statNameOrdinal))
                    End While
                End Using
            End Using

            ' Each statistic drop counts as one possible change and one actual change.
            For Each statName In statNames
                ExecutingScript.OnPrint($"Dropping Statistic {SchemaTableWithoutBrackets}.{statName}.")
                Dim command As New SqlCustomCommand(ExecutingScript)
                ' Goes through SqlCustomCommand, because ExecuteCommand is protected on
                ' SqlSupportBase and this code is not running inside the helper that owns it.
                command.ExecuteCommand($"DROP STATISTICS {SchemaTableWithBrackets}.{statName}")
                ExecutingScript.IncrementPossibleChanges()
                ExecutingScript.IncrementActualChanges()
            Next

            Dim str2 As New StringBuilder(512)
            With str2
                ' The text starts at FROM because Select prepends "SELECT {field} ". The first
                ' index name found, if any, is returned.
                .AppendLine("FROM  sys.indexes            AS i")
                .AppendLine("      JOIN sys.index_columns AS ic ON i.object_id  = ic.object_id AND i.index_id   = ic.index_id")
                .AppendLine("      JOIN sys.columns       AS c  ON ic.object_id = c.object_id  AND ic.column_id = c.column_id")
                .AppendLine("WHERE i.object_id = OBJECT_ID(N'<Table>', N'U')")
                .AppendLine("      AND c.name = N'<OldColumnName>'")
                .Replace("<Table>", Me.SchemaTableWithBrackets)
                .Replace("<OldColumnName>", oldColumnName)
            End With

            'Select all indexes which refer to the column we're renaming.
            Dim IndexOnColumn As String = ExecutingScript.Select(Of String)("TOP 1 i.name", str2.ToString)
            ' The rename is refused while an index or primary key covers the column. The
            ' statistics drops above have already run by this point, so whether they persist
            ' depends on what the caller does with the transaction.
            If String.IsNullOrEmpty(IndexOnColumn) = False Then
                Dim errorString As New StringBuilder(128)
                errorString.AppendFormat("An Index or Primary Key exists on the column being renamed ({0}.{1}).", SchemaTableWithoutBrackets, oldColumnName).AppendLine()
                errorString.AppendFormat("Please Manually drop the Index or Primary Constraint named ""{0}"" from the Table.", IndexOnColumn)
                Throw New Exception(errorString.ToString)
            End If

            Dim str3 As New StringBuilder(512)
            With str3
                ' Same approach as the index check, but over the foreign keys that this table owns
                ' on the old column.
                .AppendLine("FROM   sys.foreign_keys             AS FK_Constraint")
                .AppendLine("       JOIN sys.foreign_key_columns AS FK_Column     ON FK_Constraint.object_id    = FK_Column.constraint_object_id")
                .AppendLine("       JOIN sys.columns             AS Parent_Column ON FK_Column.parent_object_id = Parent_Column.object_id AND FK_Column.parent_column_id = Parent_Column.column_id")
                .AppendLine("WHERE  FK_Constraint.parent_object_id = OBJECT_ID(N'<Table>', N'U')")
                .AppendLine("       AND Parent_Column.name = N'<OldColumnName>'")
                .Replace("<Table>", Me.SchemaTableWithBrackets)
                .Replace("<OldColumnName>", oldColumnName)
            End With

            'Select all foreign keys which refer to the column we're renaming.
            Dim FKConstraintOnColumn = ExecutingScript.Select(Of String)("TOP 1 FK_Constraint.name", str3.ToString)
            If String.IsNullOrEmpty(FKConstraintOnColumn) = False Then
                Dim errorString As New StringBuilder(128)
                errorString.AppendFormat("An Foreign Key Constraint exists on the column being renamed ({0}.{1}).", SchemaTableWithoutBrackets, oldColumnName).AppendLine()
                errorString.AppendFormat("Please Manually drop the Foreign Key Constraint named ""{0}"" from the Table.", FKConstraintOnColumn)
                Throw New Exception(errorString.ToString)
            End If

            ' Runs before the column existence check, and it only acts when a default constraint
            ' is still attached to the old column name.
            RenameDefaultConstraint(oldColumnName, newColumnName)

            Dim action As String = $"Renaming ""{SchemaTableWithoutBrackets}.{oldColumnName}"" to ""{newColumnName}""."
            ' A fresh reference is used for the check, so nothing is registered on this table's
            ' pending list. On a re-run the old column is gone, and the rename is skipped.
            If ExecutingScript.ReferenceTableColumn(Schema, TableName, oldColumnName).Exists = True Then
                ExecutingScript.OnPrint(action)
                ExecuteRenameColumnCommand(oldColumnName, newColumnName)
                ExecutingScript.IncrementActualChanges()
            Else
                ExecutingScript.OnPrint("SKIPPING: " & action & " Reason: Doesn't Exist or Already Renamed.")
            End If
            ExecutingScript.IncrementPossibleChanges()
        End Sub


        Public Function UpdateRecords(Optional tableAlias As String = "t") As SqlUpdateRow
            Return New SqlUpdateRow(Me, tableAlias)
        End Function

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Where(...).ToList runs the action once per column in order and keeps the columns that
        ''' reported True. The definitions are then cleared; if an action throws, the clear is not
        ''' reached.
        ''' </summary>
        Private Function ActionColumns(existsAction As Func(Of SqlColumn, Boolean)) As List(Of SqlColumn)
            Dim result As List(Of SqlColumn) = m_Columns.Where(existsAction).ToList
            ClearTableInformation()
            Return result
        End Function

        Private Function DefineColumn(column As SqlColumn) As SqlColumn
            ' Rejects the same instance, and also a case-insensitive repeat of the name, for
            ' example "name" after "Name".
            If m_Columns.Contains(column) Or m_Columns.Any(Function(c) String.Equals(column.ColumnName, c.ColumnName, StringComparison.CurrentCultureIgnoreCase)) Then Throw New Exception("Column """ & column.ColumnName & """ already added to the """ & SchemaTableWithoutBrackets & """ table.")
            m_Columns.Add(column)
            Return column
        End Function

        Private Sub ExecuteCreateTableCommand()
            Dim str As New StringBuilder(256)
            ' Example result: CREATE TABLE [<schema>].[Test_Domain] ([DomainNumber] Int ... NOT
            ' NULL, ..., CONSTRAINT [PK_Test_Domain] PRIMARY KEY CLUSTERED ([DomainNumber] ASC) ON
            ' [PRIMARY]) ON [PRIMARY].
            str.AppendLine("CREATE TABLE <Table> (<Columns> <PrimaryKey>) ON [PRIMARY]")
            str.Replace("<Table>", SchemaTableWithBrackets)
            str.Replace("<Columns>", String.Join(", ", m_Columns.Select(Function(c) c.GetSqlDefinition(SqlColumn.ColumnOperationEnum.AddColumn))))
            Dim primaryKeyDef As String = PrimaryKey.GetSqlDefinition
            ' The comma separator is added only when a key is defined, so a table without a key
            ' still gets valid syntax.
            str.Replace("<PrimaryKey>", If(String.IsNullOrEmpty(primaryKeyDef), Nothing, ", " & primaryKeyDef))
            ExecuteCommand(str.ToString)
        End Sub

        Private Sub ExecuteDropTableCommand()
            ExecuteCommand($"DROP TABLE {SchemaTableWithBrackets}")
        End Sub

        Private Sub ExecuteRenameColumnCommand(oldColumnName As String, newColumnName As String)
            ' sp_rename takes the bracketed table name plus the old column name as its first
            ' argument, and the bare new name as its second.
            ExecuteCommand($"sp_rename '{SchemaTableWithBrackets}.{oldColumnName}', '{newColumnName}', 'COLUMN'")
        End Sub

        Private Sub ExecuteRenameDefaultConstraintCommand(oldColumnName As String, newColumnName As String)
            Dim str As New StringBuilder(512)
            With str
                .AppendLine("DECLARE @sql nVarChar(255)")
                ' The doubled single quotes put literal quotes into the dynamic statement. The
                ' result is sp_rename '[schema].[oldname]', 'DF_Table_NewColumn', 'OBJECT', which
                ' keeps the DF_ naming convention in line with the renamed column.
                .AppendLine("SELECT @sql = 'sp_rename ''[<Schema>].[' + d.[Name] + ']'', ''<NewDefaultConstraintName>'', ''OBJECT'''")
                .AppendLine("FROM Sys.Default_Constraints AS d JOIN Sys.Columns AS c On d.Parent_Object_Id = c.Object_Id AND d.Parent_Column_Id = c.Column_Id")
                .AppendLine("WHERE d.Parent_Object_Id = Object_Id(N'<Table>', N'U') AND c.Name = '<OldColumnName>' ")
                .AppendLine("exec sp_executesql @sql")

                .Replace("<Schema>", Schema)
                .Replace("<NewDefaultConstraintName>", $"DF_{TableName}_{newColumnName}")
                .Replace("<Table>", Me.SchemaTableWithBrackets)
                .Replace("<OldColumnName>", oldColumnName)
            End With
            ExecuteCommand(str.ToString)
            str = Nothing
        End Sub

        Private Sub RenameDefaultConstraint(oldColumnName As String, newColumnName As String)
            Dim str As New StringBuilder(512)
            With str
                .AppendLine("SELECT NULL")
                .AppendLine("FROM Sys.Default_Constraints AS d JOIN Sys.Columns AS c On d.Parent_Object_Id = c.Object_Id AND d.Parent_Column_Id = c.Column_Id")
                .AppendLine("WHERE d.Parent_Object_Id = Object_Id(N'<Table>', N'U') AND c.Name = '<OldColumnName>' ")
                .Replace("<Table>", Me.SchemaTableWithBrackets)
                .Replace("<OldColumnName>", oldColumnName)
            End With

            ' Acts only when a default is still attached to the old column. Unlike most
            ' operations, it counts a possible change only in that case.
            If ExecutingScript.Exists(str.ToString) Then
                ExecutingScript.OnPrint($"Renaming the Default Constraint on {SchemaTableWithoutBrackets}.{oldColumnName} to DF_{TableName}_{newColumnName}.")
                ExecuteRenameDefaultConstraintCommand(oldColumnName, newColumnName)
                ExecutingScript.IncrementActualChanges()
                ExecutingScript.IncrementPossibleChanges()
            End If
        End Sub
#End Region

#Region " Internal Methods "

        Friend Function DefineForeignKey(column As SqlColumn,
                                         referencedColumn As SqlColumn,
                                         Optional foreignKeyDeleteRule As SqlForeignKey.ForeignKeyDeleteRuleEnum = SqlForeignKey.ForeignKeyDeleteRuleEnum.NoAction,
                                         Optional foreignKeyName As String = Nothing) As SqlTable
            'Foreign Key Names must be unique to the database. 
            'If it's not defined ensure that the FK name is unique to the database. 
            Dim sqlFK As SqlForeignKey
            ' An unnamed key merges into the first unnamed key that targets a table with the same
            ' name, compared case-insensitively and ignoring schema. Two unnamed SetForeignKey
            ' calls towards Test_Domain therefore form one composite key,
            ' FK_Test_Code_Test_Domain.
            If String.IsNullOrWhiteSpace(foreignKeyName) Then
                sqlFK = m_ForeignKeys.Where(Function(fk) String.IsNullOrEmpty(fk.ForeignKeyName)).
                                      FirstOrDefault(Function(fk) String.Equals(fk.ForeignKeyReferenceTable.TableName, referencedColumn.ParentTable.TableName, StringComparison.CurrentCultureIgnoreCase))
            Else
                'Foreign Key Names must be unique to the database. But here, we're checking across this instance of the script.
                sqlFK = m_ForeignKeys.FirstOrDefault(Function(fk) String.Equals(fk.ForeignKeyName, foreignKeyName, StringComparison.CurrentCultureIgnoreCase))
            End If

            If sqlFK Is Nothing Then
                ' The delete rule is taken from the call that creates the key; on later merges the
                ' rule passed in is not applied.
                sqlFK = New SqlForeignKey(Me) With {
                    .ForeignKeyName = foreignKeyName,
                    .ForeignKeyReferenceTable = referencedColumn.ParentTable,
                    .ForeignKeyDeleteRule = foreignKeyDeleteRule
                }
                m_ForeignKeys.Add(sqlFK)
            End If
            ' Adds the column pair. Repeating a source column, or a referenced column name, on the
            ' same key throws.
            sqlFK.DefineForeignKeyConstraint(column, referencedColumn)
            Return Me
        End Function

        Friend Function DefinePrimaryKeyColumn(column As SqlColumn, Optional position As Integer? = Nothing, Optional order As SortOrder = SortOrder.Ascending) As SqlTable
            ' Only the column's name is passed on; the key keeps its own copy.
            PrimaryKey.AddReferencedColumn(column.ColumnName, position, order)
            Return Me
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Exposes the protected ExecuteCommand to code outside the helper classes; RenameColumn uses
    ''' it for DROP STATISTICS.
    ''' </summary>
    Protected Class SqlCustomCommand
        Inherits SqlSupportBase

        Public Sub New(executingScript As CsSqlScriptV2)
            MyBase.New(executingScript)
        End Sub

        Public Sub ExecuteCommand(executeCommand As String)
            MyBase.ExecuteCommand(executeCommand)
        End Sub
    End Class

    ''' <summary>
    ''' Base for the row builders: it ties them to one table and, through it, to that table's
    ''' script.
    ''' </summary>
    Protected MustInherit Class SqlTableOperationBase
        Inherits CsSqlScriptV2.SqlSupportBase

        Public Sub New(owningTable As SqlTable)
            MyBase.New(owningTable.ExecutingScript)
            m_OwningTable = owningTable
        End Sub

        Private m_OwningTable As SqlTable
        Public ReadOnly Property OwningTable As SqlTable
            Get
                Return m_OwningTable
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Common root of the helpers; it holds the script whose transaction, timeout and counters they
    ''' use.
    ''' </summary>
    Protected MustInherit Class SqlSupportBase

        Public Sub New(executingScript As CsSqlScriptV2)
            m_ExecutingScript = executingScript
        End Sub

        Private m_ExecutingScript As CsSqlScriptV2
        Public ReadOnly Property ExecutingScript As CsSqlScriptV2
            Get
                Return m_ExecutingScript
            End Get
        End Property

        Protected Sub ExecuteCommand(executeCommand As String)
            ' Each statement runs in the script's transaction and uses the script's command
            ' timeout.
            Using command As New SqlCommand(executeCommand) With {.Connection = ExecutingScript.DatabaseSqlTransaction.Connection,
                                                                  .Transaction = ExecutingScript.DatabaseSqlTransaction,
                                                                  .CommandTimeout = ExecutingScript.CommandTimeout}
                Try
                    command.ExecuteNonQuery()
                Catch ex As Exception
                    ' The original error is written to the log together with the command text. The
                    ' exception thrown to the caller carries only the command text as its message.
                    LogFile.EnterException("DatabaseSchemaManagement.SQLOperation.Execute", ex, "Command Text:" & vbCrLf &
                                           command.CommandText)
                    Throw New Exception(command.CommandText)
                End Try
            End Using

        End Sub

    End Class

#End Region

#Region " Display Class "

    ''' <summary>
    ''' One foreign-key constraint, possibly spanning several columns, between ParentTable and
    ''' ForeignKeyReferenceTable.
    ''' </summary>
    Protected Class SqlForeignKey
        Inherits SqlSupportBase

        ''' <summary>
        ''' Item1 is the local column and Item2 the referenced column. Insertion order sets the
        ''' column order on both sides of the constraint.
        ''' </summary>
        Private m_ColumnReferences As New List(Of Tuple(Of SqlColumn, SqlColumn))

#Region "Public Variables"

        Public Enum ForeignKeyDeleteRuleEnum
            NoAction = 0
            Cascade = 1
            SetNull = 2
            SetDefault = 3
        End Enum

        ''' <summary>
        ''' When left empty, the name is generated as
        ''' FK_&lt;ParentTable&gt;_&lt;ReferencedTable&gt;.
        ''' </summary>
        Public Property ForeignKeyName As String
        Public Property ForeignKeyReferenceTable As SqlTable
        Private m_ParentTable As SqlTable
        Public Property ForeignKeyDeleteRule As ForeignKeyDeleteRuleEnum

#End Region

        Public Sub New(parentTable As SqlTable)
            MyBase.New(parentTable.ExecutingScript)
            m_ParentTable = parentTable
        End Sub


        Private ReadOnly Property ParentTable As SqlTable
            <DebuggerStepThrough()>
            Get
                Return m_ParentTable
            End Get
        End Property

#Region " Methods "


        Public Sub AddForeignKey()
            ' The name is resolved before the check, because CheckForSimilarForeignKeys excludes
            ' this exact name.
            Dim foreignKeyName As String = GetForeignKeyName()
            Dim errorFK = CheckForSimilarForeignKeys()
            Dim action As String = $"Adding the ""{foreignKeyName}"" constraint to the ""{Me.ParentTable.SchemaTableWithoutBrackets}"" table."


            ' Another key on any of these local columns, under a different name, stops the script;
            ' the message includes the DROP statement that clears it.
            If String.IsNullOrEmpty(errorFK) = False Then Throw New InvalidOperationException("Cannot add the " & foreignKeyName & " Foreign Key, as a Foreign Key already exists." & vbCrLf &
                                                                                                    "To fix the issue, run the following query: " & vbCrLf & vbCrLf &
                                                                                                    "ALTER TABLE " & Me.ParentTable.SchemaTableWithBrackets & " DROP CONSTRAINT [" & errorFK & "]")

            ' Matching by name makes the add repeatable: a key that already exists under this name
            ' is reported as skipped.
            If Me.ExistsInDatabase() = False Then
                ExecutingScript.OnPrint(action)
                ExecuteAddForeignKeyCommand()
                ExecutingScript.IncrementActualChanges()
            Else
                ExecutingScript.OnPrint("SKIPPING: " & action & " Reason: Already Exists.")
            End If

            ExecutingScript.IncrementPossibleChanges()
        End Sub

        Public Function DefineForeignKeyConstraint(sourceSqlTableColumn As SqlColumn, referencdColumn As SqlColumn) As SqlForeignKey
            ' The referenced side is compared by name only, with invariant culture, while the
            ' source side below uses current culture.
            If m_ColumnReferences.Select(Function(cr) cr.Item2).Any(Function(cr) String.Equals(cr.ColumnName, referencdColumn.ColumnName, StringComparison.InvariantCultureIgnoreCase)) Then Throw New ArgumentException("Foreign Key Reference Column """ & referencdColumn.ColumnName & """ already defined.", "foreignKeyReferencedColumn")
            If m_ColumnReferences.Select(Function(cr) cr.Item1.ColumnName).Any(Function(crn) String.Equals(crn, sourceSqlTableColumn.ColumnName, StringComparison.CurrentCultureIgnoreCase)) Then Throw New ArgumentException("Source Sql Table Column """ & sourceSqlTableColumn.ColumnName & """ already defined.", NameOf(sourceSqlTableColumn))
            m_ColumnReferences.Add(Tuple.Create(sourceSqlTableColumn, referencdColumn))
            Return Me
        End Function

        Public Sub DropForeignKey()
            ' When a key with the configured or generated name exists, that name is used.
            ' Otherwise the first key, by name order, from this table to the referenced table is
            ' taken. When there is none, the name is Nothing and the drop is skipped.
            Dim foreignKeyName As String = If(Me.ExistsInDatabase(), Me.GetForeignKeyName(), Me.QueryForeignKeyName)
            Dim action As String = $"Dropping the ""{foreignKeyName}"" constraint from ""{Me.ParentTable.SchemaTableWithoutBrackets}"" table."
            If String.IsNullOrEmpty(foreignKeyName) = False Then
                ExecutingScript.OnPrint(action)
                ExecuteDropForeignKeyCommand(foreignKeyName)
                ExecutingScript.IncrementActualChanges()
            Else
                ExecutingScript.OnPrint("SKIPPING: " & action & " Reason: Already Dropped.")
            End If

            ExecutingScript.IncrementPossibleChanges()
        End Sub

        Public Function ExistsInDatabase() As Boolean
            Dim str As New StringBuilder(150)
            With str
                ' OBJECT_ID with type 'F' finds foreign keys only. Constraint names are
                ' schema-scoped, so the parent table's schema qualifies the name.
                .AppendLine("WITH cte_ID AS (SELECT OBJECT_ID(N'[<Schema>].[<ForeignKeyName>]', N'F') AS ID)")
                .AppendLine("SELECT NULL FROM cte_ID WHERE ID IS NOT NULL")
                .Replace("<Schema>", Me.ParentTable.Schema)
                .Replace("<ForeignKeyName>", GetForeignKeyName())
            End With
            Return ExecutingScript.Exists(str.ToString())
        End Function

        Public Function ReferencesColumn(sqlColumn As SqlColumn) As Boolean
            ' The parent table is compared by reference, since SqlTable does not override Equals,
            ' and the column name is compared case-sensitively. AddColumns passes this table's own
            ' columns, so those match.
            Return m_ColumnReferences.Any(Function(cr) Object.Equals(cr.Item1.ParentTable, sqlColumn.ParentTable) And String.Equals(cr.Item1.ColumnName, sqlColumn.ColumnName))
        End Function

        Private Function CheckForSimilarForeignKeys() As String
            Dim CheckForSimilarSQL As New StringBuilder(1024)
            With CheckForSimilarSQL
                .AppendLine("SELECT TOP 1 FK_Constraint.name as ConstraintName")
                .AppendLine("FROM   sys.foreign_keys             AS FK_Constraint")
                .AppendLine("       JOIN sys.foreign_key_columns AS FK_Column     ON FK_Constraint.object_id    = FK_Column.constraint_object_id")
                .AppendLine("       JOIN sys.columns             AS Parent_Column ON FK_Column.parent_object_id = Parent_Column.object_id AND FK_Column.parent_column_id = Parent_Column.column_id")
                ' Finds any other-named foreign key on this table that uses at least one of this
                ' key's local columns; the first hit by name order is returned.
                .AppendLine("WHERE  FK_Constraint.parent_object_id =  OBJECT_ID(N'<ForeignKeyOwningTable>', N'U')")
                .AppendLine("       AND FK_Constraint.name         <> '<ForeignKeyName>'")
                .AppendLine("       AND (<ForeignKeyParentColumns>)")
                .AppendLine("ORDER BY FK_Constraint.name ASC, FK_Column.constraint_column_id ASC")

                ' Each local column name becomes an equality test; the tests are OR-ed into the
                ' WHERE clause.
                Dim parentColumns = From FKColumn In m_ColumnReferences
                                    Select $"(Parent_Column.name = '{FKColumn.Item1.ColumnName}')"
                .Replace("<ForeignKeyOwningTable>", Me.ParentTable.SchemaTableWithBrackets)
                .Replace("<ForeignKeyName>", Me.GetForeignKeyName)
                .Replace("<ForeignKeyParentColumns>", String.Join(" OR ", parentColumns))
            End With
            Dim CheckCmd As New SqlCommand
            CheckCmd.CommandText = CheckForSimilarSQL.ToString
            CheckCmd.Connection = ExecutingScript.DatabaseSqlTransaction.Connection
            CheckCmd.Transaction = ExecutingScript.DatabaseSqlTransaction
            Using CheckCmd
                ' ExecuteScalar returns Nothing when there is no row, and CStr(Nothing) gives
                ' Nothing, which AddForeignKey treats as no conflict.
                Return CStr(CheckCmd.ExecuteScalar())
            End Using
        End Function

        Private Sub ExecuteAddForeignKeyCommand()
            Dim str As New StringBuilder(128)
            ' WITH CHECK makes SQL Server validate the rows already in the table against the new
            ' constraint.
            str.Append("ALTER TABLE <Table> WITH CHECK ADD CONSTRAINT [<ForeignKeyName>] ")
            str.Append("FOREIGN KEY (<LocalColumns>) REFERENCES <ForeignKeyReferencedTable> (<ForeignKeyReferencedColumns>)")
            str.Append("<DeleteBehaviourRule>")
            str.Replace("<Table>", ParentTable.SchemaTableWithBrackets)
            str.Replace("<ForeignKeyName>", GetForeignKeyName())
            str.Replace("<ForeignKeyReferencedTable>", ForeignKeyReferenceTable.SchemaTableWithBrackets)
            ' Example: ALTER TABLE [s].[Test_Code] WITH CHECK ADD CONSTRAINT
            ' [FK_Test_Code_Test_Domain] FOREIGN KEY ([DomainNumber]) REFERENCES [s].[Test_Domain]
            ' ([DomainNumber]) ON DELETE NO ACTION.
            str.Replace("<LocalColumns>", (From cr In m_ColumnReferences
                                           Select cr.Item1.ColumnName).ToCommaSeperatedString(Function(cn) "[" & cn & "]"))
            str.Replace("<ForeignKeyReferencedColumns>", (From cr In m_ColumnReferences
                                                          Select cr.Item2).ToCommaSeperatedString(Function(cn) "[" & cn.ColumnName & "]"))
            str.Replace("<DeleteBehaviourRule>", GetForeignKeyDeleteRuleCommandText)
            ExecuteCommand(str.ToString)
        End Sub

        Private Sub ExecuteDropForeignKeyCommand(foreignKeyName As String)
            ExecuteCommand($"ALTER TABLE {ParentTable.SchemaTableWithBrackets} DROP CONSTRAINT [{foreignKeyName}] ")
        End Sub

        Private Function GetForeignKeyDeleteRuleCommandText() As String
            ' Each declared member maps to its ON DELETE clause. Only an integer cast to the enum
            ' outside 0 to 3 reaches Case Else.
            Select Case Me.ForeignKeyDeleteRule
                Case ForeignKeyDeleteRuleEnum.NoAction
                    Return " ON DELETE NO ACTION"
                Case ForeignKeyDeleteRuleEnum.Cascade
                    Return " ON DELETE CASCADE"
                Case ForeignKeyDeleteRuleEnum.SetNull
                    Return " ON DELETE SET NULL"
                Case ForeignKeyDeleteRuleEnum.SetDefault
                    Return " ON DELETE SET DEFAULT"
                Case Else
                    Throw New NotImplementedException
            End Select
        End Function

        Private Function GetForeignKeyName() As String
            ' Both table names are used without schema, for example FK_Test_Code_Test_Domain.
            Return If(String.IsNullOrEmpty(ForeignKeyName), $"FK_{ParentTable.TableName}_{ForeignKeyReferenceTable.TableName}", ForeignKeyName)
        End Function

        Private Function QueryForeignKeyName() As String
            Dim fromSegment As String = "sys.foreign_keys"
            Dim whereSegment As String = $"WHERE parent_object_id = OBJECT_ID(N'{Me.ParentTable.SchemaTableWithBrackets}', N'U') AND referenced_object_id = OBJECT_ID(N'{Me.ForeignKeyReferenceTable.SchemaTableWithBrackets}', N'U')"
            ' A count runs first, and the name query follows only when the count is positive.
            ' ORDER BY [Name] makes the first key alphabetically the one returned.
            Return If(ExecutingScript.SelectCount(fromSegment, whereSegment) > 0, ExecutingScript.Select(Of String)("[Name]", "FROM " & fromSegment & " " & whereSegment & " ORDER BY [Name]"), Nothing)
        End Function

        Public Function SetForeignKeyDeleteRule(foreignKeyDeleteRule As ForeignKeyDeleteRuleEnum) As SqlForeignKey
            Me.ForeignKeyDeleteRule = foreignKeyDeleteRule
            Return Me
        End Function

#End Region

    End Class

    ''' <summary>
    ''' The table's primary key, rendered inside CREATE TABLE. Columns are kept by name with an
    ''' explicit position and sort order.
    ''' </summary>
    Protected Class SqlPrimaryKey
        Inherits SqlSupportBase

        ''' <summary>
        ''' Item1 is the position, Item2 a name-only column, and Item3 the sort order.
        ''' </summary>
        Private m_ReferencedColumns As New List(Of Tuple(Of Integer, SqlColumn, SortOrder))

        ''' <summary>
        ''' Defaults to clustered; setting it to False turns "&lt;Non&gt;" into "Non", which gives
        ''' NonCLUSTERED.
        ''' </summary>
        Public Property Clustered As Boolean = True

        Private m_ParentTable As SqlTable

        Public Sub New(parentTable As SqlTable)
            MyBase.New(parentTable.ExecutingScript)
            m_ParentTable = parentTable
        End Sub

        Private ReadOnly Property ParentTable As SqlTable
            <DebuggerStepThrough()>
            Get
                Return m_ParentTable
            End Get
        End Property

        Public Function AddReferencedColumn(sqlColumnName As String,
                                            Optional position As Integer? = Nothing,
                                            Optional sortOrder As SortOrder = SortOrder.Ascending) As SqlPrimaryKey
            ' An explicit position is used as given. Otherwise the next position is max + 1, or 1
            ' for an empty key. Example: existing positions 1 and 2 give 3.
            Dim index As Integer = If(position, If(m_ReferencedColumns.Any, m_ReferencedColumns.Max(Function(rc) rc.Item1) + 1, 1))
            ' Two columns cannot share a position, so an explicit position that is already taken
            ' throws.
            If m_ReferencedColumns.Select(Function(rc) rc.Item1).Contains(index) Then Throw New ArgumentException("Index is already in use.", "index")
            If m_ReferencedColumns.Select(Function(rc) rc.Item2).Any(Function(cn) String.Equals(cn.ColumnName, sqlColumnName, StringComparison.CurrentCultureIgnoreCase)) Then Throw New ArgumentException("SqlColumn already included for use.", "sqlColumn")
            ' A fresh typeless column is stored, because only its name is needed for the
            ' constraint.
            m_ReferencedColumns.Add(Tuple.Create(index, New SqlColumn(ParentTable, sqlColumnName), sortOrder))
            Return Me
        End Function

        Public Function GetSqlDefinition() As String
            ' An empty key yields Nothing, which ExecuteCreateTableCommand leaves out.
            If m_ReferencedColumns.IsNullOrEmpty Then Return Nothing
            Dim str As New StringBuilder(128)
            str.AppendLine("CONSTRAINT [PK_<TableName>] PRIMARY KEY <Non>CLUSTERED (<Columns>) ON [PRIMARY]")
            str.Replace("<TableName>", ParentTable.TableName)
            str.Replace("<Non>", If(Clustered, Nothing, "Non"))
            ' Sorted by position. Example: DomainNumber at 1 and CodeNumber at 2 give
            ' ([DomainNumber] ASC, [CodeNumber] ASC) in CONSTRAINT [PK_Test_Code].
            Dim columns = m_ReferencedColumns.OrderBy(Function(rc) rc.Item1).
                                              Select(Function(rc) $"[{rc.Item2.ColumnName}] {If(rc.Item3 = SortOrder.Descending, "DESC", "ASC")}")
            str.Replace("<Columns>", String.Join(", ", columns))
            Return str.ToString
        End Function

    End Class

    ''' <summary>
    ''' A conditional insert: the row is written only when no row matches all of the identifying
    ''' column values.
    ''' </summary>
    Protected Class SqlInsertRow
        Inherits SqlRowAlteration

        ''' <summary>
        ''' Column name and value pairs used in the NOT EXISTS test; Nothing values are stored as
        ''' DBNull.
        ''' </summary>
        Private m_IdentifyingColumns As New List(Of Tuple(Of String, Object))

        Public Sub New(owningTable As SqlTable)
            MyBase.New(owningTable)
        End Sub

        Public Function [Set](columnName As String,
                              value As Object,
                              Optional isUsedToIdentifyRow As Boolean = False) As SqlInsertRow
            DefineColumnFieldValue(columnName, value)
            ' Every Set value goes into the INSERT list. Identifying values are also kept here for
            ' the existence test, so they are bound twice, under different parameter names.
            If isUsedToIdentifyRow Then m_IdentifyingColumns.Add(Tuple.Create(columnName, If(value, DBNull.Value)))
            Return Me
        End Function

#Region " Overriders "

        Protected Overrides Function TryEnactChanges() As Boolean
            ' Without identifying columns there would be no existence test, so the builder refuses
            ' to run.
            If m_IdentifyingColumns.IsNullOrEmpty Then Throw New Exception("There are no Identifying Columns in the Create Row Operation.")
            Dim sql As New StringBuilder(256)
            sql.Append("If NOT EXISTS(SELECT NULL FROM <TableName> WHERE <PrimarykeyRestriction>) ")
            sql.Append("INSERT INTO <TableName> (<Columns>) VALUES (<Values>)")
            sql.Replace("<TableName>", OwningTable.SchemaTableWithBrackets)
            ' Identifying parameters are numbered by index, @ID0, @ID1 and so on, so they cannot
            ' clash with the @<column> value parameters.
            Dim identColumnNamesNParams As List(Of Tuple(Of String, SqlParameter)) = m_IdentifyingColumns.Select(Function(ic, i) Tuple.Create("[" & ic.Item1 & "]", New SqlParameter("@ID" & i.ToString, ic.Item2))).ToList()
            ' Example: ([DomainNumber] = @ID0). A DBNull identifying value never compares equal in
            ' SQL, so that test never finds a match.
            Dim wherePrimaryKeysSegment = String.Join(" AND ", identColumnNamesNParams.Select(Function(kvp) $"({kvp.Item1} = {kvp.Item2.ParameterName})"))
            sql.Replace("<PrimarykeyRestriction>", wherePrimaryKeysSegment)

            Dim nameNParams As List(Of Tuple(Of String, SqlParameter)) = GetColumnNamesAndParameters()
            sql.Replace("<Columns>", nameNParams.ToCommaSeperatedString(Function(c) c.Item1))
            sql.Replace("<Values>", nameNParams.ToCommaSeperatedString(Function(c) c.Item2.ParameterName))

            Dim wasExecuted As Boolean
            Using cmd = New SqlCommand(sql.ToString, ExecutingScript.DatabaseSqlTransaction.Connection, ExecutingScript.DatabaseSqlTransaction)
                cmd.Parameters.AddRange(identColumnNamesNParams.Select(Function(i) i.Item2).ToArray)
                cmd.Parameters.AddRange(nameNParams.Select(Function(c) c.Item2).ToArray)
                ' When the row already exists, the INSERT is skipped, zero rows are affected and
                ' the method returns False. Commit then prints SKIPPED.
                wasExecuted = cmd.ExecuteNonQuery > 0
            End Using
            Return wasExecuted
        End Function

        Protected Overrides Function GetDisplayString(entryAlias As String) As String
            Return "Creating '" & entryAlias & "' entry in the " & OwningTable.SchemaTableWithoutBrackets & " table."
        End Function

#End Region

    End Class

    ''' <summary>
    ''' A parameterised UPDATE through the table alias, with optional joins and at most one WHERE
    ''' condition.
    ''' </summary>
    Protected Class SqlUpdateRow
        Inherits SqlMultiRowUpdate

        Public Sub New(owningTable As SqlTable, Optional tableAlias As String = "t")
            MyBase.New(owningTable, tableAlias)
        End Sub

        Protected Overrides Function GetDisplayString(entryAlias As String) As String
            Return "Updating '" & entryAlias & "' entry in the " & OwningTable.SchemaTableWithoutBrackets & " table."
        End Function

        Protected Overrides Function MakeMultiRowUpdate(whereCondition As Tuple(Of String, IEnumerable(Of SqlParameter)),
                                                        joinConditions As String) As Boolean
            Dim columnNamesAndParams = Me.GetColumnNamesAndParameters()
            Dim sql As New StringBuilder(256)
            ' Example: "UPDATE t SET [Name] = @Name", then "FROM [s].[Test_Domain] t", then "WHERE
            ' [DomainNumber]  = @WP0".
            sql.AppendLine("UPDATE <TableAlias> SET <Columns>")
            sql.AppendLine("FROM <TableName> <TableAlias> <Joins>")
            ' No WHERE is written when the condition is absent; TryEnactChanges allows that only
            ' when IsWholeTableUpdate is set.
            If whereCondition IsNot Nothing Then
                sql.AppendLine("WHERE <Where>")
                sql.Replace("<Where>", whereCondition.Item1)
            End If
            sql.Replace("<TableName>", OwningTable.SchemaTableWithBrackets)
            sql.Replace("<TableAlias>", TableAlias)
            sql.Replace("<Columns>", columnNamesAndParams.ToCommaSeperatedString(Function(c) c.Item1 & " = " & c.Item2.ParameterName))
            ' Joins that are Nothing leave the placeholder empty.
            sql.Replace("<Joins>", joinConditions)
            Using cmd As New SqlCommand(sql.ToString, ExecutingScript.DatabaseSqlTransaction.Connection, ExecutingScript.DatabaseSqlTransaction)
                If whereCondition IsNot Nothing Then cmd.Parameters.AddRange(whereCondition.Item2.ToArray)
                columnNamesAndParams.ForEach(Sub(c) cmd.Parameters.Add(c.Item2))
                ' True when at least one row changed; zero matches are reported by Commit as
                ' skipped.
                Return cmd.ExecuteNonQuery > 0
            End Using
        End Function

    End Class

    Protected Class SqlDeleteRow
        Inherits SqlMultiRowUpdate

        Public Sub New(owningTable As SqlTable, Optional tableAlias As String = "t")
            MyBase.New(owningTable, tableAlias)
        End Sub

        Protected Overrides Function GetDisplayString(entryAlias As String) As String
            Return "Deleting '" & entryAlias & "' entry from the " & OwningTable.SchemaTableWithoutBrackets & " table."
        End Function

        Protected Overrides Function MakeMultiRowUpdate(whereCondition As Tuple(Of String, IEnumerable(Of SqlParameter)),
                                                        joinConditions As String) As Boolean
            Dim sql As New StringBuilder(256)
            ' The DELETE alias FROM table alias form lets joined tables narrow down which rows of
            ' the target are removed.
            sql.AppendLine("DELETE <TableAlias>")
            sql.AppendLine("FROM <TableName> <TableAlias> <Joins>")
            If whereCondition IsNot Nothing Then
                sql.AppendLine("WHERE <Where>")
                sql.Replace("<Where>", whereCondition.Item1)
            End If
            sql.Replace("<TableAlias>", TableAlias)
            sql.Replace("<TableName>", OwningTable.SchemaTableWithBrackets)
            sql.Replace("<Joins>", joinConditions)
            Using cmd As New SqlCommand(sql.ToString, ExecutingScript.DatabaseSqlTransaction.Connection, ExecutingScript.DatabaseSqlTransaction)
                If whereCondition IsNot Nothing Then cmd.Parameters.AddRange(whereCondition.Item2.ToArray)
                ' No value parameters are needed; only the WHERE parameters are bound.
                Return cmd.ExecuteNonQuery > 0
            End Using
        End Function

    End Class

    ''' <summary>
    ''' A script subclass that holds a schema round-trip test in SchemaTest. Its constructor always
    ''' throws, so it cannot be created through that constructor.
    ''' </summary>
    Public Class SqlDebugScript
        Inherits CsSqlScriptV2

        Private m_SemaphoreID As Guid?
        Private m_Schema As String

        Public Sub New(schema As String)
            Throw New Exception("Schema Test Code should not be accessed outside of Debug.")
        End Sub

        Protected Overrides ReadOnly Property DefaultSchema As String
            Get
                Return m_Schema
            End Get
        End Property

        Public Overrides ReadOnly Property SqlScriptVersion As Integer
            Get
                ' The highest possible Integer value.
                Return Integer.MaxValue
            End Get
        End Property

        Private Sub SchemaTest()
            With Me
                ' A fresh referenced table is used for each check, so GetColumn does not register
                ' anything on the table being tested.
                Dim PrintSchema As Action(Of SqlTable, String) =
                    Sub(table, columnName)
                        Dim dt = .ReferenceTable(table.Schema, table.TableName)
                        .OnPrint(dt.SchemaTableWithoutBrackets & "." & columnName & " column exists: " & dt.GetColumn(columnName).Exists.ToString)
                        dt = Nothing
                    End Sub

                Dim TestSchema As Action(Of SqlTable) =
                    Sub(table)
                        .OnPrint(table.SchemaTableWithoutBrackets & " table exists: " & table.Exists.ToString)
                    End Sub

                .OnPrint("---")
                .OnPrint("--- Dropping Test Tables")
                ' Test_Code goes first because its foreign key references Test_Domain, and SQL
                ' Server refuses to drop a table that is still referenced.
                .ReferenceTable("Test_Code").DropTable()
                .ReferenceTable("Test_Domain").DropTable()
                .OnPrint("---")

                .OnPrint("--- TESTING")
                With .DefineTable("Test_Domain")
                    ' DomainNumber becomes the primary key at position 1, and Active gets
                    ' DF_Test_Domain_Active DEFAULT (1).
                    .DefineIntColumn("DomainNumber").SetPrimaryKey()
                    .DefineNVarCharColumn("Name", 50)
                    .DefineBitColumn("Active").SetDefaultConstraintValue("1")
                    .CreateTable()
                    ' DomainNumber identifies the row, so on a re-run the insert finds the
                    ' existing row and reports SKIPPED.
                    .InsertRecord().Set("DomainNumber", 0, True).Set("Name", "Domain 0", False).Commit("Domain 0")
                    .InsertRecord().Set("DomainNumber", 1, True).Set("Name", "Domain 1", False).Commit("Domain 1")
                End With
                With .DefineTable("Test_Code")
                    ' The foreign key is pending until CreateTable, which adds it through
                    ' AddForeignKeys once the table exists.
                    .DefineIntColumn("DomainNumber").SetPrimaryKey().SetForeignKey(ReferenceTableColumn("Test_Domain", "DomainNumber"))
                    .DefineIntColumn("CodeNumber").SetPrimaryKey()
                    .DefineNVarCharColumn("Name", 100)
                    .DefineNVarCharColumn("String1", -1).SetNullable()
                    .DefineIntColumn("Integer1").SetNullable()
                    .DefineIntColumn("Integer2").SetNullable()
                    .DefineIntColumn("Integer3").SetDefaultConstraintValue("0")
                    .DefineIntColumn("Integer4").SetNullable()
                    .CreateTable()
                End With

                .OnPrint("--- Testing SelectCount")
                .OnPrint("Test_Domain All Domains Count = " & .SelectCount("Test_Domain").ToString)
                .OnPrint("Test_Domain 0 Domain Count = " & .SelectCount("Test_Domain", "WHERE DomainNumber = 0").ToString)

                .OnPrint("--- Testing SqlColumn functionality")
                ' A new SqlTable instance with no pending columns, so redefining names like
                ' String2 does not clash with the earlier definition.
                With .DefineTable("Test_Code")

                    PrintSchema(.GetSelf, "String1")
                    PrintSchema(.GetSelf, "String2")

                    .DefineNVarCharColumn("String2", 10)
                    .AddColumns()
                    ' String2 should now exist, since AddColumns only adds missing columns.
                    PrintSchema(.GetSelf, "String2")

                    ' AddColumns cleared the list, so String2 can be defined again, this time
                    ' wider and nullable, for the alter.
                    .DefineNVarCharColumn("String2", 100).SetNullable()
                    .AlterColumns()
                    ' Registers String2 by name only, which is all DropColumns needs.
                    .GetColumn("String2")

                    .DropColumns()
                    PrintSchema(.GetSelf, "String2")

                    .DropColumn("Integer2")
                    PrintSchema(.GetSelf, "Integer2")
                End With

                .OnPrint("--- Testing SqlTable functionality")
                With .ReferenceTable("Test_Code")
                    TestSchema(.GetSelf)
                    ' Changes only the in-memory name, so the next Exists looks for a table called
                    ' ABC.
                    .TableName = "ABC"
                    TestSchema(.GetSelf)

                End With

                ' Integer3 carries DF_Test_Code_Integer3, so this call also renames that default
                ' to DF_Test_Code_Int3.
                .ReferenceTable("Test_Code").RenameColumn("Integer3", "Int3")
                .ReferenceTable("Test_Code").RenameColumn("Integer4", "Int4")

                .OnPrint("---")
                .OnPrint("--- Dropping Test Tables")
                ' One object is reused for both drops by changing TableName between them.
                With New SqlTable(Me) With {.TableName = "Test_Code"}
                    .DropTable()
                    .TableName = "Test_Domain"
                    .DropTable()

                End With
                .OnPrint("---")

            End With
        End Sub

        Protected Overrides Sub ExecuteSQLScriptStub()
            Throw New Exception("Schema Test Code should not be accessed outside of Debug.")
        End Sub

        Protected Overrides Function GetDatabaseSemaphore() As Guid?
            ' The semaphore lives only in memory on this instance.
            Return m_SemaphoreID
        End Function

        Protected Overrides Function GetDatabaseVersion() As Integer
            Return 2147483646
        End Function

        Protected Overrides Sub SetDatabaseSemaphore(semaphoreID As Guid?)
            m_SemaphoreID = semaphoreID
        End Sub

        Protected Overrides Sub SetDatabaseVersion()

        End Sub

    End Class

    ''' <summary>
    ''' One WHERE predicate in one of three forms: raw text, column with a comparison operator and
    ''' value, or a column null test.
    ''' </summary>
    Protected Class SqlWhereComponent

        Private m_Condition As String
        Private m_ColumnName As String
        Private m_Operator As Op?
        Private m_NullOperator As NullOp?
        Private m_FieldValue As Object

        Public Sub New(condition As String)
            m_Condition = condition
        End Sub

        Public Sub New(columnName As String, [operator] As Op, fieldValue As Object)
            ' Existing brackets are trimmed and added again, so "Name" and "[Name]" both become
            ' "[Name]".
            m_ColumnName = "[" & columnName.Trim("["c, "]"c) & "]"
            m_Operator = [operator]
            m_FieldValue = fieldValue
        End Sub

        Public Sub New(columnName As String, nullOperator As NullOp)
            m_ColumnName = "[" & columnName.Trim("["c, "]"c) & "]"
            m_NullOperator = nullOperator
        End Sub

        Public Function GetWhereStatementInformation() As Tuple(Of String, IEnumerable(Of SqlParameter))
            ' A raw condition wins and needs no parameters. When neither form is set, Nothing is
            ' returned and TryEnactChanges treats that as a missing WHERE.
            If Not String.IsNullOrEmpty(m_Condition) Then
                Return Tuple.Create(m_Condition, Enumerable.Empty(Of SqlParameter))
            ElseIf Not String.IsNullOrEmpty(m_ColumnName) Then
                Dim wherePredicate As New StringBuilder(64)
                Dim parameters As New List(Of SqlParameter)
                wherePredicate.Append(m_ColumnName).Append(" ")
                If m_NullOperator.HasValue Then
                    ' NullOp.IsNull gives IS NULL; any other value gives IS NOT NULL.
                    wherePredicate.Append(If(m_NullOperator.Value = NullOp.IsNull, "IS NULL", "IS NOT NULL"))
                ElseIf m_Operator.HasValue Then
                    ' E writes "=" and NE writes "<>" between the column and the parameter.
                    If m_Operator.Value = Op.E Then
                        wherePredicate.Append(" = ")
                    ElseIf m_Operator.Value = Op.NE Then
                        wherePredicate.Append(" <> ")
                    End If
                    ' The list is still empty here, so the single parameter is always @WP0.
                    Dim p As New SqlParameter("@WP" & parameters.Count.ToString, m_FieldValue)
                    wherePredicate.Append(p.ParameterName)
                    parameters.Add(p)
                End If
                Return Tuple.Create(wherePredicate.ToString, parameters.AsEnumerable)
            End If
            Return Nothing
        End Function

    End Class

#End Region

End Class

#Region " Intermediate Classes "

Partial Public Class CsSqlScriptV2

    ''' <summary>
    ''' Template base for row changes: Commit drives the subclass's TryEnactChanges and
    ''' GetDisplayString, and the base keeps the column values.
    ''' </summary>
    Protected MustInherit Class SqlRowAlteration
        Inherits SqlTableOperationBase

        Public Sub New(owningTable As SqlTable)
            MyBase.New(owningTable)
        End Sub

#Region " Variables "

        ''' <summary>
        ''' Column name and value pairs, in Set order, shared with subclasses through
        ''' GetColumnNamesAndParameters.
        ''' </summary>
        Private m_ColumnFieldValues As List(Of Tuple(Of String, Object)) = New List(Of Tuple(Of String, Object))

#End Region

#Region " Public Methods "

        Public Function Commit(alterationAlias As String) As Boolean
            ' The possible change is counted before the attempt, so an exception leaves it counted
            ' without a matching actual change.
            ExecutingScript.IncrementPossibleChanges()
            If TryEnactChanges() Then
                ExecutingScript.IncrementActualChanges()
                ExecutingScript.OnPrint(GetDisplayString(alterationAlias))
                Return True
            Else
                ExecutingScript.OnPrint("SKIPPED: " & GetDisplayString(alterationAlias) & " REASON: Conditions not met.")
            End If
            Return False
        End Function

#End Region

#Region " Protected Methods "

        Protected Sub DefineColumnFieldValue(columnName As String, value As Object)
            ' A repeated column name, compared case-insensitively, throws, since it would produce
            ' a duplicate parameter.
            If m_ColumnFieldValues.Select(Function(n) n.Item1).Any(Function(cn) String.Equals(columnName, cn, StringComparison.CurrentCultureIgnoreCase)) Then Throw New ArgumentException("""" & columnName & """ is already in use.", NameOf(columnName))
            ' A SqlParameter whose value is Nothing is not sent as SQL NULL, so DBNull.Value is
            ' stored instead.
            m_ColumnFieldValues.Add(Tuple.Create(columnName, If(value, DBNull.Value)))
        End Sub

        Protected Function GetColumnNamesAndParameters() As List(Of Tuple(Of String, SqlParameter))
            ' Example: ("Name", "Domain 0") becomes ("[Name]", @Name = "Domain 0"). A new
            ' parameter is created on every call, so each command gets its own instances.
            Return m_ColumnFieldValues.Select(Function(c) Tuple.Create("[" & c.Item1 & "]", New SqlParameter("@" & c.Item1, c.Item2))).ToList()
        End Function

#End Region

#Region " Overriders "

        Protected MustOverride Function GetDisplayString(alterationAlias As String) As String

        Protected MustOverride Function TryEnactChanges() As Boolean

#End Region

    End Class

    ''' <summary>
    ''' Base for row changes that may touch many rows; it holds the alias, the join clauses, one
    ''' WHERE condition and a guard against unfiltered changes.
    ''' </summary>
    Protected MustInherit Class SqlMultiRowUpdate
        Inherits SqlRowAlteration

        Private m_WhereCondition As SqlWhereComponent
        ''' <summary>
        ''' Joined with newlines and placed after the table alias in the FROM clause.
        ''' </summary>
        Private m_JoinConditions As New List(Of String)

        Public Sub New(owningTable As SqlTable, tableAlias As String)
            MyBase.New(owningTable)
            ' An empty or Nothing alias falls back to "t".
            Me.TableAlias = If(String.IsNullOrEmpty(tableAlias), "t", tableAlias)
        End Sub

        Public Property TableAlias As String
        ''' <summary>
        ''' Must be set explicitly before an update or delete without a WHERE is allowed to run.
        ''' </summary>
        Public Property IsWholeTableUpdate As Boolean = False

        Public Function SetIsWholeTableUpdate(Optional value As Boolean = True) As SqlMultiRowUpdate
            IsWholeTableUpdate = value
            Return Me
        End Function

        Public Function [Set](columnName As String,
                              value As Object) As SqlMultiRowUpdate
            DefineColumnFieldValue(columnName, value)
            Return Me
        End Function

        Public Function Join(joinString As String) As SqlMultiRowUpdate
            m_JoinConditions.Add(joinString)
            Return Me
        End Function

        Public Function Where(stringCondition As String) As SqlMultiRowUpdate
            ' Each Where overload replaces any earlier condition; only the last one is kept.
            m_WhereCondition = New SqlWhereComponent(stringCondition)
            Return Me
        End Function

        Public Function Where(columnName As String, ExpectedNullValue As NullOp) As SqlMultiRowUpdate
            m_WhereCondition = New SqlWhereComponent(columnName, ExpectedNullValue)
            Return Me
        End Function

        Public Function Where(columnName As String, [operator] As Op, fieldValue As Object) As SqlMultiRowUpdate
            m_WhereCondition = New SqlWhereComponent(columnName, [operator], fieldValue)
            Return Me
        End Function

#Region " Overriders "

        Protected NotOverridable Overrides Function TryEnactChanges() As Boolean
            Dim WherePredicate As Tuple(Of String, IEnumerable(Of SqlParameter)) = If(m_WhereCondition Is Nothing, Nothing, m_WhereCondition.GetWhereStatementInformation)
            ' Stops an accidental whole-table change: a missing WHERE is accepted only when
            ' IsWholeTableUpdate is True.
            If WherePredicate Is Nothing And Not IsWholeTableUpdate Then Throw New Exception("Where Command has not been initalized. This will update all recods in the table. If intentional, set the property ""IsWholeTableUpdate"" to true.")
            Return Me.MakeMultiRowUpdate(WherePredicate, If(m_JoinConditions.IsNullOrEmpty, Nothing, String.Join(Environment.NewLine, m_JoinConditions)))
        End Function

        ''' <summary>
        ''' Receives the resolved predicate, or Nothing, and the combined join text, and returns
        ''' whether any row was affected.
        ''' </summary>
        Protected MustOverride Function MakeMultiRowUpdate(whereCondition As Tuple(Of String, IEnumerable(Of SqlParameter)), joinConditions As String) As Boolean

#End Region

    End Class

#End Region

End Class
