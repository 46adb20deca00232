Imports System.Data.SqlClient

''' <summary>An upgrade script of the tests' own; its version and semaphore are kept in the table SchemaInfo.</summary>
Public Class TestScript
    Inherits DatabaseSchemaManagement.CsSqlLegacyScript

    ''' <summary>
    ''' Returned as SqlScriptVersion; both application versions are fixed strings.
    ''' </summary>
    Private ReadOnly m_Version As Integer
    ''' <summary>
    ''' An optional body for ExecuteSQLScriptStub. When it is Nothing, a run changes only the
    ''' version and the semaphore.
    ''' </summary>
    Public Stub As Action(Of TestScript)
    ''' <summary>
    ''' When set, GetDatabaseVersion throws a TimeoutException, so a test can check how a failed
    ''' version read is handled.
    ''' </summary>
    Public VersionReadFails As Boolean

    Public Sub New(version As Integer)
        m_Version = version
    End Sub

    Public Overrides ReadOnly Property SqlScriptVersion As Integer
        Get
            Return m_Version
        End Get
    End Property

    Public Overrides ReadOnly Property FromApplicationVersion As String
        Get
            Return "1.0"
        End Get
    End Property

    Public Overrides ReadOnly Property ToApplicationVersion As String
        Get
            Return "1.1"
        End Get
    End Property

    Protected Overrides Sub ExecuteSQLScriptStub()
        Stub?.Invoke(Me)
    End Sub

    Private Function Run(sql As String, Optional value As Object = Nothing) As Object
        Using cmd As New SqlCommand(sql, DatabaseSqlTransaction.Connection, DatabaseSqlTransaction)
            cmd.Parameters.AddWithValue("@Value", If(value, DBNull.Value))
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Protected Overrides Sub SetDatabaseSemaphore(semaphoreID As Guid?)
        Run("UPDATE SchemaInfo SET Semaphore = @Value", semaphoreID)
    End Sub

    ''' <summary>
    ''' DBNull in the column becomes an empty Guid?, which stands for "no upgrade running".
    ''' </summary>
    Protected Overrides Function GetDatabaseSemaphore() As Guid?
        Dim value = Run("SELECT Semaphore FROM SchemaInfo")
        Return If(IsDBNull(value), Nothing, CType(value, Guid?))
    End Function

    Protected Overrides Sub SetDatabaseVersion()
        ' Writes SqlScriptVersion, so a successful run leaves the database at the script's own
        ' number.
        Run("UPDATE SchemaInfo SET Version = @Value", SqlScriptVersion)
    End Sub

    Protected Overrides Function GetDatabaseVersion() As Integer
        If VersionReadFails Then Throw New TimeoutException("Lock request time out period exceeded.")
        ' Reads through the base class's [Select] helper; the tests expect 0 when SchemaInfo has
        ' no row.
        Return [Select](Of Integer)("Version", "FROM SchemaInfo")
    End Function

    ' The script's own building blocks, as a script's stub calls them.
    Public Sub CreateColourTable()
        ' Builds the two-column Colour table and seeds it with raw SQL. Values takes literal text,
        ' so strings carry their own quotes. The Update renames row 1 to 'Crimson'.
        CreateTemporaryTable("Colour", Columns(Column("ID", "int", "NOT NULL"), Column("Name", "nvarchar", 50, "NULL")))
        InsertInto("Colour", Columns("ID", "Name")).Values("1", "'Red'")
        Update("Colour").Set("[Name] = 'Crimson'").Where("[ID] = 1")
    End Sub

    ''' <summary>
    ''' ID is marked as the key column. CreateEntry returns False when a row with that key already
    ''' exists, which is how a repeated id is skipped.
    ''' </summary>
    Public Function CreateColourEntry(id As Integer, name As String) As Boolean
        Dim entry As New CreateUpdateDeleteEntry With {.TableName = "Colour", .EntryAlias = name}
        entry.AddField("ID", id, isPrimaryKeyColumn:=True)
        entry.AddField("Name", name)
        Return entry.CreateEntry()
    End Function

    ''' <summary>
    ''' Only Name is written; the row is found by the ID condition. EntryAlias is the text shown in
    ''' printed messages.
    ''' </summary>
    Public Function UpdateColourEntry(id As Integer, name As String) As Boolean
        Dim entry As New CreateUpdateDeleteEntry With {.TableName = "Colour", .EntryAlias = name}
        entry.AddField("Name", name)
        entry.AddWhere("ID", Op.E, id)
        Return entry.UpdateEntry()
    End Function

    Public Function DeleteColourEntry(id As Integer) As Boolean
        Dim entry As New CreateUpdateDeleteEntry With {.TableName = "Colour", .EntryAlias = id.ToString}
        ' The two conditions are joined with Or, so this deletes the row with that ID and any row
        ' with no name.
        entry.AddWhere("ID", Op.E, id).Or("Name", NullOp.IsNull)
        Return entry.DeleteEntry()
    End Function

    Public Function CountColours() As Integer
        Return SelectCount("Colour")
    End Function

    ' Text-only pieces of the builders.
    Public Shared Function ColumnText(name As String, type As String, length As Integer, depth As Integer, nullable As String) As String
        Return Column(name, type, length, depth, nullable)
    End Function

    ''' <summary>
    ''' Returns four constraint forms: an inline default, a default bound to a column with For, a
    ''' foreign key to a schema-qualified table, and a clustered two-column primary key on the
    ''' primary filegroup.
    ''' </summary>
    Public Shared Function ConstraintTexts() As String()
        Return {Constraint("DF_Users_Active").Default("1"),
                Constraint("DF_Users_Active").DefaultValue("1").For("Active"),
                Constraint("FK_Orders_Users").ForeignKey(Columns("UserId")).References("dbo.Users", "Id"),
                Constraint("PK_Users").PrimaryKeyClustered("Id", "Code").OnPrimary()}
    End Function
