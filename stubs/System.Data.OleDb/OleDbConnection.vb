' Stand-in for System.Data.OleDb.OleDbConnection, which works on Windows only. The connection
' string names a SQLite database file, "Data Source=orders.db" (an OLE DB connection string's other
' keys, such as Provider, are ignored) or just the file's path; the file must exist. The work is
' handed on to Microsoft.Data.Sqlite.

Imports System.Data.Common
Imports Microsoft.Data.Sqlite

Public Class OleDbConnection
    Implements IDisposable

    Private ReadOnly _connection As SqliteConnection

    Public Sub New(ByVal connectionString As String)
        Dim dataSource As String = connectionString
        If connectionString IsNot Nothing AndAlso connectionString.Contains("=") Then
            Dim builder As New DbConnectionStringBuilder()
            builder.ConnectionString = connectionString
            dataSource = CStr(If(builder.ContainsKey("Data Source"), builder("Data Source"), Nothing))
        End If
        Dim sqlite As New SqliteConnectionStringBuilder()
        sqlite.DataSource = dataSource
        sqlite.Mode = SqliteOpenMode.ReadWrite
        _connection = New SqliteConnection(sqlite.ConnectionString)
    End Sub

    Public ReadOnly Property State() As ConnectionState
        Get
            Return _connection.State
        End Get
    End Property

    Friend ReadOnly Property Sqlite() As SqliteConnection
        Get
            Return _connection
        End Get
    End Property

    Public Sub Open()
        _connection.Open()
    End Sub

    Public Sub Close()
        _connection.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _connection.Dispose()
    End Sub
End Class
