Imports System.Data.SqlClient

Public MustInherit Class DatabaseSchemaManagement

    ''' <summary> Each Application's Database Version Control is unique. In this class, you must write the detailed 
    ''' sql scripts required to move a database from it's current version to all other versions that are allowed to exist 
    ''' in the retirement home care customer base. </summary>
    Public MustOverride ReadOnly Property SqlScripts As List(Of CsSqlScriptBase)

    Protected MustOverride ReadOnly Property ActualDatabaseSchemaVersion(sqlTransaction As SqlTransaction) As Integer

    ''' <summary> This function is customisable and so must be overridden by each application. Some applications (possibly 
    ''' applications that allow remote database connections for example) may always require authentication. For some applications 
    ''' authentication may never be required (devices that are always online and secured for example) or may simply not be required 
    ''' only when certain operations are to be performed. </summary>
    Public MustOverride Function IsAuthenticationRequired(sqlConnection As SqlConnection, isOnlineDatabase As Boolean) As Boolean

#Region "Indexer"
    ''' <summary>
    ''' True only when the version can be read and the highest script version is above it. A read
    ''' failure gives False. Max throws if SqlScripts is empty.
    ''' </summary>
    Default Public ReadOnly Property AreAnyScriptsExecutable(sqlConnection As SqlConnection) As Boolean
        Get
            ' The SqlConnection argument selects the Integer? overload, which handles the
            ' connection and any errors.
            Dim actualVersion As Integer? = ActualDatabaseSchemaVersion(sqlConnection)
            Dim maxSqlScriptVersion As Integer = (From s In SqlScripts Select s.SqlScriptVersion).Max()
            Return actualVersion.HasValue AndAlso maxSqlScriptVersion > actualVersion.Value
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Opens the connection only if it was closed, and closes it again only in that case, so a
    ''' caller's open connection stays open. Any exception yields Nothing. The transaction is
    ''' disposed without a commit, so anything the read writes is rolled back.
    ''' </summary>
    Public ReadOnly Property ActualDatabaseSchemaVersion(sqlConnection As SqlConnection) As Integer?
        Get
            Dim initialConnectionState As ConnectionState = sqlConnection.State

            Try
                If initialConnectionState = ConnectionState.Closed Then sqlConnection.Open()

                Using sqlTransaction As SqlTransaction = sqlConnection.BeginTransaction()
                    Return ActualDatabaseSchemaVersion(sqlTransaction)
                End Using
            Catch ex As Exception
                Return Nothing
            Finally
                If initialConnectionState = ConnectionState.Closed Then sqlConnection.Close()
            End Try
        End Get
    End Property

    Protected ReadOnly Property ExpectedDatabaseSchemaVersion As Integer
        Get
            ' First throws if SqlScripts is empty. While the newest script is in development, the
            ' expected version is one below it. For example, scripts up to 42 with 42 in
            ' development expect version 41.
            Dim latestVersion As CsSqlScriptBase = (From sqlScript In SqlScripts Order By sqlScript.SqlScriptVersion Descending Select sqlScript).First
            If Not latestVersion.InDevelopment Then
                Return latestVersion.SqlScriptVersion
            Else
                Return latestVersion.SqlScriptVersion - 1 ' .. this is kind of a hack and someone just looking at the Sql Scripts may not 
                ' realise that .. However this has been deemed necessary otherwise scripting is laborious and error prone
            End If
        End Get
    End Property
    Protected ReadOnly Property OldestDatabaseSchemaVersion() As Integer
        Get
            Return (From sqlScript In SqlScripts Select sqlScript.SqlScriptVersion).Min()
        End Get
    End Property

    Public Property AuthenticationName As String

    Public Function DatabaseSchemaVersionTooOld(connection As SqlConnection) As Boolean
        ' An unreadable version becomes Integer.MinValue, so it always counts as too old. With the
        ' oldest script at 101, version 100 passes and 99 is too old.
        Return ActualDatabaseSchemaVersion(connection).GetValueOrDefault(Integer.MinValue) < OldestDatabaseSchemaVersion - 1 'ie 100 < 101 - 1 = true/false
    End Function

    Public Function GetDatabaseSchemaVersionMatch(connection As SqlConnection) As DatabaseSchemaMismatchEnum
        Dim actualVersion As Integer? = ActualDatabaseSchemaVersion(connection)
        Dim expectedVersion As Integer = ExpectedDatabaseSchemaVersion
        ' Covers every failure to read the version, including a connection that cannot be opened.
        If Not actualVersion.HasValue Then
            Return DatabaseSchemaMismatchEnum.ExceptionOccurred
        ElseIf actualVersion.Value < expectedVersion Then
            Return DatabaseSchemaMismatchEnum.DatabaseOutOfDate
        ElseIf actualVersion.Value > expectedVersion Then
            Return DatabaseSchemaMismatchEnum.ApplicationOutOfDate
        Else
            Return DatabaseSchemaMismatchEnum.SchemaMatches
        End If
    End Function

    ''' <summary>
    ''' The condition is a complete query that runs as given. The result is True when it returns at
    ''' least one row.
    ''' </summary>
    Protected Function Exists(condition As String, sqlTransaction As SqlTransaction) As Boolean
        Using sqlCmd = New SqlClient.SqlCommand(condition) With {
                                                                 .Connection = sqlTransaction.Connection,
                                                                 .Transaction = sqlTransaction
                                                                 }
            Using sqlDr As SqlClient.SqlDataReader = sqlCmd.ExecuteReader
                Return sqlDr.HasRows
            End Using
        End Using
    End Function

    ''' <summary> Returns a single value (of the specified selectField's type) extracted from a given table after performing the specified 
    ''' where search.
    ''' </summary>
    Protected Function [Select](Of T)(selectField As String, fromTableWhereCondition As String, sqlTransaction As SqlTransaction) As T
        Using sqlcmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(String.Format("SELECT {0} {1}", selectField, fromTableWhereCondition)) With {
                .Connection = sqlTransaction.Connection,
                .Transaction = sqlTransaction
        }
            ' T must be the exact CLR type of the returned value, because DirectCast does not
            ' convert. For example, an int column read as Long throws. A DBNull value throws as
            ' well.
            Return DirectCast(sqlcmd.ExecuteScalar, T)
        End Using
    End Function

    Protected Function SelectCount(tableName As String, sqlTransaction As SqlTransaction, Optional ByVal whereCondition As String = "") As Integer

        ' whereCondition is appended verbatim after the table name, so it must include the WHERE
        ' keyword. Empty means every row is counted.
        Using sqlcmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(String.Format("SELECT Count(*) FROM {0} {1}", tableName, whereCondition)) With {
                .Connection = sqlTransaction.Connection,
                .Transaction = sqlTransaction
        }
            Return DirectCast(sqlcmd.ExecuteScalar, Integer)
        End Using

    End Function

    ''' <summary> Checks whether the database connection or login can access the database. 
    ''' Returns true if a user with this name and password needn't upgrade the database. 
    ''' This can occur for several reasons including... the database has been upgraded by a 
    ''' different user to one specified here, the user themselves has upgraded the database 
    ''' and they are now reconnecting, the user has an optimistic timeout and has lost their 
    ''' connection.</summary>
    Public Overridable Function CanUserLogonUpgradeDatabase(logonName As String, password As String, sqlConnection As SqlConnection, isOnlineDatabase As Boolean) As UpdateDatabaseResultEnum
        ' The base answer is always No. Applications that allow upgrades override this.
        Return UpdateDatabaseResultEnum.No
    End Function

    ''' <summary>
    ''' Carries the text, caption, buttons and icon of a message for a user interface to display. No
    ''' UI types are referenced here.
    ''' </summary>
    Public Class MessageBoxEventArgs
        Inherits EventArgs
        Public Enum MessageBoxButtonsEnum
            OK
            OKCancel
            AbortRetryIgnore
            YesNoCancel
            YesNo
            RetryCancel
        End Enum

        Public Enum MessageBoxIconEnum
            ''' <summary>
            ''' Several names share a value (16, 48 and 64), so converting one of these values back
            ''' to a name may return any of its aliases.
            ''' </summary>
            Asterisk = 64
            [Error] = 16
            Exclamation = 48
            Hand = 16
            Information = 64
            None = 0
            Question = 32
            [Stop] = 16
            Warning = 48
        End Enum

        Private m_Caption As String, m_MessageText As String, m_MessageBoxButtons As MessageBoxButtonsEnum, m_MessageBoxIcon As MessageBoxIconEnum

        Public Sub New(messageText As String, caption As String, messageBoxButtons As MessageBoxButtonsEnum, messageBoxIcon As MessageBoxIconEnum)
            m_Caption = caption
            m_MessageText = messageText
            m_MessageBoxButtons = messageBoxButtons
            m_MessageBoxIcon = messageBoxIcon
        End Sub

        Public ReadOnly Property MessageText As String
            Get
                Return m_MessageText
            End Get
        End Property

        Public ReadOnly Property Caption As String
            Get
                Return m_Caption
            End Get
        End Property

        Public ReadOnly Property MessageBoxButtons As MessageBoxButtonsEnum
            Get
                Return m_MessageBoxButtons
            End Get
        End Property

        Public ReadOnly Property MessageBoxIcon As MessageBoxIconEnum
            Get
                Return m_MessageBoxIcon
            End Get
        End Property

    End Class

    Public Enum DatabaseSchemaMismatchEnum
        DatabaseOutOfDate
        SchemaMatches
        ApplicationOutOfDate
        ExceptionOccurred
    End Enum

    Public Enum UpdateDatabaseResultEnum
        No
        Yes
        UserDoesntExist
        PasswordIncorrect
    End Enum

#Region "Sql Scripting Base classes and documentation"

    ''' <summary>
    ''' Base for placeholder scripts. It does not read or write the version or the semaphore, and it
    ''' always reports version 0.
    ''' </summary>
    Private MustInherit Class XXSqlScript
        Inherits CsSqlScript
        Protected Overrides Sub SetDatabaseSemaphore(semaphoreID As Guid?)
            If semaphoreID.HasValue Then
                Dim str As String = "'" & semaphoreID.Value.ToString & "'"
            End If
        End Sub
        Protected Overrides Function GetDatabaseSemaphore() As Guid?
            Return Nothing
        End Function
        Protected Overrides Sub SetDatabaseVersion()
            ' no need to do anything
        End Sub
        Protected Overrides Function GetDatabaseVersion() As Integer
            Return 0
        End Function
    End Class

#End Region

End Class
