''' <summary>
''' Raised when a column name is already taken in a data source. It carries the table and column
''' so Message can name them.
''' </summary>
<Serializable()> _
Public Class ColumnExistsException
    Inherits FileFormatException
    Private _table As DataTable
    Private _column As DataColumn
    Sub New()
    End Sub

    Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Sub New(ByVal message As String, ByVal innerException As System.Exception)
        MyBase.New(message, innerException)
    End Sub

    Sub New(ByVal message As String, ByVal innerException As System.Exception, ByVal table As DataTable, ByVal column As TableColumn)
        MyBase.New(message, innerException)
        ' table must be a DataTable and column a DataColumn, or the cast throws
        ' InvalidCastException.
        _table = CType(table, DataTable)
        _column = CType(column, DataColumn)
    End Sub

    Sub New(ByVal message As String, ByVal table As Table)
        MyBase.New(message, table)
        _table = CType(table, DataTable)
    End Sub

    Sub New(ByVal message As String, ByVal table As Table, ByVal column As TableColumn)
        MyBase.New(message, table)
        _table = CType(table, DataTable)
        _column = CType(column, DataColumn)
    End Sub

    ''' <summary>
    ''' Without a table, this is the base message. With a table only, the alias is appended.
    ''' With a column, the text is replaced entirely, for example "Attempted to add duplicate
    ''' column [Id] to the data source: Orders."
    ''' </summary>
    Public Overrides ReadOnly Property Message() As String
        Get
            If _table Is Nothing Then Return MyBase.Message
            If _column Is Nothing Then
                Return MyBase.Message & "Data source name: " & _table.AliasName & "."
            Else
                Return "Attempted to add duplicate column [" & _column.Name & "] to the data source: " & _table.AliasName & "."
            End If
        End Get
    End Property
End Class


''' <summary>
''' Column is Nothing unless the constructor that takes a column was used.
''' </summary>
<Serializable()> _
Public Class ColumnNameException
    Inherits FileFormatException
    Private _column As DataColumn

    Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Sub New(ByVal message As String, ByVal innerException As System.Exception)
        MyBase.New(message, innerException)
    End Sub

    Sub New(ByVal message As String, ByVal column As TableColumn)
        MyBase.New(message)
        _column = CType(column, DataColumn)
    End Sub

    Public Overrides ReadOnly Property Message() As String
        Get
            Return MyBase.Message
        End Get
    End Property

    ReadOnly Property Column() As DataColumn
        Get
            Return _column
        End Get
    End Property
End Class

Public Class TableExistsException
    Inherits Exception
    Private _table As Table

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Public Sub New(ByVal message As String, ByVal table As Table)
        MyBase.New(message)
        _table = table
    End Sub

    Public Overrides ReadOnly Property Message() As String
        Get
            Return MyBase.Message
        End Get
    End Property
End Class

''' <summary>
''' Thrown by Table.AliasName when the alias contains a dot.
''' </summary>
Public Class TableNameException
    Inherits Exception

    Private _table As Table

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Public Sub New(ByVal message As String, ByVal table As Table)
        MyBase.New(message)
        _table = table
    End Sub

    Public Overrides ReadOnly Property Message() As String
        Get
            Return MyBase.Message
        End Get
    End Property
End Class
