Imports System.Text
Imports System.Data.SqlClient

Public MustInherit Class CsSqlScriptBase

#Region "Private/Protected Declarations"
    Protected Const COLUMN_LENGTH_MAX As Int32 = -1
#End Region

#Region "Public Events"
    Public Event Print(message As String)

    Public Event CreateMessageBox As Action(Of Object, DatabaseSchemaManagement.MessageBoxEventArgs)

    Public Sub OnPrint(message As String)
        If (PrintEvent IsNot Nothing) Then
            RaiseEvent Print(message)
        End If
    End Sub

    Protected Sub OnCreateMessageBox(e As DatabaseSchemaManagement.MessageBoxEventArgs)
        If CreateMessageBoxEvent IsNot Nothing Then
            RaiseEvent CreateMessageBox(Me, e)
        End If
    End Sub

#End Region

#Region "Public Properties"
    Public ReadOnly Property ActualChanges As Int32
        Get
            Return m_ActualChanges
        End Get
    End Property

    Public ReadOnly Property PossibleChanges As Int32
        Get
            Return m_PossibleChanges
        End Get
    End Property

    Public Property AuthenticationName As String

    Public Property IsExecutingOnOfflineDatabase As Boolean

    Public ReadOnly Property DatabaseSqlTransaction As SqlTransaction
        Get
            Return m_SqlTransaction
        End Get
    End Property

    Public ReadOnly Property CommandTimeout As Int32
        Get
            ' Timeouts below 300 are raised to 300, so the default of -1 gives 300. A value of 600
            ' is kept as 600.
            Return Math.Max(m_CommandTimeOut, 300)
        End Get
    End Property

    Public MustOverride ReadOnly Property SqlScriptVersion As Int32
    Protected MustOverride Sub ExecuteSQLScriptStub()
    Protected MustOverride Sub SetDatabaseSemaphore(semaphoreID As Guid?)
    Protected MustOverride Function GetDatabaseSemaphore() As Guid?
    Protected MustOverride Sub SetDatabaseVersion()
    Protected MustOverride Function GetDatabaseVersion() As Int32
#End Region

