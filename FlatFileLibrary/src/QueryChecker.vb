Imports System.Data.OleDb
Imports System.Xml
Imports System.Xml.XPath

Partial Public MustInherit Class QueryChecker
    Inherits GeneralChecker

    ''' <summary>
    ''' Field conditions used when there is no template; InitiateCommand joins them with AND, in
    ''' list order.
    ''' </summary>
    Private _fields As New List(Of FieldCondition)
    Private _connection As Connection
    Private _template As Template
    ''' <summary>
    ''' FROM target, taken from the From element or set through TableName.
    ''' </summary>
    Private _table As String
    ''' <summary>
    ''' Built once by InitiateCommand and run again for every row by the subclass's CommandResult.
    ''' </summary>
    Private _cmd As OleDbCommand
    ' The parameters that the mapped fields added, which take the row's value.
    Private _mapped_parameters As List(Of OleDbParameter)
    ''' <summary>
    ''' When set, GetNode writes the template form and DataRuleMessage delegates to it; when
    ''' Nothing, the From/WhereFields form is used.
    ''' </summary>
    Private _query_template As CustomQueryTemplate

#Region "Constructors"

    Protected Sub New(ByVal tableName As String)
        _table = tableName
        _fields = New List(Of FlatFileLibrary.FieldCondition)
    End Sub

    Friend Property TableName() As String
        Get
            Return _table
        End Get
        Set(ByVal value As String)
            _table = value
        End Set
    End Property

    ''' <summary>
    ''' Primary constructor
    ''' </summary>
    ''' <param name="connectionName">Connection to the datasource</param>
    ''' <param name="templateName">Name of the QueryTemplate</param>
    ''' <param name="queryName">Name for the custom query</param>
    ''' <param name="parent">Rule which the query belongs to</param>
    ''' <param name="column">Value of the column should be checked</param>
    Public Sub New(ByVal connectionName As String, ByVal templateName As String, ByVal queryName As String, ByVal parent As GeneralChecker, ByVal column As TableColumn)
        ' Connection and template are looked up by name in the column's table datasources;
        ' TableName is not set here.
        MyBase.New(column, parent)

        _connection = column.Table.Datasources.Connections(connectionName)

        _template = column.Table.Datasources.Templates(templateName)

        _query_template = New CustomQueryTemplate(queryName, Me)
    End Sub


    ''' <summary>
    ''' Adds a field to the query template
    ''' </summary>
    ''' <param name="queryName">Name of the custom query</param>
    ''' <param name="attribute">Attribute that should equal to value</param>
    ''' <param name="value">Value required or the column to compare </param>
    ''' <param name="cond">Equal,LessThen,...</param>
    Public Sub AddField(ByVal queryName As String, ByVal attribute As String, ByVal value As String, ByVal cond As EnumOperator)
        _query_template.AddField(queryName, attribute, value, cond)
    End Sub


    ''' <summary>
    ''' Template that should be used fot the query generation
    ''' </summary>
    Public ReadOnly Property Template() As Template
        Get
            Return _template
        End Get
    End Property

    ''' <summary>
    ''' Constructor that allows to create NotExistsQueryChecker from the file (XML) rather than class chain
    ''' </summary>
    Public Sub New(ByVal definition As IXPathNavigable, ByVal parent As GeneralChecker, ByVal column As DataColumn)
        ' Two modes chosen by the Template attribute. Without it, the From text and the
        ' WhereFields children define the query. With it, the template is found through the
        ' parent's column, so a parent is needed, and the first child element defines the custom
        ' query.
        MyBase.New(column, parent)

        Dim xNav As XPathNavigator = definition.CreateNavigator

        Dim conn As String = xNav.GetAttribute("Connection", "")
        _connection = Column.Datasource.Datasources.Connections(conn)
        Dim templateName As String = xNav.GetAttribute("Template", "")

        If String.IsNullOrEmpty(templateName) Then
            Dim xNav1 As XPathNavigator = xNav.CreateNavigator
            ' The result of MoveToChild is not checked: with no From element the navigator stays
            ' on the Query element, and its whole inner XML becomes the table name.
            xNav1.MoveToChild("From", "")
            Me.TableName = xNav1.InnerXml

            Dim children As XPathNodeIterator = xNav.Select("WhereFields/*")
            For Each xNav2 As XPathNavigator In children
                Me.AddField(xNav2)
            Next
        Else
            _template = parent.Column.Datasource.Datasources.Templates(templateName)
            xNav.MoveToFirstChild()
            _query_template = New CustomQueryTemplate(xNav, Me)
        End If
    End Sub

#End Region

    Public Sub AddField(ByVal field As FieldCondition)
        _fields.Add(field)
    End Sub

    Friend Sub AddField(ByVal xNavigator As XPathNavigator)
        Dim xNav As XPathNavigator = xNavigator.CreateNavigator
        ' Only ValueField and MapField are recognised; other child elements are skipped without
        ' error.
        Select Case xNav.LocalName
            Case "ValueField"
                Me.AddField(New ValueFieldCondition(xNav, Me))
            Case "MapField"
                Me.AddField(New MappedFieldCondition(xNav, Me, Me.Column))
        End Select
    End Sub

    Public Overrides Function RunChecks(ByVal wait As System.Threading.AutoResetEvent) As Boolean
        ' The base call stores the stop signal and runs Initiate, which builds the command and
        ' opens the connection before Evaluate scans the rows.
        MyBase.RunChecks(wait)

        Return Evaluate()
    End Function

    ''' <summary>
    ''' Example: an Exists check on table T with one field gives "SELECT * FROM DUAL WHERE EXISTS
    ''' (SELECT *  FROM T WHERE &lt;cond&gt;)", while a cardinality check gives "SELECT COUNT(*)
    ''' FROM T WHERE &lt;cond&gt;". Each field adds its parameters as its text is appended, which
    ''' keeps them in the order of the placeholders in the text.
    ''' </summary>
    Private Function InitiateCommand() As Boolean

        _cmd = New OleDbCommand
        _mapped_parameters = New List(Of OleDbParameter)

        'Preparing the command
        Dim cmd As String, c As FieldCondition, start As Boolean


        With _cmd
            cmd = SelectClause & " FROM " & _table
            start = True
            For Each c In _fields
                With c
                    If start Then
                        cmd &= " WHERE "
                        start = False
                    Else
                        cmd &= " AND "
                    End If

                    cmd &= .ConditionText
                    .AddParameters(Me._cmd)
                    ' A mapped field adds one parameter, the last so far; the others add any number.
                    If .Type = FieldConditionType.Mapping Then _mapped_parameters.Add(_cmd.Parameters.Cast(Of OleDbParameter).Last())
                End With
            Next

            ' Closes the parenthesis that ExistsQueryChecker's SelectClause opens; COUNT queries
            ' have none.
            If Not Cardinality = CardinalityType.Condition Then
                cmd &= ")"
            End If

            .CommandText = cmd
            .CommandType = CommandType.Text
            .Connection = Me.Connection.Connection
        End With

    End Function

    Public Overrides Function Evaluate(ByVal row As Integer) As Boolean
        ' CurrentValue is also what the base Evaluate passes to AddError for a failing row.
        CurrentValue = Column(row)

        For Each param As OleDbParameter In _mapped_parameters
            ' A blank passes where the column allows blanks, as in every other rule.
            If String.IsNullOrEmpty(CurrentValue) AndAlso Column.AllowBlankValues Then Return True
            ' Every mapped parameter takes the same row value before the command runs.
            param.Value = CurrentValue
        Next

        Return CommandResult 'Get result
    End Function

    Public Overrides Function Clone() As Object
        ' Shallow copy: the clone shares the command, fields, connection, template and Where with
        ' the original.
        Return MyBase.MemberwiseClone
    End Function

    Public Overrides Function Initiate() As Boolean
        ' The command is built before the connection is opened. A failing Where initiation is the
        ' only case that returns False.
        InitiateCommand()

        Me.Connection.Open()

        If Not Where Is Nothing Then
            If Not Where.Initiate Then
                Return False
            End If
        End If

        Return True
    End Function

    Protected ReadOnly Property Command() As OleDb.OleDbCommand
        Get
            Return _cmd
        End Get
    End Property

    Public ReadOnly Property Connection() As Connection
        Get
            Return _connection
        End Get
    End Property

    ''' <summary>
    ''' Creates the query checker class instance - decides which type it should be
    ''' </summary>
    Public Shared Function CreateQueryCheck(ByVal xmlDefinition As XPathNavigator, ByVal parent As IDataRule, ByVal column As DataColumn) As GeneralChecker
        Dim xNav As XPathNavigator = xmlDefinition.CreateNavigator

        Dim exists As String = xNav.GetAttribute("Exists", "")

        ' A non-empty Exists attribute selects the existence check; otherwise the cardinality
        ' check is built, which requires RowCount.
        If String.IsNullOrEmpty(exists) Then
            Return New CardinalityQueryChecker(xmlDefinition, parent, column)
        Else
            Return New ExistsQueryChecker(xmlDefinition, parent, column)
        End If
    End Function

    Public Overrides ReadOnly Property Type() As DataRuleType
        Get
            Return DataRuleType.Query
        End Get
    End Property

    Public Overrides ReadOnly Property DataRuleMessage() As String
        Get
            If _query_template Is Nothing Then
                Return "Query rule."
            Else
                Return _query_template.DataRuleMessage
            End If
        End Get
    End Property

    Public Property QueryTemplate() As CustomQueryTemplate
        Get
            Return _query_template
        End Get
        Set(ByVal value As CustomQueryTemplate)
            _query_template = value
        End Set
    End Property

    'Would not change the format - mapped field can be changed from query 
    Friend Overrides Function GetNode() As System.Xml.XmlNode
        Dim queryNode As XmlElement, attributeNode As XmlAttribute
        ' Mirrors the XML constructor, so the output can be read back. The Connection attribute is
        ' written first, then the subclass's attributes (Exists, or RowCount and Condition).
        queryNode = Document.CreateElement("Query", "")

        attributeNode = Document.CreateAttribute("Connection")
        attributeNode.Value = _connection.Name
        queryNode.Attributes.Append(attributeNode)

        Me.AppendAttributes(queryNode)

        If _query_template Is Nothing Then
            Dim from As XmlNode, fields As XmlNode
            from = Document.CreateElement("From")
            from.InnerText = Me.TableName
            queryNode.AppendChild(from)


            ' The WhereFields element is written even when there are no fields.
            fields = Document.CreateElement("WhereFields")
            queryNode.AppendChild(fields)

            For Each field As FieldCondition In _fields
                fields.AppendChild(field.GetNode)
            Next

        Else
            attributeNode = Document.CreateAttribute("Template")
            ' The template name comes from the custom query template, not from the _template
            ' field.
            attributeNode.Value = _query_template.Template.Name
            queryNode.Attributes.Append(attributeNode)
            queryNode.AppendChild(_query_template.GetNode)
        End If

        ' Where and Action follow the query definition, so they are the last children.
        Me.AppendWhereXml(queryNode)
        Me.AppendActionXml(queryNode)

        Return queryNode
    End Function

    Public Overrides ReadOnly Property RuleName() As String
        Get
            Return "Query"
        End Get
    End Property
End Class
