' Holds tabular data in memory as a list of rows, each row a list of cell strings, together with
' header names, column objects, links and the errors recorded against cells. Derived classes
' supply Load, while AddRow and SetHeader copy incoming values in and Cell reads or writes by
' zero-based row and column, logging and rethrowing out-of-range indexes. Lookups by name compare
' with UCase, so case is ignored. AddError merges reports for the same file row and column into
' one DataError, and RowInFile adds one when HasHeader is set, so table row 0 becomes file row 1.
' ColumnsCount counts only the first row.
Partial Public MustInherit Class Table
    Private _has_header As Boolean
    Private _header() As String
    Private _columns As New List(Of TableColumn)
    Private matrix As List(Of List(Of String))
    Private _links As List(Of FileLink)
    Private _errors As New List(Of DataError)
    Private _data_sources As FlatFileSchema

    <System.Xml.Serialization.XmlAttribute("Alias")> _
    Private _alias As String


    Public MustOverride Function Load(ByVal wait As Threading.AutoResetEvent) As Boolean

#Region "Class Properties"
    Public Property HasHeader() As Boolean
        Get
            Return _has_header
        End Get
        Set(ByVal Value As Boolean)
            _has_header = Value
        End Set
    End Property

    Public Property Header(ByVal index As Integer) As String
        Get
            Return _header(index)
        End Get
        Set(ByVal Value As String)
            _header(index) = Value
        End Set
    End Property

    ReadOnly Property Header() As ICollection(Of String)
        Get
            Dim vlist As ICollection(Of String) = New List(Of String)
            If _header Is Nothing Then Return vlist
            With vlist
                For Each value As String In _header
                    .Add(value)
                Next
            End With
            Return vlist
        End Get
    End Property

#End Region

#Region " Errors "
    Public ReadOnly Property IsValid() As Boolean
        Get
            If Not _errors Is Nothing AndAlso _errors.Count Then Return False
            Return True
        End Get
    End Property

    ReadOnly Property Errors() As ICollection(Of DataError)
        Get
            Return _errors
        End Get
    End Property

    Public Sub ClearErrors()
        _errors = New List(Of DataError)
    End Sub

    Public ReadOnly Property Links() As IList(Of FileLink)
        Get
            If _links Is Nothing Then _links = New List(Of FileLink)
            Return _links
        End Get
    End Property

    Public Property Datasources() As FlatFileSchema
        Get
            Return _data_sources
        End Get
        Set(ByVal value As FlatFileSchema)
            _data_sources = value
        End Set
    End Property

    Public Sub ChangeDatasourceSet(ByVal schema As FlatFileSchema)
        _data_sources = schema
    End Sub


    Public Property AliasName() As String
        Get
            Return _alias
        End Get
        Set(ByVal Value As String)
            If Value Like "*.*" Then
                Throw New TableNameException("Failed to assign name to the table as it contains invalid characters: " & Value)
            End If
            _alias = Value
        End Set
    End Property

    Public Overridable Overloads ReadOnly Property Column(ByVal index As Integer) As TableColumn
        Get
            Return _columns.Item(index)
        End Get
    End Property

    Public ReadOnly Property CountChecks() As Integer
        Get
            If _sorted_checks IsNot Nothing Then
                Return _sorted_checks.Count
            Else
                Return 0
            End If
        End Get
    End Property

