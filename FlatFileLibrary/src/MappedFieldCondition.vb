' A condition tied to a DataColumn instead of a fixed value. It always renders Name = ? and adds
' one typed parameter whose value it leaves unset. It serializes as a MapField element holding
' only the name and type.
Imports System.Xml.XPath

Public Class MappedFieldCondition
    Inherits FieldCondition

    Private _column As DataColumn

    Public Sub New(ByVal column As DataColumn, ByVal fieldName As String, ByVal condition As EnumOperator, ByVal type As System.Data.OleDb.OleDbType)
        MyBase.New(fieldName, condition, type)
        _column = column
    End Sub

    Public Sub New(ByVal definition As IXPathNavigable, ByVal owner As QueryChecker, ByVal column As DataColumn)
        MyBase.New(definition, owner)
        _column = column
    End Sub

    Public Overrides Function GetNode() As Xml.XmlNode
        ' Only Name and Type are written, since the condition is fixed and no value is stored in
        ' this object.
        Dim newnode As Xml.XmlElement = Owner.Document.CreateElement("", "MapField", "")
        Dim xComponent As XPathNavigator = newnode.CreateNavigator

        xComponent.CreateAttribute("", "Name", "", Me.Name)
        xComponent.CreateAttribute("", "Type", "", TypeToText)
        Return newnode
    End Function

    Default Public ReadOnly Property Value(ByVal row As Integer) As Object
        Get
            Return _column(row)
        End Get
    End Property

    Public Property Column() As DataColumn
        Get
            Return _column
        End Get
        Set(ByVal value As DataColumn)
            _column = value
        End Set
    End Property

    ' always EnumOperator.IsEqual
    Public Overrides Property Condition() As EnumOperator
        Get
            Return EnumOperator.IsEqual
        End Get
        Set(ByVal value As EnumOperator)

        End Set
    End Property

    Public Overrides ReadOnly Property Type() As FieldConditionType
        Get
            Return FieldConditionType.Mapping
        End Get
    End Property

    Public Overrides ReadOnly Property ConditionText() As String
        Get
            Return Name & " = ?"
        End Get
    End Property

    ''' <summary>
    ''' Size and type follow the field, but Value stays unset. The one parameter matches the single
    ''' ? of ConditionText, which OleDb binds by position.
    ''' </summary>
    Public Overrides Sub AddParameters(ByVal cmd As System.Data.OleDb.OleDbCommand)
        Dim param As New System.Data.OleDb.OleDbParameter

        If Me.Size > 0 Then
            param.Size = Me.Size
        End If
        param.OleDbType = Me.FieldType
        cmd.Parameters.Add(param)
    End Sub

End Class