#Region "Public Methods"
    Public Enum SQLScriptExecutionEnum
        VersionMismatch
        UpgradeInProgress
        SimultaneousUpgrade
        CompletedSuccessfully
    End Enum

    Public Function ExecuteScript(sqlConnection As SqlConnection, Optional commandTimeout As Int32 = -1) As SQLScriptExecutionEnum
        '--->   Setup.
        m_CommandTimeOut = commandTimeout
        Me.m_SqlTransaction = sqlConnection.BeginTransaction

        ' This runs inside the first transaction but before the main Try; a failure here rolls back
        ' that transaction, and no unlock is needed since the semaphore is not yet set.
        Try
            Me.PreExecuteScriptWork()
        Catch
            Me.m_SqlTransaction.Rollback()
            Me.m_SqlTransaction.Dispose()
            Me.m_SqlTransaction = Nothing
            Throw
        End Try

        '--->   Get the type specific Header info.
        Dim sqlLegacyScptVersion As String = String.Empty
        Dim sqlFixupScrVersion As String = String.Empty
        ' Only legacy scripts carry application versions. Other scripts print no range.
        If (TypeOf Me Is DatabaseSchemaManagement.CsSqlLegacyScript) Then
            Dim sqlScript = DirectCast(Me, DatabaseSchemaManagement.CsSqlLegacyScript)
            sqlLegacyScptVersion = " (" & sqlScript.FromApplicationVersion & " to " & sqlScript.ToApplicationVersion & ")"
            sqlFixupScrVersion = " (" & sqlScript.ToApplicationVersion & ")"
        End If

        Me.OnPrint(String.Format("{0} SQL Upgrade Script Version {1}{2}.", ProductName, Me.SqlScriptVersion.ToString(), sqlLegacyScptVersion))

        ' Each run gets its own ID. Comparing it at the end shows whether another run overwrote
        ' the semaphore.
        Dim CurrentRun As Guid = Guid.NewGuid
        Dim semaphoreCommitted As Boolean = False

        Try
            ' Ensure we can run this script.
            Dim databaseVersion As Int32 = GetDatabaseVersion()
            ' A script only applies one version step. For example, script 12 runs only when the
            ' database is at version 11.
            If (databaseVersion <> Me.SqlScriptVersion - 1) Then
                Me.OnPrint(String.Format("Script cannot be executed on current Database version. Current Database version is {0}.", databaseVersion.ToString))
                Return SQLScriptExecutionEnum.VersionMismatch
            End If

            '--->   Execute the User Script.
            ' Ensure the Semaphore is not set to a value, if it is; an upgrade is in known to be in progress.  Do not execute this script.
            If (GetDatabaseSemaphore().HasValue) Then
                Me.OnPrint("Upgrade is already in progress.")
                Return SQLScriptExecutionEnum.UpgradeInProgress
            End If

            SetDatabaseSemaphore(CurrentRun) ' Set database semaphore to CurrentRun.
            ' Moved the Commit and new SqlTransaction after setting the semaphore. The semaphore needs to be in place as soon as possible.
            Dim databaseSqlConnection As SqlConnection = m_SqlTransaction.Connection
            ' Commit the semaphore at once so other sessions see the lock before the long script
            ' runs. The script itself then runs in a fresh transaction on the same connection.
            m_SqlTransaction.Commit()
            semaphoreCommitted = True
            m_SqlTransaction.Dispose()
            m_SqlTransaction = databaseSqlConnection.BeginTransaction
            ExecuteSQLScriptStub()

            ' In development the version is not advanced, so the same script can be run again.
            If (Not Me.InDevelopment) Then
                Me.OnPrint(String.Format("Setting database to Version {0}{1}.", Me.SqlScriptVersion.ToString(), sqlFixupScrVersion))
                '--->   After Script has completed successfully, update the DatabaseVersion.
                SetDatabaseVersion()
            End If

            ' Check the semaphore to see if someone did the same thing at the same time.  If the semaphore is our CurrentRun, then commit, otherwise revert changes, something bad has happened.
            If (GetDatabaseSemaphore() = CurrentRun) Then
                ' No one snuck in and did the same thing we were trying to do.  Unset the semaphore and commit the changes.
                SetDatabaseSemaphore(Nothing)
                ' Clearing the semaphore, the script changes and the new version are all committed
                ' together.
                m_SqlTransaction.Commit()
            Else
                ' Someone fouled up and did the same thing we just did, forget our changes and exit.  This is an unlikely thing to ever happen.
                Me.OnPrint("Multiple Upgrades have been sent to the Database. Reverting your changes to prevent damage.")
                ' This reverts the script and the version change. The semaphore is left as the
                ' other run set it.
                m_SqlTransaction.Rollback()
                Return SQLScriptExecutionEnum.SimultaneousUpgrade
            End If
        Catch ex As Exception
            Dim errorMessage As New System.Text.StringBuilder
            errorMessage.AppendLine(String.Format("An error occured during execution of script {0}; changes have been rolled-back.", SqlScriptVersion.ToString))
            errorMessage.AppendLine(String.Format("{0}: {1}", ex.GetType.Name, ex.Message))
            Me.OnPrint(errorMessage.ToString)

            Dim databaseSqlConnection As SqlConnection = m_SqlTransaction.Connection
            m_SqlTransaction.Rollback()
            m_SqlTransaction.Dispose()
            ' The failed work is rolled back first, and, if this run committed the semaphore, it is
            ' cleared in a separate committed transaction so the lock is not left set. The original
            ' exception is then rethrown.
            If semaphoreCommitted Then
                m_SqlTransaction = databaseSqlConnection.BeginTransaction
                SetDatabaseSemaphore(Nothing) ' Set database semaphore to nothing.
                m_SqlTransaction.Commit()
            End If
            Throw

        Finally
            ' This runs on every path, including the early returns. Those paths never committed
            ' the transaction, so disposing it discards it.
            m_SqlTransaction.Dispose()
            m_SqlTransaction = Nothing

            Try
                ' Errors here are logged and swallowed, so they do not replace the result or the
                ' exception being thrown.
                Me.PostExecuteScriptWork()
            Catch ex As Exception
                Me.OnPrint("Error Encountered in Post Execute Script Work.")
                Me.OnPrint(ex.Message)
                LogFile.EnterException("CsSqlScript_Base.ExecuteScript", ex, "")
            End Try
        End Try

        '--->   After Script has completed, print a summation message.
        Dim print As New System.Text.StringBuilder
        ' This is reached only when the script was committed. Every early return and error exit
        ' skips the summary.
        print.AppendLine(String.Format("SQL Upgrade Script {0} complete.", Me.SqlScriptVersion.ToString()))
        print.AppendLine(String.Format("{0} of {1} updates executed.", Me.ActualChanges, Me.PossibleChanges))
        Me.OnPrint(print.ToString)

        Return SQLScriptExecutionEnum.CompletedSuccessfully
    End Function

    Protected Friend Sub DecrementActualChanges()
        Me.m_ActualChanges -= 1
    End Sub

    Public Sub IncrementActualChanges()
        Me.m_ActualChanges += 1
    End Sub

    Protected Friend Sub DecrementPossibleChanges()
        Me.m_PossibleChanges -= 1
    End Sub

    Public Sub IncrementPossibleChanges()
        Me.m_PossibleChanges += 1
    End Sub
#End Region

#Region "Private/Protected Methods & Properties"
    Public Overridable ReadOnly Property InDevelopment As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property ProductName As String
        Get
            Return My.Application.Info.ProductName
        End Get
    End Property

    Protected Overridable Sub PreExecuteScriptWork()
    End Sub

    Protected Overridable Sub PostExecuteScriptWork()
    End Sub
#End Region

#Region "Private/Protected Declarations"
    Private m_ActualChanges As Int32 = 0
    Private m_PossibleChanges As Int32 = 0
    Private m_SqlTransaction As SqlTransaction = Nothing
    Private m_CommandTimeOut As Int32 = -1
#End Region
End Class
