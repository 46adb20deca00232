Imports System.Data.SqlClient

''' <summary>
''' Tests in this collection share the SqlServerFixture database, and xUnit does not run them in
''' parallel with one another, which the shared SchemaInfo table requires.
''' </summary>
<Collection("SQL Server")>
Public Class SchemaScriptTests
    Private ReadOnly m_Sql As SqlServerFixture

    ''' <summary>
    ''' xUnit creates a new instance for every test, so this constructor resets the database each
    ''' time: it drops Colour and recreates SchemaInfo with one row at version 1 and no semaphore.
    ''' </summary>
    Public Sub New(sql As SqlServerFixture)
        m_Sql = sql
        TestLog.EnsureInitialised()
        m_Sql.Execute("IF OBJECT_ID(N'SchemaInfo') IS NOT NULL DROP TABLE SchemaInfo; IF OBJECT_ID(N'Colour') IS NOT NULL DROP TABLE Colour; " &
                      "CREATE TABLE SchemaInfo (Version int NOT NULL, Semaphore uniqueidentifier NULL); INSERT INTO SchemaInfo VALUES (1, NULL)")
    End Sub

    ''' <summary>
    ''' Collects every message the script prints into the caller's list. It then runs the script on
    ''' a fresh connection, which is disposed once ExecuteScript returns or throws.
    ''' </summary>
    Private Function Run(script As TestScript, printed As List(Of String)) As CsSqlScriptBase.SQLScriptExecutionEnum
        AddHandler script.Print, Sub(message) printed.Add(message)
        Using conn As New SqlConnection(m_Sql.ConnectionString)
            conn.Open()
            Return script.ExecuteScript(conn)
        End Using
    End Function

    ''' <summary>
    ''' Reads a value over its own connection, outside any script transaction, so it sees only
    ''' committed data.
    ''' </summary>
    Private Function Scalar(sql As String) As Object
        Using conn As New SqlConnection(m_Sql.ConnectionString), cmd As New SqlCommand(sql, conn)
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub U1_ExecuteScriptRunsTheStubInATransactionAndSetsTheVersion()
        Dim printed As New List(Of String)
        ' The stub runs inside the script's transaction. The second create of id 2 returns False
        ' because that row now exists. The count of 2 is row 1 from CreateColourTable plus row 2,
        ' after row 3 was deleted.
        Dim script As New TestScript(2) With {.Stub = Sub(s)
                                                           s.CreateColourTable()
                                                           Assert.True(s.CreateColourEntry(2, "Green"))
                                                           Assert.False(s.CreateColourEntry(2, "Green"))
                                                           Assert.True(s.UpdateColourEntry(2, "Lime"))
                                                           Assert.True(s.CreateColourEntry(3, "Blue"))
                                                           Assert.True(s.DeleteColourEntry(3))
                                                           Assert.Equal(2, s.CountColours())
                                                       End Sub}
        ' A successful run leaves the database at the script's number and clears the semaphore
        ' again.
        Assert.Equal(CsSqlScriptBase.SQLScriptExecutionEnum.CompletedSuccessfully, Run(script, printed))
        Assert.Equal(2, CInt(Scalar("SELECT Version FROM SchemaInfo")))
        Assert.True(IsDBNull(Scalar("SELECT Semaphore FROM SchemaInfo")))
        Assert.Equal("Crimson", CStr(Scalar("SELECT Name FROM Colour WHERE ID = 1")))
        Assert.Equal("Lime", CStr(Scalar("SELECT Name FROM Colour WHERE ID = 2")))
        ' The first message names the script version and its two application versions. The
        ' duplicate create is reported as skipped and is the one step of five not executed.
        Assert.EndsWith("SQL Upgrade Script Version 2 (1.0 to 1.1).", printed.First())
        Assert.Contains("SKIPPING: Creating 'Green' entry in the Colour table. REASON: Already exists.", printed)
        Assert.Contains("Setting database to Version 2 (1.1).", printed)
        Assert.Contains("4 of 5 updates executed.", printed.Last())
    End Sub

    <Fact>
    Public Sub U1_ExecuteScriptRefusesAWrongVersionAndARunningUpgradeAndRollsBackAFailure()
        Dim printed As New List(Of String)
        ' A script is refused if its number does not follow the database version. The accepted
        ' pairs here are script N on database N-1: script 2 on 1, and the V2 script's 1 on 0.
        Assert.Equal(CsSqlScriptBase.SQLScriptExecutionEnum.VersionMismatch, Run(New TestScript(5), printed))
        Assert.Contains("Script cannot be executed on current Database version. Current Database version is 1.", printed)

        ' The stub creates the table and then throws, so everything it did must be undone.
        Dim failing As New TestScript(2) With {.Stub = Sub(s)
                                                            s.CreateColourTable()
                                                            Throw New InvalidOperationException("broken stub")
                                                        End Sub}
        ' The exception reaches the caller unchanged after the rollback message. The version, the
        ' semaphore and the absent Colour table show that none of the stub's work was kept.
        Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() Run(failing, printed))
        Assert.Equal("broken stub", ex.Message)
        Assert.Contains(printed, Function(p) p.StartsWith("An error occured during execution of script 2; changes have been rolled-back."))
        Assert.Equal(1, CInt(Scalar("SELECT Version FROM SchemaInfo")))
        Assert.True(IsDBNull(Scalar("SELECT Semaphore FROM SchemaInfo")))
        Assert.True(IsDBNull(Scalar("SELECT OBJECT_ID(N'Colour', N'U')")))

        ' A semaphore already set in the database marks an upgrade in progress, and the script
        ' must refuse to start.
        m_Sql.Execute("UPDATE SchemaInfo SET Semaphore = '" & Guid.NewGuid.ToString & "'")
        Assert.Equal(CsSqlScriptBase.SQLScriptExecutionEnum.UpgradeInProgress, Run(New TestScript(2), printed))
        Assert.Contains("Upgrade is already in progress.", printed)
        ' A failure while reading the version reaches the caller, and the existing semaphore is
        ' expected to remain set.
        Assert.Throws(Of TimeoutException)(Sub() Run(New TestScript(2) With {.VersionReadFails = True}, printed))
        Assert.False(IsDBNull(Scalar("SELECT Semaphore FROM SchemaInfo")))

        ' With no SchemaInfo row, the version reads as 0.
        m_Sql.Execute("DELETE FROM SchemaInfo")
        Assert.Equal(CsSqlScriptBase.SQLScriptExecutionEnum.VersionMismatch, Run(New TestScript(5), printed))
        Assert.Contains("Script cannot be executed on current Database version. Current Database version is 0.", printed)
        Using conn As New SqlConnection(m_Sql.ConnectionString)
            conn.Open()
            ' TestScriptV2 keeps its semaphore in memory and sets no version, so it completes
            ' without writing to SchemaInfo.
            Assert.Equal(CsSqlScriptBase.SQLScriptExecutionEnum.CompletedSuccessfully, New TestScriptV2().ExecuteScript(conn))
        End Using
    End Sub

    <Fact>
    Public Sub U2_BuildersGiveSqlServerText()
        ' A scale of 0 leaves only the length, "(50)", while 18 and 2 give "(18, 2)".
        Assert.Equal("[Price] [decimal](18, 2) NOT NULL", TestScript.ColumnText("Price", "decimal", 18, 2, "NOT NULL"))
        Assert.Equal("[Name] [nvarchar](50) NULL", TestScript.ColumnText("Name", "nvarchar", 50, 0, "NULL"))
        Assert.Equal({" CONSTRAINT [DF_Users_Active] DEFAULT (1)",
                      " CONSTRAINT [DF_Users_Active] DEFAULT (1) FOR [Active]",
                      " CONSTRAINT [FK_Orders_Users] FOREIGN KEY([UserId]) REFERENCES [dbo].[Users] ([Id])",
                      " CONSTRAINT [PK_Users] PRIMARY KEY CLUSTERED ([Id] ASC,  [Code] ASC) ON [PRIMARY]"}, TestScript.ConstraintTexts())

        ' The indexes follow the order of DefinitionTexts. A length of -1 becomes "max". The
        ' default constraint is written inline for an added column but as a separate ALTER TABLE
        ' for an altered one.
        Dim v2 = New TestScriptV2().DefinitionTexts()
        Assert.Equal("[Test].[Code]", v2(0))
        Assert.Equal("Test.Code", v2(1))
        Assert.Equal("[ID] Int  IDENTITY(1, 1)  NOT NULL", v2(2))
        Assert.Equal("[Name] NVarChar (50)   NOT NULL", v2(3))
        Assert.Equal("[Notes] NVarChar (max)   NULL", v2(4))
        Assert.Equal("[Amount] Decimal (18,2)   NOT NULL CONSTRAINT [DF_Code_Amount] DEFAULT (0)", v2(5))
        Assert.EndsWith("ALTER TABLE [Test].[Code] ADD CONSTRAINT [DF_Code_Amount] DEFAULT (0) For [Amount]", v2(6))
        Assert.Equal("CONSTRAINT [PK_Code] PRIMARY KEY CLUSTERED ([ID] ASC) ON [PRIMARY]", v2(7).Trim())

        Dim wheres = TestScriptV2.WhereTexts()
        ' A compared value goes into the parameter @WP0, a null test takes no value, and a raw
        ' condition passes through unchanged.
        Assert.Equal("[Name]  <> @WP0", wheres(0).Item1)
        Assert.Equal("x", wheres(0).Item2.Single().Value)
        Assert.Equal("[Name] IS NOT NULL", wheres(1).Item1)
        Assert.Equal("ID > 3", wheres(2).Item1)
    End Sub

    <Fact>
    Public Sub U3_SchemaManagementComparesTheDatabaseVersion()
        ' Scripts 1 to 3 are listed, so version 3 matches, 2 is behind, 4 is ahead and -1 counts
        ' as too old.
        Dim management As New TestSchemaManagement
        Using conn As New SqlConnection(m_Sql.ConnectionString)
            m_Sql.Execute("UPDATE SchemaInfo SET Version = 3")
            Assert.Equal(DatabaseSchemaManagement.DatabaseSchemaMismatchEnum.SchemaMatches, management.GetDatabaseSchemaVersionMatch(conn))
            ' The default property is expected to be True only when the database is out of date.
            Assert.False(management(conn))
            m_Sql.Execute("UPDATE SchemaInfo SET Version = 2")
            Assert.Equal(DatabaseSchemaManagement.DatabaseSchemaMismatchEnum.DatabaseOutOfDate, management.GetDatabaseSchemaVersionMatch(conn))
            Assert.True(management(conn))
            Assert.False(management.DatabaseSchemaVersionTooOld(conn))
            m_Sql.Execute("UPDATE SchemaInfo SET Version = 4")
            Assert.Equal(DatabaseSchemaManagement.DatabaseSchemaMismatchEnum.ApplicationOutOfDate, management.GetDatabaseSchemaVersionMatch(conn))
            m_Sql.Execute("UPDATE SchemaInfo SET Version = -1")
            Assert.True(management.DatabaseSchemaVersionTooOld(conn))
            ' With SchemaInfo gone the version query fails. The failure is reported as
            ' ExceptionOccurred rather than thrown, and the connection is left closed.
            m_Sql.Execute("DROP TABLE SchemaInfo")
            Assert.Equal(DatabaseSchemaManagement.DatabaseSchemaMismatchEnum.ExceptionOccurred, management.GetDatabaseSchemaVersionMatch(conn))
            Assert.Equal(ConnectionState.Closed, conn.State)
        End Using
    End Sub
End Class
