Imports System.Xml

''' <summary>
''' What each kind of query rule supplies: its SELECT clause, how it reads the command's result and
''' the attributes it writes back.
''' </summary>
Partial Public MustInherit Class QueryChecker

    Public MustOverride Property Cardinality() As CardinalityType
    Protected MustOverride ReadOnly Property CommandResult() As Boolean
    Public MustOverride ReadOnly Property SelectClause() As String
    Protected MustOverride Sub AppendAttributes(ByVal node As XmlNode)

End Class