End Class

''' <summary>A V2 script of the tests' own, used for the text its definitions give.</summary>
Public Class TestScriptV2
    Inherits CsSqlScriptV2

    Protected Overrides ReadOnly Property DefaultSchema As String
        Get
            Return "dbo"
        End Get
    End Property

    Public Overrides ReadOnly Property SqlScriptVersion As Integer
        Get
            Return 1
        End Get
    End Property

    Protected Overrides Sub ExecuteSQLScriptStub()
    End Sub

    ''' <summary>
    ''' The semaphore lives only in this field, so this script never writes its lock to SchemaInfo.
    ''' </summary>
    Private m_Semaphore As Guid?

    Protected Overrides Sub SetDatabaseSemaphore(semaphoreID As Guid?)
        m_Semaphore = semaphoreID
    End Sub

    Protected Overrides Function GetDatabaseSemaphore() As Guid?
        Return m_Semaphore
    End Function

    ''' <summary>
    ''' Left empty, so a successful run does not change the stored version.
    ''' </summary>
    Protected Overrides Sub SetDatabaseVersion()
    End Sub

    Protected Overrides Function GetDatabaseVersion() As Integer
        Return [Select](Of Integer)("Version", "FROM SchemaInfo")
    End Function

    ''' <summary>
    ''' Defines table Code in schema Test and returns its texts in the fixed order the test indexes:
    ''' the table name with and without brackets, four column additions, Amount as an alteration,
    ''' then the primary key.
    ''' </summary>
    Public Function DefinitionTexts() As String()
        Dim table = DefineTable("Test", "Code")
        Dim id = table.DefineIntColumn("ID").SetIdentity(1, 1).SetPrimaryKey()
        Dim name = table.DefineNVarCharColumn("Name", 50)
        Dim notes = table.DefineNVarCharColumn("Notes", -1).SetNullable()
        Dim amount = table.DefineDecimalColumn("Amount", 18, 2).SetDefaultConstraintValue("0")
        Return {table.SchemaTableWithBrackets, table.SchemaTableWithoutBrackets,
                id.GetSqlDefinition(SqlColumn.ColumnOperationEnum.AddColumn),
                name.GetSqlDefinition(SqlColumn.ColumnOperationEnum.AddColumn),
                notes.GetSqlDefinition(SqlColumn.ColumnOperationEnum.AddColumn),
                amount.GetSqlDefinition(SqlColumn.ColumnOperationEnum.AddColumn),
                amount.GetSqlDefinition(SqlColumn.ColumnOperationEnum.AlterColumn),
                table.PrimaryKey.GetSqlDefinition()}
    End Function

    ''' <summary>
    ''' Returns three where forms: a value compared with NE, a null test and a raw condition. Each
    ''' gives its text and its parameters.
    ''' </summary>
    Public Shared Function WhereTexts() As Tuple(Of String, IEnumerable(Of SqlParameter))()
        Return {New SqlWhereComponent("[Name]", Op.NE, "x").GetWhereStatementInformation(),
                New SqlWhereComponent("Name", NullOp.IsNotNull).GetWhereStatementInformation(),
                New SqlWhereComponent("ID > 3").GetWhereStatementInformation()}
    End Function
End Class

''' <summary>The tests' own schema management over the scripts 1 to 3 and the table SchemaInfo.</summary>
Public Class TestSchemaManagement
    Inherits DatabaseSchemaManagement

    ''' <summary>
    ''' Builds a new list on every read; the highest number, 3, is the version the application
    ''' expects.
    ''' </summary>
    Public Overrides ReadOnly Property SqlScripts As List(Of CsSqlScriptBase)
        Get
            Return New List(Of CsSqlScriptBase) From {New TestScript(1), New TestScript(2), New TestScript(3)}
        End Get
    End Property

    ''' <summary>
    ''' Reads the version inside the transaction it is given.
    ''' </summary>
    Protected Overrides ReadOnly Property ActualDatabaseSchemaVersion(sqlTransaction As SqlTransaction) As Integer
        Get
            Return [Select](Of Integer)("Version", "FROM SchemaInfo", sqlTransaction)
        End Get
    End Property

    Public Overrides Function IsAuthenticationRequired(sqlConnection As SqlConnection, isOnlineDatabase As Boolean) As Boolean
        Return False
    End Function
End Class