#End Region

    Public Function LinkExists(ByVal lookup As String) As Boolean
        If _links Is Nothing Then Return False
        For Each _lnk As FileLink In _links
            If UCase(lookup) = UCase(_lnk.LookupName) Then Return True
        Next
        Return False
    End Function

    Public Function ColumnExists(ByVal name As String) As Boolean
        If String.IsNullOrEmpty(name) Then Return False
        For Each single_column As TableColumn In Columns
            If UCase(single_column.Name) = UCase(name) Then Return True
        Next
        Return False
    End Function

    Public Shared Function ColumnExists(ByVal columns As ICollection(Of DataColumn), ByVal index As Integer) As Boolean
        If columns Is Nothing Then Return False
        For Each single_column As TableColumn In columns
            If single_column.Index = index Then Return True
        Next
        Return False
    End Function

    Public Overridable Overloads ReadOnly Property Column(ByVal name As String) As DataColumn
        Get
            For Each single_column As TableColumn In Columns
                If UCase(single_column.Name) = UCase(name) Then Return single_column
            Next
            Return Nothing
        End Get
    End Property

    Public Function SetHeader(ByVal values As ICollection(Of String)) As Boolean
        If Not values Is Nothing Then
            Dim i As Integer
            Dim svalues(values.Count - 1) As String
            For Each value As String In values
                svalues(i) = value
                i += 1
            Next
            _header = svalues
        Else
            _header = Nothing
        End If
    End Function

    Public Sub AddRow(ByVal row As ICollection(Of String))
        If matrix Is Nothing Then matrix = New List(Of List(Of String))
        Dim vlist As New List(Of String)
        For Each cell_value As String In row
            vlist.Add(cell_value)
        Next
        matrix.Add(vlist)
    End Sub

    Public ReadOnly Property Rows() As Integer
        Get
            If Not matrix Is Nothing Then Return matrix.Count Else Return 0
        End Get
    End Property

    Public ReadOnly Property Columns() As ICollection(Of TableColumn)
        Get
            Return _columns
        End Get
    End Property


    Public ReadOnly Property ColumnsCount() As Integer
        Get
            If Not matrix Is Nothing Then
                If matrix.Count > 0 Then Return matrix(0).Count Else Return 0
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property ColumnIndex(ByVal name As String) As Integer
        Get
            If String.IsNullOrEmpty(name) Then
                Throw New ArgumentException("Column name can not be an empty string", "name")
            End If
            If name Like "*.*" Then
                Throw New ArgumentException("ColumnName argument should not contain dots", "name")
            End If

            Dim index As Integer = 0
            If _header Is Nothing Then Return -1
            For Each col As String In _header
                If UCase(col) = UCase(name) Then Return index
                index += 1
            Next
            Return -1
        End Get
    End Property


    Public Property Cell(ByVal row As Integer, ByVal column As Integer) As String
        Get
            Try
                Return matrix(row).Item(column)
            Catch ex As ArgumentOutOfRangeException
                GlobalErr.logger.LogError("Column Index = " & column & " is out of bounds for RowIndex= " & row, "Table.Cell")
                Throw
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                matrix(row).Item(column) = Value
            Catch ex As ArgumentOutOfRangeException
                GlobalErr.logger.LogError("Column Index = " & column & " is out of bounds for RowIndex= " & row, "Table.Cell")
                Throw
            End Try
        End Set
    End Property

    'Create New DataError object and add it to the errors collection
    Public Sub AddError(ByVal column As TableColumn, ByVal row As Long, ByVal action As RowAction, ByVal value As String, ByVal check As IDataRule)

        For Each e As DataError In _errors
            If e.Row = RowInFile(row) AndAlso CType(e.Column, TableColumn) = column Then
                e.AddCheck(check)
                Return
            End If
        Next

        Dim error_instance As New DataError
        error_instance.Action = action
        error_instance.Column = CType(column, DataColumn)
        error_instance.Row = RowInFile(row)
        error_instance.Value = value
        error_instance.AddCheck(check)
        _errors.Add(error_instance)
    End Sub

    Public Function RowInFile(ByVal rowInTable As Integer) As Integer
        If Me.HasHeader Then Return rowInTable + 1 Else Return rowInTable
    End Function

    Public Overridable Sub Flush()
        If matrix IsNot Nothing Then matrix.Clear()
        matrix = Nothing
    End Sub

    Public Sub Reset()
        If Not matrix Is Nothing Then matrix.Clear() Else matrix = New List(Of List(Of String))
    End Sub


#Region " XML Input/Output "

#End Region

End Class
