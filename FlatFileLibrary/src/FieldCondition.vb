' Abstract base for one column condition in a query. It holds the column name, its OleDb type, an
' optional size and the owning QueryChecker, while subclasses supply the SQL text, the
' OleDbCommand parameters and the XML node. The XML constructor reads Name and Type from a field
' element, and TypeToText writes the type back in a form that constructor parses.
Imports System.Xml.XPath

Partial Public MustInherit Class FieldCondition
    Private _name As String
    Private _type As System.Data.OleDb.OleDbType
    ''' <summary>
    ''' -1 means no size; parameters get a Size only when it is above zero.
    ''' </summary>
    Private _size As Integer = -1


    Public MustOverride Function GetNode() As Xml.XmlNode
    Public MustOverride ReadOnly Property Type() As FieldConditionType

    ' act can set condition value to the field
    Public MustOverride Property Condition() As EnumOperator
    Public MustOverride ReadOnly Property ConditionText() As String
    Public MustOverride Sub AddParameters(ByVal cmd As System.Data.OleDb.OleDbCommand)

    ' this two costructors only is used for creating new item in the rule editor
    Protected Sub New(ByVal owner As QueryChecker)
        _owner = owner
    End Sub

    Protected Sub New(ByVal fieldName As String, ByVal condition As EnumOperator, ByVal type As System.Data.OleDb.OleDbType)
        _type = type
        _name = fieldName
        ' Goes through the overridable property, so the subclass's override stores it;
        ' MappedFieldCondition's setter discards it.
        Me.Condition = condition
    End Sub

    ' main constructor
    Protected Sub New(ByVal definition As IXPathNavigable, ByVal owner As QueryChecker)
        _owner = owner
        Dim xComponent As XPathNavigator = definition.CreateNavigator
        _name = xComponent.GetAttribute("Name", "")
        Dim type As String = xComponent.GetAttribute("Type", "")
        If String.IsNullOrEmpty(type) Then
            Throw New Xml.XmlException("Type attribute is required in the ValueField element")
        End If
        ' Parsing ignores case, so "varchar" parses as OleDbType.VarChar; a name that is not an
        ' OleDbType member throws ArgumentException.
        _type = CType([Enum].Parse(GetType(System.Data.OleDb.OleDbType), type, True), System.Data.OleDb.OleDbType)
    End Sub

    Public ReadOnly Property Owner() As QueryChecker
        Get
            Return _owner
        End Get
    End Property

    Public Property Size() As Integer
        Get
            Return _size
        End Get
        Set(ByVal value As Integer)
            _size = value
        End Set
    End Property
    Public ReadOnly Property TypeToText() As String
        Get
            Return [Enum].GetName(GetType(System.Data.OleDb.OleDbType), FieldType)
        End Get
    End Property

    Public Property FieldType() As System.Data.OleDb.OleDbType
        Get
            Return _type
        End Get
        Set(ByVal value As System.Data.OleDb.OleDbType)
            _type = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property
End Class
