' Holds the settings for one aliased SQL Server database and hands out connections built from
' them. Initialise parses a connection string into a SqlConnectionStringBuilder, fills in the
' application name, timeout and default credentials, and clears any earlier validation; Validate
' opens a test connection and records success or the exception. GetSqlConnection validates
' whenever the connection is not yet known to be valid, then returns a new SqlConnection per call.
' The display members read the builder, returning Nothing or False rather than throwing while
' uninitialised.
Imports System.Data.SqlClient

<DebuggerDisplay("Server = {m_SqlConnectionStringBuilder.DataSource}, Database = {m_SqlConnectionStringBuilder.InitialCatalog}, UserID = {m_SqlConnectionStringBuilder.UserID}, IntegratedSecurity = {m_SqlConnectionStringBuilder.IntegratedSecurity}, ApplicationName = {m_SqlConnectionStringBuilder.ApplicationName}")>
Public Class ConnectivitySqlConnection

    Private m_ApplicationName As String
    ''' <summary>
    ''' Cleared by every Initialise call and set only by a successful Validate, so GetSqlConnection
    ''' tests the server again after each re-initialise.
    ''' </summary>
    Private m_IsValid As Boolean
    Private m_DatabaseAlias As String
    ''' <summary>
    ''' Holds the failure from the last Initialise or Validate; success in either clears it.
    ''' </summary>
    Private m_Exception As Exception
    ''' <summary>
    ''' Nothing until a successful Initialise and reset to Nothing when Initialise fails;
    ''' IsInitialised checks exactly this.
    ''' </summary>
    Private m_SqlConnectionStringBuilder As SqlConnectionStringBuilder
    ''' <summary>
    ''' The application name an empty builder reports, used by Initialise to tell whether the
    ''' connection string set one of its own.
    ''' </summary>
    Private Shared s_DefaultApplicationName As String = New SqlConnectionStringBuilder().ApplicationName

    Private Sub New()
        ' no default public constructor 
    End Sub

    ''' <summary>
    ''' Both arguments must be non-blank; the connection cannot be used until Initialise succeeds.
    ''' </summary>
    Public Sub New(ByVal databaseAlias As String, ByVal applicationName As String)

        If String.IsNullOrWhiteSpace(databaseAlias) Then
            Throw New ArgumentNullException(NameOf(databaseAlias), "Must supply a Database Alias to a ConnectivitySqlConnection.")
        End If

        If String.IsNullOrWhiteSpace(applicationName) Then
            Throw New ArgumentNullException(NameOf(applicationName), "Must supply an Application Name to a ConnectivitySqlConnection.")
        End If

        m_DatabaseAlias = databaseAlias
        m_ApplicationName = applicationName

    End Sub

    Public ReadOnly Property DatabaseAlias() As String
        <DebuggerStepThrough>
        Get
            Return m_DatabaseAlias
        End Get
    End Property

    Public ReadOnly Property Exception() As Exception
        <DebuggerStepThrough>
        Get

            Return m_Exception

        End Get
    End Property


    Public Overridable ReadOnly Property Schema As String
        Get
            Return "dbo"
        End Get
    End Property

    ''' <summary>
    ''' Throws rather than returning Nothing: the stored exception is rethrown if there is one,
    ''' otherwise an InvalidOperationException naming the alias.
    ''' </summary>
    Public ReadOnly Property StringBuilder() As SqlConnectionStringBuilder
        <DebuggerStepThrough>
        Get

            If IsInitialised() Then
                Return m_SqlConnectionStringBuilder
            Else
                If m_Exception Is Nothing Then
                    Throw New InvalidOperationException("ConnectivitySqlConnection for " & m_DatabaseAlias & " has not been initialised.")
                Else
                    Throw m_Exception
                End If
            End If

        End Get
    End Property

    ''' <summary>
    ''' Used by Initialise only under SQL authentication when the string gives no user, and by the
    ''' tooltip to leave out a user equal to it.
    ''' </summary>
    Protected Overridable ReadOnly Property DefaultUserID() As String
        Get
            Return "Companion"
        End Get
    End Property

    Protected Overridable ReadOnly Property DefaultPassword() As String
        Get
            Return "<password>"
        End Get
    End Property

    ''' <summary>
    ''' These readers check IsInitialised first so they return Nothing or False instead of letting
    ''' StringBuilder throw.
    ''' </summary>
    Public ReadOnly Property Database() As String
        Get
            Return If(Not IsInitialised(), Nothing, StringBuilder.InitialCatalog)
        End Get
    End Property

    Public ReadOnly Property AuthenticationType() As String
        Get
            Return If(IntegratedSecurity, "Windows Authentication", "SQL Server Authentication")
        End Get
    End Property

    Public ReadOnly Property IntegratedSecurity() As Boolean
        Get
            Return If(Not IsInitialised(), False, StringBuilder.IntegratedSecurity)
        End Get
    End Property

    Public ReadOnly Property Server() As String
        Get
            Return If(Not IsInitialised(), Nothing, StringBuilder.DataSource)
        End Get
    End Property

    Public ReadOnly Property UserID() As String
        Get
            ' Nothing under Windows authentication, so the tooltip never lists a user in that
            ' case.
            Return If(Not IsInitialised() Or IntegratedSecurity, Nothing, StringBuilder.UserID)
        End Get
    End Property

    Public Function GetStatusToolTipSingleLine() As String
        ' Blank entries are dropped before joining, e.g. the server, database and authentication
        ' lines become one comma-separated line.
        Return String.Join(", ", GetStatusToolTipLines().Where(Function(s) Not String.IsNullOrWhiteSpace(s)))
    End Function

    Public Function GetStatusToolTipMultiLine() As String
        Return String.Join(vbCrLf, GetStatusToolTipLines().Where(Function(s) Not String.IsNullOrWhiteSpace(s)))
    End Function

    Private Function GetStatusToolTipLines() As List(Of String)
        Dim result As New List(Of String)
        With result

            If IsInitialised() Then
                .Add("Server: " & Server)
                .Add("Database: " & Database)
                .Add("Authentication type: " & AuthenticationType)
                ' UserID is non-null here because the connection is initialised and not
                ' integrated; the user is listed only when it differs from DefaultUserID.
                If Not IntegratedSecurity AndAlso Not UserID.Equals(DefaultUserID) Then
                    .Add("User: " & UserID)
                End If
            Else
                .Add("Connection not initialised")
            End If

        End With
        Return result
    End Function

    ''' <summary>
    ''' Each call returns a new SqlConnection owned by the caller; an initialised connection not yet
    ''' validated, or one that failed before, is validated by opening a test connection first.
    ''' </summary>
    Public Function GetSqlConnection() As SqlConnection
        If IsValid() Then
            Return New SqlConnection(StringBuilder.ConnectionString)
        ElseIf IsInitialised() Then
            Validate()
            If IsValid() Then
                Return New SqlConnection(StringBuilder.ConnectionString)
            Else
                ' Exception here is the one Validate has just recorded.
                Throw New Exception("ConnectivitySqlConnection for " & DatabaseAlias & " - " & Exception.Message)
            End If
        Else
            Throw New Exception("ConnectivitySqlConnection for " & m_DatabaseAlias & " has not been initialised.")
        End If
    End Function

