Imports System.Data.SqlClient
Imports SqlServerStandIn

''' <summary>Starts the SQL Server stand-in once for the tests that need it, on a free port.</summary>
Public Class SqlServerFixture
    Implements IDisposable

    Public ReadOnly Server As New TdsServer(0)

    ''' <summary>The library's own tables, from the schema that ships with it.</summary>
    Public Sub New()
        Execute(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema.sql")))
    End Sub

    Public ReadOnly Property ConnectionString As String
        Get
            Return "Data Source=127.0.0.1," & Server.Port & ";Initial Catalog=Foundation;User ID=tester;Password=secret;Encrypt=False;Connect Timeout=5"
        End Get
    End Property

    Public Function GetConnectivity() As ConnectivitySqlConnection
        Dim connectivity As New ConnectivitySqlConnection("Foundation", "Tests")
        connectivity.Initialise(ConnectionString)
        Return connectivity
    End Function

    ''' <summary>Runs SQL on a new connection and gives what ExecuteNonQuery gives.</summary>
    Public Function Execute(sql As String) As Integer
        Using conn As New SqlConnection(ConnectionString)
            conn.Open()
            Using cmd As New SqlCommand(sql, conn)
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub
End Class

<CollectionDefinition("SQL Server")>
Public Class SqlServerCollection
    Implements ICollectionFixture(Of SqlServerFixture)
End Class
