Imports System.Data.SqlClient

''' <summary>A code and a domain of the tests' own, kept in TestCode and TestDomain of the SQL Server stand-in.</summary>
Public Class TestCode
    Inherits CodeBase

    ''' <summary>
    ''' The composite primary key makes a code number unique only within its domain, so (7, 1) and
    ''' (8, 1) can both exist, as the E11 test inserts.
    ''' </summary>
    Public Const CREATE_TABLE As String = "CREATE TABLE TestCode (DomainNumber int NOT NULL, CodeNumber int NOT NULL, Name nvarchar(100) NULL, Description nvarchar(max) NULL, Active bit NOT NULL, " &
        "String1 nvarchar(max) NULL, String2 nvarchar(max) NULL, String3 nvarchar(max) NULL, String4 nvarchar(max) NULL, String5 nvarchar(max) NULL, Integer1 int NULL, Integer2 int NULL, Integer3 int NULL, " &
        "Boolean1 bit NULL, Boolean2 bit NULL, Boolean3 bit NULL, AuditDate1UTC datetime NULL, AuditDate2UTC datetime NULL, AuditDate3UTC datetime NULL, PRIMARY KEY (DomainNumber, CodeNumber))"

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return "TestCode"
        End Get
    End Property

    ''' <summary>
    ''' Loads the codes chosen by options. The builder reads from options.CodeDatabaseTableName, and
    ''' the inner join to a filter table that the options create and fill keeps only rows whose
    ''' DomainNumber and CodeNumber both match a filter row.
    ''' </summary>
    Public Shared Function Load(options As CodeLoadOptions, conn As SqlConnection, trans As SqlTransaction) As IEnumerable(Of TestCode)
        Dim builder = GetLoadBuilder(Of TestCode)(Nothing)
        builder.DatabaseTable = options.CodeDatabaseTableName
        ' The filter table is made on the same connection and transaction as the load, so the join
        ' can see it. It is disposed when the Using ends, after builder.Load has run.
        Using table = options.CreateAndPopulateFilterTable(conn, trans)
            builder.DatabaseTableJoinQuery = "INNER JOIN " & table.FilterTableName & " f ON f.DomainNumber = t.DomainNumber AND f.CodeNumber = t.CodeNumber"
            Return builder.Load(conn, trans)
        End Using
    End Function

    Public Overrides Sub ReloadFromDatabase(Optional sqlconn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
        ' The returned sequence is not kept. The refresh relies on a load merging rows into
        ' instances already registered under the same key, as the E9 test shows for widgets.
        Load(New CodeLoadOptions With {.DomainNumber = DomainNumber, .CodeNumber = CodeNumber, .CodeDatabaseTableName = "TestCode"}, sqlconn, sqlTrans)
    End Sub
End Class

Public Class TestDomain
    Inherits DomainBase(Of TestCode)

    Public Const CREATE_TABLE As String = "CREATE TABLE TestDomain (DomainNumber int NOT NULL PRIMARY KEY, Name nvarchar(50) NULL, Description nvarchar(500) NULL, Active bit NOT NULL)"

    ''' <summary>
    ''' Shared by every TestDomain and returned by GetConnectivity, so it must be set before a
    ''' domain late-loads its codes, as E11 does.
    ''' </summary>
    Public Shared Property Connectivity As ConnectivitySqlConnection

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return "TestDomain"
        End Get
    End Property

    Protected Overrides Function GetCodeLoadMethod() As Func(Of CodeLoadOptions, SqlConnection, SqlTransaction, IEnumerable(Of TestCode))
        Return AddressOf TestCode.Load
    End Function

    Protected Overrides Function GetConnectivity() As ConnectivitySqlConnection
        Return Connectivity
    End Function

    Protected Overrides Function GetCodeDatabaseTableName() As String
        Return "TestCode"
    End Function

    ''' <summary>
    ''' Starts from the base options and asks for a primary key on the temporary filter table.
    ''' </summary>
    Protected Overrides Function GetCodeLoadOptions() As CodeLoadOptions
        Dim options = MyBase.GetCodeLoadOptions()
        options.CreatePrimaryKeyOnTempTable = True
        Return options
    End Function

    Public Shared Function LoadAll(conn As SqlConnection) As List(Of TestDomain)
        Dim builder = GetLoadBuilder(Of TestDomain)(Nothing)
        builder.DatabaseTable = "TestDomain"
        Return builder.Load(conn)
    End Function
End Class
