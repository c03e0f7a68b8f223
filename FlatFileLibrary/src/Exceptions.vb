' Defines event arguments that carry a Boolean validation result, and the exceptions raised for
' bad file formats, stopped validation, and duplicate or misnamed columns and tables. The
' file-format family keeps context such as the file, row, table or column, and builds Message from
' it. ColumnExistsException and ColumnNameException inherit from FileFormatException, so their
' base Message already ends with a sentence about the file. When no context was given, each
' override falls back to the plain or base message.
Imports System.Runtime.Serialization
''' <summary>
''' Result can be set after construction, so code that receives the event arguments may overwrite
''' the value it was given.
''' </summary>
Public Class ColumnValidatedEventArgs : Inherits EventArgs
    Dim _result As Boolean

    Public Sub New(ByVal result As Boolean)
        _result = result
    End Sub

    Property Result() As Boolean
        Get
            Return _result
        End Get
        Set(ByVal value As Boolean)
            _result = value
        End Set
    End Property
End Class

Public Class FileValidatedEventArgs : Inherits EventArgs
    Dim _result As Boolean

    Public Sub New(ByVal result As Boolean)
        _result = result
    End Sub

    Public Property Result() As Boolean
        Get
            Return _result
        End Get
        Set(ByVal value As Boolean)
            _result = value
        End Set
    End Property
End Class

''' <summary>
''' Message appends one sentence, picked by whether a file was given and whether the row is
''' negative.
''' </summary>
<Serializable()> Public Class FileFormatException : Inherits Exception
    Dim _file As FlatFile
    ''' <summary>
    ''' The row is stored as a String, so an integer row is converted on assignment and turned back
    ''' into a number with CDbl when Message is built.
    ''' </summary>
    Dim _row As String

    Public Sub New()

    End Sub

    Public Sub New(ByVal message As String)
        ' Passing -1 as the row marks a file-level error, because Message treats any negative row
        ' as having no row.
        Me.New(message, Nothing, -1)
    End Sub

    Public Sub New(ByVal message As String, ByVal file As FlatFile)
        ' The chained call leaves _file as Nothing and then sets it here, while the row stays -1,
        ' so Message reports a file-level error.
        Me.New(message, Nothing, -1)
        _file = file
    End Sub

    Public Sub New(ByVal message As String, ByVal file As FlatFile, ByVal row As Integer)
        MyBase.New(message)
        _file = file
        _row = row
    End Sub

    Public Sub New(ByVal message As String, ByVal file As FlatFile, ByVal row As Integer, ByVal innerException As Exception)
        MyBase.New(message, innerException)
        _file = file
        _row = row
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

    ''' <summary>
    ''' This constructor sets neither file nor row, so Message always adds " File format is wrong.".
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Public Overrides ReadOnly Property Message() As String
        Get
            Dim msg As String = ""
            If MyBase.Message IsNot Nothing Then
                msg = msg & MyBase.Message
            End If
            ' For example, message "Bad." with file X and row 5 gives "Bad. Row 5 of the file X
            ' has wrong format.". With row -1 it gives "Bad. Format of file X is wrong.". With no
            ' file it gives "Bad. File format is wrong.".
            If _file Is Nothing Then
                msg = msg & " File format is wrong."
            ElseIf CDbl(_row) < 0 Then
                msg = msg & " Format of file " & _file.Name & " is wrong."
            Else
                msg = msg & " Row " & _row & " of the file " & _file.Name & " has wrong format."
            End If
            Return msg
        End Get
    End Property
End Class

''' <summary>
''' Keeps optional file and column names, and Message describes where validation stopped.
''' </summary>
<Serializable()> Public Class InterruptedException : Inherits Exception
    Dim _file_name As String
    Dim _column_name As String
    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Public Sub New(ByVal message As String, ByVal fileName As String)
        MyBase.New(message)
        _file_name = fileName
    End Sub

    Public Sub New(ByVal message As String, ByVal fileName As String, ByVal columnName As String)
        Me.New(message, fileName)
        _column_name = columnName
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

    ''' <summary>
    ''' Once a file name is set, the caller's message is dropped and replaced with fixed text.
    ''' </summary>
    Public Overrides ReadOnly Property Message() As String
        Get
            If _column_name Is Nothing Then
                If _file_name Is Nothing Then
                    Return MyBase.Message
                Else
                    Return "Process was stopped while validating [" & _file_name & "]"
                End If
            Else
                ' For example, file "a.txt" with column "Id" gives "Process was stopped while
                ' validating [a.txt].[Id]". A column given without a file name concatenates
                ' Nothing as empty, which gives "[].[Id]".
                Return "Process was stopped while validating [" & _file_name & "].[" & _column_name & "]"
            End If
        End Get
    End Property
End Class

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
        ' column must be a DataColumn, or the cast throws InvalidCastException.
        _table = table
        _column = CType(column, DataColumn)
    End Sub

    Sub New(ByVal message As String, ByVal table As Table)
        MyBase.New(message, table)
        ' The Table is cast to DataTable, so a Table of any other type throws InvalidCastException
        ' here.
        _table = CType(table, DataTable)
    End Sub

    Sub New(ByVal message As String, ByVal table As Table, ByVal column As TableColumn)
        MyBase.New(message, table)
        _table = CType(table, DataTable)
        _column = CType(column, DataColumn)
    End Sub

    ''' <summary>
    ''' Message has three outcomes. With no table it returns the base message with its file
    ''' sentence. With a table but no column it adds the table alias. With a column it returns a
    ''' fixed duplicate-column text naming the column and the alias, and leaves out the caller's
    ''' message.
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
''' None of these constructors passes a file, so the inherited Message always ends with " File
''' format is wrong.".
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
        ' The column is cast to DataColumn, so any other TableColumn throws InvalidCastException.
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

''' <summary>
''' Derives directly from Exception, so Message is the caller's text unchanged, with no file-format
''' sentence added.
''' </summary>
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
''' Like TableExistsException, it keeps a table alongside a message that is returned unchanged.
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
