Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets

<Collection("SQL Server")>
Public Class ConnectivityTests
    Private ReadOnly m_Sql As SqlServerFixture

    Public Sub New(sql As SqlServerFixture)
        m_Sql = sql
    End Sub

    <Fact>
    Public Sub Q6_ValidateAgainstTheStandInAndAgainstNothing()
        Dim connectivity = m_Sql.GetConnectivity()
        connectivity.Validate()
        Assert.True(connectivity.IsValid())
        Assert.Null(connectivity.Exception)
        Using conn = connectivity.GetSqlConnection()
            conn.Open()
            ' The parameter 41 comes back as 42 only if the command reached the server and ran
            ' there.
            Using cmd As New SqlCommand("SELECT @a + 1 AS Answer, N'text' AS Word", conn)
                cmd.Parameters.AddWithValue("@a", 41)
                Using reader = cmd.ExecuteReader()
                    Assert.True(reader.Read())
                    Assert.Equal(42, reader.GetInt32(0))
                    Assert.Equal("text", reader.GetString(1))
                End Using
            End Using
        End Using

        ' Binding port 0 lets the system pick a free port, and stopping the listener at once
        ' leaves nothing listening there. The connection is therefore refused, and the 2-second
        ' timeout keeps the failure quick.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim unusedPort = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim nowhere As New ConnectivitySqlConnection("Nowhere", "Tests")
        nowhere.Initialise("Data Source=127.0.0.1," & unusedPort & ";Initial Catalog=Foundation;Encrypt=False;Connect Timeout=2")
        ' Validate records the SqlException in Exception and marks the connectivity invalid; the
        ' test expects no exception to escape.
        nowhere.Validate()
        Assert.False(nowhere.IsValid())
        Assert.IsType(Of SqlException)(nowhere.Exception)
    End Sub
End Class
