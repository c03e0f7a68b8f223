Imports System.Data.OleDb
Imports System.Xml
Imports System.Xml.XPath

''' <summary>
''' QueryClass which allows to evaluate conditions existing for the specific table
''' </summary>
Public Class CardinalityQueryChecker : Inherits QueryChecker

    Private _cond As NumericCondition

#Region "Constructors"
    ''' <summary>
    ''' Creates CardinalityQueryChecker without the parent
    ''' </summary>
    ''' <param name="tableName">Name of the table where the query should be executed</param>
    ''' <param name="recordsCount">Amount of records that should satisfy condition</param>
    ''' <param name="conditionOperator">Condition should be used to evaluate amount of records</param>
    Protected Sub New(ByVal tableName As String, ByVal recordsCount As Integer, ByVal conditionOperator As FlatFileLibrary.EnumOperator)
        MyBase.New(tableName)
        _cond = New NumericCondition(recordsCount, conditionOperator)
    End Sub

    ''' <summary>
    ''' Creates CardinalityQueryChecker
    ''' </summary>
    ''' <param name="connectionName">Name of the connection/datasource which links to the data</param>
    ''' <param name="templateName">Name of the template which will be used as template for query execution</param>
    ''' <param name="queryName">Name of the custom query which belongs to the template or exists within rule</param>
    ''' <param name="parent">The rule which includes this query</param>
    ''' <param name="column">Column from which the value should be checked</param>
    ''' <param name="condition">String representation of the condition should be used to count the records, i.e. =,!=,> and etc.</param>
    ''' <param name="rows">Amount of records</param>
    Public Sub New(ByVal connectionName As String, ByVal templateName As String, ByVal queryName As String, ByVal parent As IDataRule, ByVal column As TableColumn, ByVal condition As String, ByVal rows As Integer)
        MyBase.New(connectionName, templateName, queryName, CType(parent, GeneralChecker), column)
        _cond = New FlatFileLibrary.NumericCondition(rows, condition)
    End Sub


    ''' <summary>
    ''' Creates CardinalityQueryChecker from the XML
    ''' </summary>
    ''' <param name="definition">XML defintion of the custom query</param>
    ''' <param name="parent">Rule which contains the query</param>
    ''' <param name="column">Column which value should be validated</param>
    Public Sub New(ByVal definition As IXPathNavigable, ByVal parent As IDataRule, ByVal column As DataColumn)
        MyBase.New(definition, CType(parent, GeneralChecker), column)

        Dim xNav As XPathNavigator = definition.CreateNavigator

        Dim recordsCount As Integer
        Dim rows As String = xNav.GetAttribute("RowCount", "")
        If Not String.IsNullOrEmpty(rows) Then
            Try
                recordsCount = CType(rows, Integer)
            Catch ex As Exception
                Throw New XmlException("Cardinality should be numberic", ex)
            End Try

            Dim cond As String = xNav.GetAttribute("Condition", "")

            _cond = New FlatFileLibrary.NumericCondition(recordsCount, cond)
        Else
            Throw New XmlException("Either Exists or Cardinality attributes should be provided in Query rule")
        End If

    End Sub
#End Region

    Public Overrides Property Cardinality() As CardinalityType
        Get
            Return CardinalityType.Condition
        End Get
        Set(ByVal value As CardinalityType)
        End Set
    End Property

    Protected Overrides ReadOnly Property CommandResult() As Boolean
        Get
            _cond.FirstValue = CStr(CType(Command.ExecuteScalar, Integer))

            Return _cond.Result
        End Get
    End Property

    Public Overrides ReadOnly Property SelectClause() As String
        Get
            Return "SELECT COUNT(*) "
        End Get
    End Property


    Public Property RowsCount() As Integer
        Get
            Return CType(_cond.SecondValue, Integer)
        End Get
        Set(ByVal value As Integer)
            _cond.SecondValue = CStr(value)
        End Set
    End Property

    Public Property Condition() As FlatFileLibrary.EnumOperator
        Get
            Return _cond.ConditionOperator
        End Get
        Set(ByVal value As FlatFileLibrary.EnumOperator)
            _cond.ConditionOperator = value
        End Set
    End Property

    Protected Overrides Sub AppendAttributes(ByVal node As System.Xml.XmlNode)
        Dim count As XmlAttribute = Document.CreateAttribute("RowCount")
        count.Value = _cond.SecondValue
        node.Attributes.Append(count)

        Dim cond As XmlAttribute = Document.CreateAttribute("Condition")
        cond.Value = FlatFileLibrary.Condition.GetOperatorType(_cond.ConditionOperator)
        node.Attributes.Append(cond)
    End Sub
End Class
