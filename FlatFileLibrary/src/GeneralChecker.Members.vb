Imports System.Xml

''' <summary>
''' The members every concrete rule supplies.
''' </summary>
Partial Public MustInherit Class GeneralChecker

    Public MustOverride ReadOnly Property Type() As DataRuleType Implements IDataRule.Type
    Public MustOverride Function Evaluate(ByVal row As Integer) As Boolean Implements IDataRule.Evaluate
    Public MustOverride Function Clone() As Object Implements ICloneable.Clone
    Friend MustOverride Function GetNode() As XmlNode Implements IHasXmlNode.GetNode
    Public MustOverride Function Initiate() As Boolean
    Public MustOverride ReadOnly Property DataRuleMessage() As String
    Public MustOverride ReadOnly Property RuleName() As String

    ''' <summary>
    ''' Points the rule at column, when one is given, before its columns are initiated.
    ''' </summary>
    Public Overridable Function InitiateMyColumns(ByVal table As DataTable, ByVal column As DataColumn) As Boolean
        If column IsNot Nothing Then _column = column
        Return InitiateMyColumns()
    End Function

End Class
