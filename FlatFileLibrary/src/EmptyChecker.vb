' Takes all checking from RequiredChecker and overrides only the rule type, the rule name and the
' XML it writes.
Option Strict On

Imports System.Xml

Public Class EmptyChecker
    Inherits RequiredChecker

#Region "New"
    Public Sub New(ByVal parent As GeneralChecker, ByVal column As DataColumn)
        MyBase.New(column, parent)
    End Sub

#End Region

#Region "Variables"

#Region "Members"

    Public Overrides ReadOnly Property Type() As DataRuleType
        Get
            Return DataRuleType.Empty
        End Get
    End Property

#End Region

#End Region

#Region "XmlNode"


    ''' <summary>
    ''' Writes an Empty element carrying nothing of its own, then appends the Where and Action XML.
    ''' </summary>
    Friend Overrides Function GetNode() As XmlNode
        Dim node As XmlElement
        node = Document.CreateElement("Empty", "")
        Me.AppendWhereXml(node)
        Me.AppendActionXml(node)
        Return node
    End Function

#End Region

#Region "Overridable Members"

    Public Overrides ReadOnly Property RuleName() As String
        Get
            Return "Empty"
        End Get
    End Property

#End Region
End Class
