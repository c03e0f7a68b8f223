' Replaces row data with another value. The line-only Write reports success without writing
' anything. The stream Write hands the line and row number to the column's data source for
' replacement and writes the result. The replacement text comes from a constructor or the Value
' XML attribute, and it is written back only when non-empty.
Imports System.Xml
Imports System.Xml.XPath
Imports System.IO
Public Class ReplaceRow
    Inherits RowAction
    Private _replacement As String

    Friend Overrides Function Write(ByVal line As String) As Boolean
        'Replace row is not meant to manipulate the flatfile data itself
        'It just changes the row data to a column or a pre-defined value
        Return True
    End Function

    Public Overridable ReadOnly Property Replacement() As String
        Get
            Return Me._replacement
        End Get
    End Property

    ''' <summary>
    ''' Needs a non-null stream. The data source decides what replaced line to produce for this row.
    ''' </summary>
    Friend Overloads Overrides Sub Write(ByVal stream As StreamWriter, ByVal line As String, Optional ByVal row As Integer = 0)
        stream.WriteLine(Me.Column.Datasource.ReplaceLine(line, row))
    End Sub

    Public Overrides Function Type() As EnumActionType
        Return EnumActionType.Replace
    End Function


    Public Sub New(ByVal replaceWith As String, ByVal check As IDataRule)
        Me._replacement = replaceWith
        Me.Check = check
    End Sub
    Public Sub New(ByVal check As IDataRule)
        Me.Check = check
    End Sub

    Public Sub New(ByVal definition As IXPathNavigable, ByVal check As IDataRule)
        Me.New(check)
        Dim xml_element As XPathNavigator = definition.CreateNavigator
        Me._replacement = xml_element.GetAttribute("Value", "")
        ' A missing attribute comes back as an empty string, so a missing Value and an empty Value
        ' both give "", and both round-trip as no attribute.
        If String.IsNullOrEmpty((Me._replacement)) Then
            Me._replacement = ""
        End If

    End Sub
    Friend Overrides Function GetNode(ByVal document As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim output As XmlNode
        output = MyBase.GetNode(document)
        If Not String.IsNullOrEmpty(Me._replacement) Then
            CustomGeneralFunctions.XmlNodeAppendAttribute(output.FirstChild, "Value", Me._replacement)
        End If
        Return output
    End Function
    Public Overrides ReadOnly Property TargetText() As String
        Get
            Return Me.Replacement
        End Get
    End Property
    Public Overrides Function Clone() As Object
        Return New ReplaceRow(Me._replacement, Check)
    End Function
End Class
