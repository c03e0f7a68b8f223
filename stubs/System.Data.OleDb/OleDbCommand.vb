' Stand-in for System.Data.OleDb.OleDbCommand (Windows only), handing on to Microsoft.Data.Sqlite.
' As in OLE DB, each "?" marker outside quotes takes the parameter at its position, in the order the
' parameters were added.

Imports System.Text
Imports Microsoft.Data.Sqlite

Public Class OleDbCommand
    Private ReadOnly _parameters As New OleDbParameterCollection()

    Public Property CommandText() As String
    Public Property CommandType() As CommandType = CommandType.Text
    Public Property Connection() As OleDbConnection

    Public ReadOnly Property Parameters() As OleDbParameterCollection
        Get
            Return _parameters
        End Get
    End Property

    Public Function ExecuteScalar() As Object
        Using command As SqliteCommand = CreateCommand()
            Return command.ExecuteScalar()
        End Using
    End Function

    Public Function ExecuteReader() As OleDbDataReader
        Return New OleDbDataReader(CreateCommand())
    End Function

    ''' <summary>
    ''' Names the n-th "?" marker @p&lt;n&gt; and binds the n-th parameter to it.
    ''' </summary>
    Private Function CreateCommand() As SqliteCommand
        Dim text As New StringBuilder()
        Dim quote As Char = Nothing
        Dim marker As Integer = 0
        For Each symbol As Char In CommandText
            If quote <> Nothing Then
                If symbol = quote Then quote = Nothing
            ElseIf symbol = "'"c OrElse symbol = """"c Then
                quote = symbol
            ElseIf symbol = "?"c Then
                marker += 1
                text.Append("@p" & marker)
                Continue For
            End If
            text.Append(symbol)
        Next
        Dim command As SqliteCommand = Connection.Sqlite.CreateCommand()
        command.CommandText = text.ToString()
        Dim position As Integer = 0
        For Each parameter As OleDbParameter In _parameters
            position += 1
            Dim bound As SqliteParameter = command.Parameters.AddWithValue("@p" & position, parameter.ToSqliteValue())
            If parameter.Size > 0 Then bound.Size = parameter.Size
        Next
        Return command
    End Function
End Class

''' <summary>
''' Stand-in for System.Data.OleDb.OleDbDataReader: the rows of one executed command.
''' </summary>
Public Class OleDbDataReader
    Private ReadOnly _command As SqliteCommand
    Private ReadOnly _reader As SqliteDataReader

    Friend Sub New(ByVal command As SqliteCommand)
        _command = command
        _reader = command.ExecuteReader()
    End Sub

    Public Function Read() As Boolean
        Return _reader.Read()
    End Function

    Public Sub Close()
        _reader.Close()
        _command.Dispose()
    End Sub
End Class
