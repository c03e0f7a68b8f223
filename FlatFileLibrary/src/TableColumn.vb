''' <summary>
''' Represents one column of a Table by a zero-based index into each row, a name, or both, and reads
''' and writes its cells through the table's Cell property, with -1 meaning no index. Enumerating
''' the column visits each row's cell through a private enumerator that takes the row count from the
''' column's datasource on its first MoveNext. Two columns are equal by case-insensitive name when
''' both have names, and otherwise only by matching non-negative indexes. Renaming rejects empty
''' names and names already used in the table. Required and AllowBlankValues are inverse views of
''' one flag, and Create returns an existing column or a new one, resolving any alias prefix in the
''' name to a datasource.
''' </summary>
Public Class TableColumn
    Implements System.Collections.IEnumerable
    Implements IEnumerable(Of String)
    Implements IComparable

    Public Event Validating As EventHandler
    Public Event Validated As EventHandler(Of ColumnValidatedEventArgs)
    Private _table As Table
    Private _name As String
    Private _required As Boolean
    Private _index As Integer = -1

    Sub New(ByVal table As Table, ByVal index As Integer)
        _index = index
        _table = table
    End Sub

    Public Shared Function Create(ByVal parent As DataTable, ByVal fullName As String, ByVal index As Integer) As DataColumn
        Dim datasource, columnName As String
        If Not String.IsNullOrEmpty(fullName) Then
            datasource = FlatFile.GetFileAlias(fullName)
            columnName = DataColumn.GetColumnName(fullName)
        Else
            datasource = Nothing
            columnName = Nothing
        End If

        Dim datasourceTable As DataTable
        If String.IsNullOrEmpty(datasource) Then
            datasourceTable = parent
        Else
            datasourceTable = parent.Datasources(datasource)
        End If

        If Not fullName Is Nothing Then
            If Not datasourceTable.ColumnExists(columnName) Then
                Return New DataColumn(datasourceTable, columnName)

            Else
                Return datasourceTable.Column(columnName)
            End If
        Else
            Return New DataColumn(datasourceTable, index)
        End If
    End Function

    Sub New(ByVal table As Table, ByVal name As String)
        _name = name
        _table = table
    End Sub

    Protected Overridable Sub OnValidating(ByVal e As System.EventArgs)
        RaiseEvent Validating(Me, e)
    End Sub

    Protected Overridable Sub OnValidated(ByVal e As ColumnValidatedEventArgs)
        RaiseEvent Validated(Me, e)
    End Sub

    Public Property Required() As Boolean
        Get
            Return _required
        End Get
        Set(ByVal value As Boolean)
            _required = value
        End Set
    End Property

    Default Public Property Cell(ByVal index As Integer) As String
        Get
            Return _table.Cell(index, _index)
        End Get
        Set(ByVal value As String)
            _table.Cell(index, _index) = value
        End Set
    End Property

    Public ReadOnly Property Cells() As System.Collections.Generic.IEnumerable(Of String)

        Get
            Return Me
        End Get

    End Property

    Public Property Table() As Table
        Get
            Return _table
        End Get
        Set(ByVal Value As Table)
            _table = Value
        End Set
    End Property

    Public Sub Remove()
        _table.Columns.Remove(Me)
    End Sub

    Public Property Index() As Integer
        Get
            If _index >= 0 Then
                Return _index
            Else
                Return -1
            End If
        End Get
        Set(ByVal Value As Integer)
            _index = Value
        End Set
    End Property

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim c As TableColumn = CType(obj, TableColumn)
        If c.Index < Index Then
            Return -1
        ElseIf c.Index = Index Then
            Return 0
        ElseIf c.Index > Index Then
            Return 1
        End If
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If TypeOf obj Is TableColumn Then
            Return Me = CType(obj, TableColumn)
        Else
            Return MyBase.Equals(obj)
        End If
    End Function

    Public Shared Operator <>(ByVal col1 As TableColumn, ByVal col2 As TableColumn) As Boolean
        Return Not col1 = col2
    End Operator

    Public Shared Operator =(ByVal col1 As TableColumn, ByVal col2 As TableColumn) As Boolean
        If Not String.IsNullOrEmpty(col1.Name) AndAlso Not String.IsNullOrEmpty(col2.Name) Then
            Return UCase(col1.Name) = UCase(col2.Name)
        Else
            Return col1.Index >= 0 AndAlso col2.Index >= 0 AndAlso col1.Index = col2.Index
        End If
    End Operator

    Public Shared Operator <(ByVal column1 As TableColumn, ByVal column2 As TableColumn) As Boolean
        Return column1.Index < column2.Index
    End Operator

    Public Shared Operator >(ByVal column1 As TableColumn, ByVal column2 As TableColumn) As Boolean
        Return column1.Index > column2.Index
    End Operator


    Public Overridable Property AllowBlankValues() As Boolean
        Get
            Return Not _required
        End Get
        Set(ByVal Value As Boolean)
            _required = Not Value
        End Set
    End Property

    Public ReadOnly Property FullName() As String
        Get
            If _table Is Nothing Then Return Nothing
            If _table.AliasName Like "* *" Or Name Like "* *" Then
                Return "[" & _table.AliasName & "].[" & Name & "]"
            Else
                Return _table.AliasName & "." & Name
            End If
        End Get
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                If UCase(Name) = UCase(value) Then
                    Return
                End If

                If Not _table Is Nothing AndAlso _table.ColumnExists(value) Then
                    Throw New ColumnExistsException("Column name is already used for other column: " & value & ".", Me.Table, Me.Table.Column(value))
                Else
                    _name = value
                End If
            Else
                Throw New ArgumentException("Can not set column name to empty string", "value")
            End If
        End Set
    End Property


    Private Class MyEnumerator
        Implements Collections.IEnumerator
        Implements IEnumerator(Of String)

        Private _col As DataColumn
        Private iIndex As Integer = -1
        Private iCount As Integer

        Public Sub New(ByVal col As DataColumn)
            _col = col
        End Sub

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return _col.Cell(iIndex)
            End Get
        End Property

        Private ReadOnly Property CurrentValue() As String Implements IEnumerator(Of String).Current
            Get
                Return _col.Cell(iIndex)
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            If iCount = 0 Then
                iCount = _col.Datasource.Rows - 1
            End If
            If iIndex < iCount Then
                iIndex += 1
                Return True
            Else
                Return False
            End If
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            iIndex = -1
        End Sub

        Private Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New MyEnumerator(Me)
    End Function

    Function GetEnumerator1() As IEnumerator(Of String) Implements IEnumerable(Of String).GetEnumerator
        Return New MyEnumerator(Me)
    End Function
End Class
