Imports System.Xml.XPath
Imports System.Xml

''' <summary>
''' Resposible for checking if the value exists
''' </summary>
Public Class RequiredChecker

    Inherits GeneralChecker

#Region "Construction"

    ''' <summary>
    ''' Both constructors do the same work and differ only in argument order; Create uses the
    ''' parent-first one.
    ''' </summary>
    Public Sub New(ByVal column As DataColumn, ByVal parent As IDataRule)
        MyBase.New(column, parent)
    End Sub
    Public Sub New(ByVal parent As IDataRule, ByVal col As DataColumn)
        MyBase.New(col, parent)
    End Sub

#End Region

    ''' <summary>
    ''' The rule needs no attributes: the element holds only its optional Where and Action.
    ''' </summary>
    Friend Overrides Function GetNode() As System.Xml.XmlNode
        Dim root As XmlElement
        root = Document.CreateElement("Required", "")

        Me.AppendWhereXml(root)
        Me.AppendActionXml(root)

        Return root
    End Function

    Public Overrides ReadOnly Property Type() As DataRuleType
        Get
            Return DataRuleType.Required
        End Get
    End Property

    Public Overrides Function Clone() As Object
        Dim c As RequiredChecker

        c = DirectCast(MyBase.MemberwiseClone, RequiredChecker)

        ' The clone gets its own Where, owned by the clone, and its own Action copy, while the
        ' column is shared.
        c.Where = Me.WhereClone(c)

        If Not Me.Action Is Nothing Then
            c.Action = CType(Me.Action.Clone, RowAction)
        End If

        c.Column = Me.Column

        Return c
    End Function

    Public Overrides Function Initiate() As Boolean
        If Not Where Is Nothing Then
            If Not Where.Initiate Then
                Return False
            End If
        End If
        Return True
    End Function

    Public Overrides Function RunChecks(ByVal wait As System.Threading.AutoResetEvent) As Boolean
        Try
            ' The base call stores the stop signal (and itself calls Initiate). The Boolean
            ' results of both Initiate calls are not used before Evaluate scans the rows.
            MyBase.RunChecks(wait)
            Initiate()

            Return MyBase.Evaluate()
        Catch ex As InterruptedException
            GlobalErr.logger.LogError(ex.Message, "RequiredChecker.RunChecks")
            Throw
        End Try
    End Function

    Public Overrides ReadOnly Property DataRuleMessage() As String
        Get
            Return "Value is required"
        End Get
    End Property

    Public Overrides Function Evaluate(ByVal row As Integer) As Boolean
        ' Only Nothing or "" fail; a value made of spaces counts as present.
        Return Not String.IsNullOrEmpty(Column(row))
    End Function

    Public Overrides ReadOnly Property RuleName() As String
        Get
            Return "Required"
        End Get
    End Property
End Class