#Disable Warning BC42301 ' XML comment block must immediately precede the language element to which it applies.
    ''' <summary>
    ''' Initialises the connection factory to use connection string and connection timeout.
    ''' </summary>
    ''' <param name="connectionString">The connection string to </param>
#Enable Warning BC42301 ' XML comment block must immediately precede the language element to which it applies.
    ''' <summary>
    ''' Returns False instead of throwing: any failure, including a blank or unparsable string, is
    ''' stored in Exception and leaves the connection uninitialised.
    ''' </summary>
    Public Function Initialise(ByVal connectionString As String, Optional ByVal connectionTimeout As Integer? = Nothing) As Boolean

        Try

            If String.IsNullOrWhiteSpace(connectionString) Then
                Throw New ArgumentException("Connection String cannot be Empty or Spaces", NameOf(connectionString))
            End If

            m_SqlConnectionStringBuilder = New SqlConnectionStringBuilder(connectionString)

            With m_SqlConnectionStringBuilder

                ' Replaced only when the string did not set its own name, e.g. a string without an
                ' Application Name key keeps the builder default and so receives
                ' m_ApplicationName.
                If .ApplicationName = s_DefaultApplicationName Then
                    .ApplicationName = m_ApplicationName
                End If

                ' Overrides any timeout in the string only when a value is supplied.
                If connectionTimeout IsNot Nothing Then
                    .ConnectTimeout = connectionTimeout.Value
                End If

                ' Under SQL authentication a blank user or password is filled from DefaultUserID
                ' and DefaultPassword; values present in the string are kept.
                If Not .IntegratedSecurity Then
                    If String.IsNullOrWhiteSpace(.UserID) Then
                        .UserID = DefaultUserID
                    End If
                    If String.IsNullOrWhiteSpace(.Password) Then
                        .Password = DefaultPassword
                    End If
                End If

            End With

            m_Exception = Nothing
            Return True

        Catch ex As Exception
            m_Exception = ex
            m_SqlConnectionStringBuilder = Nothing
            Return False
        Finally
            ' Runs on success and failure alike, so a new string is never treated as valid until
            ' Validate has opened it.
            m_IsValid = False
        End Try

    End Function

    Public Function IsInitialised() As Boolean
        Return m_SqlConnectionStringBuilder IsNot Nothing
    End Function

    Public Function IsValid() As Boolean
        Return IsInitialised() And m_IsValid
    End Function

    ''' <summary>
    ''' Records the outcome instead of throwing, and the Using block closes the test connection;
    ''' when uninitialised, an existing Initialise failure is kept as the reason rather than
    ''' replaced.
    ''' </summary>
    Public Sub Validate()

        If IsInitialised() Then

            Try

                Using connection As SqlConnection = New SqlConnection(m_SqlConnectionStringBuilder.ConnectionString)
                    connection.Open()
                End Using

                m_Exception = Nothing
                m_IsValid = True

            Catch ex As Exception

                m_Exception = ex
                m_IsValid = False

            End Try

        Else

            m_IsValid = False

            If m_Exception Is Nothing Then
                m_Exception = New InvalidOperationException("ConnectivitySqlConnection for " & m_DatabaseAlias & " has not been initialised.")
            End If

        End If

    End Sub

#Disable Warning BC42301 ' XML comment block must immediately precede the language element to which it applies.
    ''' <summary>
    ''' Updates the application name on the connection.
    ''' </summary>
#Enable Warning BC42301 ' XML comment block must immediately precede the language element to which it applies.
    ''' <summary>
    ''' Keeps the stored name and any current builder in step, so later Initialise calls and
    ''' connections created afterwards both use it; the validation state is left unchanged.
    ''' </summary>
    Public Sub SetApplicationName(ByVal newApplicationName As String)
        m_ApplicationName = newApplicationName
        If m_SqlConnectionStringBuilder IsNot Nothing Then
            m_SqlConnectionStringBuilder.ApplicationName = newApplicationName
        End If
    End Sub

End Class
