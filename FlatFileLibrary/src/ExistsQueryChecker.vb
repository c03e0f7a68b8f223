Imports System.Data.OleDb
Imports System.Xml
Imports System.Xml.XPath

Public Class ExistsQueryChecker
    Inherits QueryChecker

    Private _exists As Boolean

    ''' <summary>
    ''' Table-only constructor: it sets no column, parent or connection, so those must be supplied
    ''' before the command can be built.
    ''' </summary>
    Protected Sub New(ByVal tableName As String, ByVal exists As Boolean)
        MyBase.New(tableName)

        _exists = exists
    End Sub

    Public Sub New(ByVal connectionName As String, ByVal templateName As String, ByVal queryName As String, ByVal parent As IDataRule, ByVal column As TableColumn, ByVal exists As Boolean)
        MyBase.New(connectionName, templateName, queryName, CType(parent, GeneralChecker), column)

        _exists = exists
    End Sub

    ''' <summary>
    ''' Boolean.Parse accepts only "True" or "False", in any letter case; a missing attribute comes
    ''' back as an empty string and throws FormatException. CreateQueryCheck only routes here when
    ''' Exists is non-empty.
    ''' </summary>
    Public Sub New(ByVal xmlDefinition As IXPathNavigable, ByVal parent As IDataRule, ByVal column As DataColumn)
        MyBase.New(xmlDefinition, CType(parent, GeneralChecker), column)

        Dim xNavigator As XPathNavigator = xmlDefinition.CreateNavigator
        _exists = Boolean.Parse(xNavigator.GetAttribute("Exists", ""))
    End Sub

    Public Overrides Property Cardinality() As CardinalityType
        Get
            If _exists Then
                Return CardinalityType.Exists
            Else
                Return CardinalityType.NotExists
            End If
        End Get
        Set(ByVal value As CardinalityType)
            ' Any other value, such as Condition, is ignored and leaves _exists unchanged.
            Select Case value
                Case CardinalityType.Exists
                    _exists = True
                Case CardinalityType.NotExists
                    _exists = False
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Passes when whether a row came back matches the expectation. Example: with _exists False, a
    ''' query that returns a row makes Read give True, and False = True gives a failed row.
    ''' </summary>
    Protected Overrides ReadOnly Property CommandResult() As Boolean
        Get
            Dim reader As OleDbDataReader = Nothing
            Dim Result As Boolean

            Try
                reader = Command.ExecuteReader
                Result = _exists = reader.Read
            Finally
                ' The reader is closed even when Read throws, which frees the connection for the
                ' next row's query.
                If reader IsNot Nothing Then _
                    reader.Close()
            End Try

            Return Result
        End Get
    End Property

    Public Overrides ReadOnly Property SelectClause() As String
        Get

            ' The subquery's parenthesis stays open here; InitiateCommand appends " FROM table
            ' WHERE ..." and then the closing ")" for every cardinality other than Condition.
            Return "SELECT * FROM DUAL WHERE EXISTS (SELECT * "
        End Get
    End Property

    Protected Property Exists() As Boolean
        Get
            Return _exists
        End Get
        Set(ByVal value As Boolean)
            _exists = value
        End Set
    End Property

    Protected Overrides Sub AppendAttributes(ByVal node As System.Xml.XmlNode)
        Dim existsAttribute As XmlAttribute = Document.CreateAttribute("Exists")

        ' Writes "True" or "False", which Boolean.Parse in the XML constructor reads back.
        If Cardinality = CardinalityType.Exists Then
            existsAttribute.Value = "True"
        Else
            existsAttribute.Value = "False"
        End If
        node.Attributes.Append(existsAttribute)
    End Sub
End Class
