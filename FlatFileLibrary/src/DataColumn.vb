Imports System.Threading
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Xml.XPath
Imports FlatFileLibrary.CustomGeneralFunctions

''' <summary>
''' Represents column in the data file.
''' </summary>
Public Class DataColumn
    Inherits TableColumn
    Implements IHasXmlNode

    <XmlElement("Comment")> _
    Private _comment As String
    Private _data_source As DataTable
    Private _index_in_file As Integer = -1
    Private _format As String
    Private _checks As AndChecksCollection

    Public Sub New(ByVal dataSource As DataTable, ByVal index As Integer)
        MyBase.New(dataSource, index)
        _data_source = dataSource
        ' Checks are created only if the base constructor has not already set them.
        If Checks Is Nothing Then
            Checks = New AndChecksCollection(Me)
        End If
    End Sub
    Public Sub New(ByVal dataSource As DataTable, ByVal name As String)
        MyBase.New(dataSource, name)
        _data_source = dataSource
        If Checks Is Nothing Then
            Checks = New AndChecksCollection(Me)
        End If
    End Sub
    ''' <summary>
    ''' Sets physical column position within the file
    ''' </summary>
    Public Function SetIndexes() As Boolean
        ' -1 means not yet resolved. A preset IndexInFile is kept, and only an unresolved
        ' index is looked up by name.
        If _index_in_file < 0 Then
            _index_in_file = Datasource.ColumnIndex(Name)
        End If

        ' A column name that cannot be found in the file is a format error, not a logged
        ' failure.
        If _index_in_file < 0 Then
            Throw New FileFormatException(Name)
        End If
        ' Stops at the first check that fails and logs it. Checks after that one are not
        ' indexed.
        For Each check As GeneralChecker In Checks
            If Not check.SetIndexes() Then
                GlobalErr.logger.LogError("Index is not set for column in checks for column " & FullName & ".", "Column.SetIndexes")
                Return False
            End If
        Next
        Return True
    End Function
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If TypeOf obj Is DataColumn Then
            Return Me = CType(obj, DataColumn)
        End If
        Return MyBase.Equals(obj)
    End Function
    ''' <summary>
    ''' Gets or sets current index of the column in the file or query
    ''' </summary>
    Public Property IndexInFile() As Integer
        Get
            Return _index_in_file
        End Get
        Set(ByVal value As Integer)
            _index_in_file = value
        End Set
    End Property
    ''' <summary>
    ''' Applies all checks defined for the file column to the data contained in the column.
    ''' </summary>
    Public Sub RunChecks(ByVal wait As AutoResetEvent)
        OnValidating(New EventArgs)

        Try
            ' A failing check does not stop the loop. Validated fires with False for each
            ' failing check, and the Finally block always fires it once more with True, even
            ' when a check throws.
            For Each check As GeneralChecker In Checks
                If Not check.RunChecks(wait) Then OnValidated(New ColumnValidatedEventArgs(False))
            Next
        Finally
            OnValidated(New ColumnValidatedEventArgs(True))
        End Try
    End Sub

    ''' <summary>
    ''' Checks equality of name and file
    ''' </summary>
    Public Shared Operator <>(ByVal col1 As DataColumn, ByVal col2 As DataColumn) As Boolean
        Return Not (col1 = col2)
    End Operator
    ''' <summary>
    ''' Checks equality of name and file
    ''' </summary>
    Public Shared Operator =(ByVal col1 As DataColumn, ByVal col2 As DataColumn) As Boolean
        ' Two columns are equal when their tables have the same alias, ignoring case, and
        ' their full names match, ignoring case. A column with an empty name is never equal to
        ' anything, itself included.
        Return col1.Datasource = col2.Datasource AndAlso _
        Not String.IsNullOrEmpty(col1.Name) AndAlso Not String.IsNullOrEmpty(col2.Name) AndAlso _
        UCase(col1.FullName) = UCase(col2.FullName)

    End Operator
    Public Overrides Function GetHashCode() As Integer
        Return MyBase.GetHashCode()
    End Function
    ''' <summary>
    ''' Returns node for the column
    ''' </summary>
    Public Function GetNode() As System.Xml.XmlNode Implements IHasXmlNode.GetNode
        ' Attributes, the Comment child and then one child node per check are appended in this
        ' order.
        Dim node As XmlNode = Document.CreateNode(XmlNodeType.Element, "mstns", "Column", "")
        XmlNodeAppendAttribute(node, "Name", Name)
        ' Without a header a column is found by its Index.
        If IndexInFile >= 0 AndAlso Not Datasource.HasHeader Then XmlNodeAppendAttribute(node, "Index", CStr(IndexInFile))
        If Not String.IsNullOrEmpty(Format) Then XmlNodeAppendAttribute(node, "Format", Format)
        If Not String.IsNullOrEmpty(_comment) Then
            Dim nodecomment As XmlNode = Document.CreateNode(XmlNodeType.Element, "", "Comment", "")
            nodecomment.InnerText = _comment
            node.AppendChild(nodecomment)
        End If
        If Required Then
            Dim attr As XmlAttribute = Document.CreateAttribute("Required")
            attr.Value = "True"
            node.Attributes.Append(attr)
        End If
        For Each check As GeneralChecker In Checks
            node.AppendChild(check.GetNode)
        Next
        Return node
    End Function
    ''' <summary>
    ''' Gets or sets column comment
    ''' </summary>
    Public Property Comment() As String
        Get
            Return _comment
        End Get
        Set(ByVal value As String)
            _comment = value
        End Set
    End Property
    Friend ReadOnly Property Document() As XmlDocument
        Get
            If Not Datasource Is Nothing Then
                Return Datasource.Document
            End If
            Return Nothing
        End Get
    End Property
    Public Shared Function GetColumnName(ByVal fullColumnName As String) As String
        If Not fullColumnName Is Nothing AndAlso fullColumnName Like "*.*" Then
            ' Keeps everything after the first dot and strips square brackets. For example,
            ' "[Orders].[Amount]" has its dot at position 9 of 17, so the last 8 characters
            ' "[Amount]" become "Amount". A name without a dot is returned unchanged, brackets
            ' included.
            Dim s As String = Right(fullColumnName, Len(fullColumnName) - InStr(fullColumnName, "."))
            s = Replace(s, "[", "")
            s = Replace(s, "]", "")
            Return s
        End If
        Return fullColumnName
    End Function
    ''' <summary>
    ''' Gets or sets reference to the file column belongs to
    ''' </summary>
    Public Shadows Property Datasource() As DataTable
        Get
            Return _data_source
        End Get
        Set(ByVal value As DataTable)
            _data_source = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets format name
    ''' </summary>
    Public Property Format() As String
        Get
            Return _format
        End Get
        Set(ByVal value As String)
            _format = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets collection of all checks defined for the column
    ''' </summary>
    Public Shadows Property Checks() As AndChecksCollection
        Get
            Return _checks
        End Get
        Set(ByVal value As AndChecksCollection)
            _checks = value
        End Set
    End Property

    ''' <summary>
    ''' Initiates column references.
    ''' </summary>
    Public Function InitiateInRules(ByVal table As DataTable, ByVal dataColumn As DataColumn) As Boolean
        ' Stops at the first check that cannot resolve its columns. Earlier checks stay
        ' initiated.
        For Each check As GeneralChecker In _checks
            If Not check.InitiateMyColumns(table, dataColumn) Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Puts the column into its table's columns to load.
    ''' </summary>
    Public Function Initiate() As Boolean
        Datasource.AddColumnToLoad(Me)
        Return True
    End Function
    ''' <summary>
    ''' Adds the rule to the column's checks.
    ''' </summary>
    Public Sub AddRule(ByVal rule As GeneralChecker)
        _checks.Add(rule)
    End Sub
    Public Function InitiateInRules() As Boolean
        For Each check As GeneralChecker In _checks
            If Not check.InitiateMyColumns() Then Return False
        Next
        Return True
    End Function
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
