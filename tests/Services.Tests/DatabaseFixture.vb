Imports Npgsql
Imports Processors.Data

''' <summary>
''' A fresh database for one test class on the local server, migrated through the service as a
''' caller would, and dropped afterwards.
''' </summary>
Public Class DatabaseFixture
    Implements IDisposable

    Public Sub New()
        Dim server As String = If(Environment.GetEnvironmentVariable("TEST_DB"), "Host=127.0.0.1;Username=postgres;Password=postgres")
        _serverConnectionString = server
        DatabaseName = "docupro_test_" & Guid.NewGuid().ToString("N")
        _Execute($"CREATE DATABASE {DatabaseName}")
        ConnectionString = New NpgsqlConnectionStringBuilder(server) With {.Database = DatabaseName, .Pooling = False}.ConnectionString
        Call New UtilitiesService(ConnectionString).PerformDatabaseMigrations()
    End Sub

    Public ReadOnly Property ConnectionString As String
    Public ReadOnly Property DatabaseName As String
    Private ReadOnly _serverConnectionString As String

    ''' <summary>For rows that no job writes, put in as test input.</summary>
    Public Function CreateContext() As DocuProContext
        Return New DocuProContext(ConnectionString)
    End Function

    Private Sub _Execute(sql As String)
        Using connection As New NpgsqlConnection(_serverConnectionString)
            connection.Open()
            Using command As New NpgsqlCommand(sql, connection)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Execute($"DROP DATABASE IF EXISTS {DatabaseName} WITH (FORCE)")
    End Sub
End Class
