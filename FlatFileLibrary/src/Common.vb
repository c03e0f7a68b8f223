' Holds two internal helpers: a routine that adds a named attribute to an XML node, and a column
' reference that begins either as a resolved DataColumn or as a name plus a parent data rule. A
' name-only reference resolves lazily the first time Column is read, by looking the name up in the
' data source of the parent rule's column. Comparisons go through Name, so they work both before
' and after resolution and ignore letter case.
Imports System.Xml

Friend Module CustomGeneralFunctions

    ''' <summary>
    ''' The attribute is created through the node's OwnerDocument because XmlDocument is the factory
    ''' for its nodes. The node must therefore belong to a document.
    ''' </summary>
    Friend Sub XmlNodeAppendAttribute(ByVal node As System.Xml.XmlNode, ByVal name As String, ByVal value As String)
        Dim attr As System.Xml.XmlAttribute
        attr = node.OwnerDocument.CreateAttribute(name)
        attr.Value = value
        node.Attributes.Append(attr)
    End Sub

End Module
Friend Class ColumnOrName
    Dim _column As DataColumn
    Dim _name As String
    Dim _parent As IDataRule

    Public Sub New(ByVal name As String, ByVal parent As IDataRule)
        _name = name
        _parent = parent
    End Sub
    Public Sub New(ByVal column As DataColumn)
        _column = column
    End Sub
    ''' <summary>
    ''' Resolves the name once: if a column is already held, nothing happens. With neither a parent
    ''' nor a column there is nothing to look the name up from, so it throws.
    ''' </summary>
    Friend Sub Initiate()
        If Not _parent Is Nothing AndAlso _column Is Nothing Then
            ' The lookup runs from the parent rule to its column to that column's data source, so
            ' the named column must live in the same source as the rule's own column.
            _column = _parent.Column.Datasource.Column(_name)
            If _column Is Nothing Then
                Throw New ColumnNameException("Column name is wrong: " & Name)
            End If
        ElseIf _column Is Nothing Then
            Throw New System.NotImplementedException("Parent data rule should be defined to initiate column.")
        End If
    End Sub
    ''' <summary>
    ''' Resolution happens here, so the first read can throw ColumnNameException for an unknown
    ''' name.
    ''' </summary>
    Friend ReadOnly Property Column() As DataColumn
        Get
            If _column Is Nothing Then Initiate()
            Return _column
        End Get
    End Property

    Default Friend Property Cell(ByVal row As Integer) As String
        Get
            ' Reads straight from the stored column without resolving it, so Column must have been
            ' read first, or the reference must have been built from a DataColumn.
            Return _column(row)
        End Get
        Set(ByVal Value As String)
            'NOT IMPLEMENTED
        End Set
    End Property

    Friend ReadOnly Property Name() As String
        Get
            ' Before resolution the stored name is reported; afterwards it is the column's own
            ' name.
            If _column Is Nothing Then Return _name
            Return _column.Name
        End Get
    End Property

    ''' <summary>
    ''' UCase makes the comparison case-insensitive, so a reference named "amount" equals a column
    ''' named "AMOUNT".
    ''' </summary>
    Public Shared Operator =(ByVal val1 As ColumnOrName, ByVal val2 As DataColumn) As Boolean
        Return UCase(val1.Name) = UCase(val2.Name)
    End Operator

    Public Shared Operator <>(ByVal val1 As ColumnOrName, ByVal val2 As DataColumn) As Boolean
        Return UCase(val1.Name) <> UCase(val2.Name)
    End Operator

    Public Shared Operator =(ByVal val1 As ColumnOrName, ByVal val2 As ColumnOrName) As Boolean
        Return UCase(val1.Name) = UCase(val2.Name)
    End Operator

    Public Shared Operator <>(ByVal val1 As ColumnOrName, ByVal val2 As ColumnOrName) As Boolean
        Return UCase(val1.Name) <> UCase(val2.Name)
    End Operator
End Class
