' Builds one named query from the parent QueryChecker's Templates XML. Source/From sets the
' parent's table, and each WhereFields element is registered on the parent as a field condition.
' Fields whose value comes from a definition element, by attribute or by Parameter child, are also
' kept here, so GetNode can write them back in the same two shapes. Messages under the template
' are cached by element name and chosen by the parent's Cardinality in DataRuleMessage. _name must
' be set before GetMessages runs, since its XPath selects by that name.
Imports System.Xml.XPath

Partial Public Class CustomQueryTemplate
    Private _name As String
    ''' <summary>
    ''' Message texts keyed by element name, such as Exists, Cardinality and NotExists.
    ''' </summary>
    Private _messages As Collection
    ''' <summary>
    ''' Holds only the fields whose values came from a definition or from AddField, not every
    ''' condition registered on the parent.
    ''' </summary>
    Private _template_fields As TemplateFields

    ''' <summary>
    ''' Registers only WhereFields without an Attribute. Attribute-driven fields are left for
    ''' AddField, so Fields starts empty.
    ''' </summary>
    Public Sub New(ByVal queryName As String, ByVal parent As QueryChecker)
        _parent = parent
        _template_fields = New TemplateFields
        _name = queryName
        GetMessages(parent.Template)
        ' in this section only one node (Query) will be returned
        For Each query As XPathNavigator In parent.Template.CreateNavigator.Select("Templates/Template[@Name='" & queryName & "']/Source/From")
            _parent.TableName = query.InnerXml
        Next
        For Each query As XPathNavigator In parent.Template.CreateNavigator.Select("Templates/Template[@Name='" & queryName & "']/Source/WhereFields/*[not(@Attribute)]")
            _parent.AddField(query)
        Next
    End Sub

    Public ReadOnly Property Fields() As TemplateFields
        Get
            Return _template_fields
        End Get
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    ''' <summary>
    ''' The definition element's local name is the template name. Its attributes or Parameter
    ''' children supply values for WhereFields that carry an Attribute.
    ''' </summary>
    Public Sub New(ByVal definition As IXPathNavigable, ByVal parent As QueryChecker)
        _parent = parent
        _template_fields = New TemplateFields

        Dim xComponent As XPathNavigator = definition.CreateNavigator
        _name = xComponent.LocalName
        Dim fields As XPathNodeIterator
        GetMessages(parent.Template)
        fields = parent.Template.CreateNavigator.Select("Templates/Template[@Name='" & _name & "']/Source")
        ' Exactly one Source must match; none or several throw XmlException.
        Select Case fields.Count
            Case 1
                Dim attribute As String
                Dim vf As FieldCondition
                Dim fld As XPathNavigator
                Dim list_of_fields As XPathNodeIterator
                Dim node As XPathNavigator
                Dim definitionNav As XPathNavigator
                Dim parameterList As XPathNodeIterator
                Dim condition As EnumOperator
                Dim value As String

                ' only one node (Query) will be returned
                fields.MoveNext()
                node = fields.Current
                definitionNav = node.CreateNavigator
                definitionNav.MoveToChild("From", "")
                parent.TableName = definitionNav.InnerXml()
                list_of_fields = node.Select("WhereFields/*")
                For Each fld In list_of_fields
                    ' GetAttribute returns an empty string when the attribute is missing, so plain
                    ' fields go straight to the parent.
                    attribute = fld.GetAttribute("Attribute", "")
                    If String.IsNullOrEmpty(attribute) Then
                        parent.AddField(fld)
                    Else
                        definitionNav = xComponent.CreateNavigator
                        ' An attribute on the definition wins. For example, WhereField
                        ' Attribute="Code" with <Q Code="A1"/> gives a condition on value A1. Its
                        ' operator is taken from the WhereField's own Condition, or IsEqual if
                        ' there is none. hasCondition is True, so GetNode writes Code back as an
                        ' attribute.
                        If definitionNav.MoveToAttribute(attribute, "") Then
                            vf = New ValueFieldCondition(fld, parent, xComponent.GetAttribute(attribute, ""))
                            parent.AddField(vf)
                            _template_fields.Add(New TemplateField(vf, attribute, True))
                        Else
                            ' Otherwise the value and operator come from the single Parameter
                            ' child with that Name; with none or several, the field is not added
                            ' at all.
                            parameterList = xComponent.Select("Parameter[@Name='" & attribute & "']")
                            If parameterList.Count = 1 Then
                                For Each definitionNav In parameterList
                                    value = definitionNav.GetAttribute("Value", "")
                                    condition = FlatFileLibrary.Condition.GetOperatorType(definitionNav.GetAttribute("Condition", ""), value)
                                    vf = New ValueFieldCondition(fld, parent, value, condition)
                                    parent.AddField(vf)
                                    _template_fields.Add(vf, attribute)
                                Next
                            End If
                        End If
                    End If
                Next
            Case 0
                Throw New Xml.XmlException("Template: " & _name & " not found for the template:" & _parent.Template.Name)
            Case Else
                Throw New Xml.XmlException("Several templates with the same name: " & _name & " for the template:" & _parent.Template.Name)
        End Select
    End Sub

    ''' <summary>
    ''' Adds one attribute-driven field after construction; the named template must hold exactly one
    ''' ValueField with that Attribute. hasCondition follows whether that element has its own
    ''' Condition, which decides how GetNode writes it.
    ''' </summary>
    Friend Sub AddField(ByVal queryName As String, ByVal attributeName As String, ByVal value As String, ByVal cond As EnumOperator)
        Dim templates As XPathNodeIterator
        templates = _parent.Template.CreateNavigator.Select("Templates/Template[@Name='" & queryName & _
                     "']/Source/WhereFields/ValueField[@Attribute='" & attributeName & "']")
        If templates.Count = 1 Then
            templates.MoveNext()
            Dim fld As XPathNavigator = templates.Current
            Dim vf As New ValueFieldCondition(fld, _parent, value, cond)
            Dim strCondition As String = fld.GetAttribute("Condition", "")
            Dim hasCondition As Boolean

            hasCondition = Not String.IsNullOrEmpty(strCondition)

            _parent.AddField(vf)
            _template_fields.Add(vf, attributeName, hasCondition)
        Else
            Throw New Xml.XmlException("There must be one node where template name: " & Template.Name & " and Attribute: " & attributeName)
        End If
    End Sub

    ''' <summary>
    ''' Reverses the second constructor. Fields with HasCondition become attributes of an element
    ''' named after the query and carry the evaluated Value. The rest become Parameter children with
    ''' the raw OriginalValue (omitted when empty) and the operator text.
    ''' </summary>
    Friend Function GetNode() As Xml.XmlNode
        Dim newnode As Xml.XmlElement = _parent.Document.CreateElement(_name)
        Dim el As TemplateField
        Dim subel As Xml.XmlElement
        For Each el In _template_fields
            If el.HasCondition Then
                CustomGeneralFunctions.XmlNodeAppendAttribute(newnode, el.Attribute, el.Value)
            Else
                subel = _parent.Document.CreateElement("Parameter")
                CustomGeneralFunctions.XmlNodeAppendAttribute(subel, "Name", el.Attribute)
                If Not String.IsNullOrEmpty(el.OriginalValue) Then
                    CustomGeneralFunctions.XmlNodeAppendAttribute(subel, "Value", el.OriginalValue)
                End If
                CustomGeneralFunctions.XmlNodeAppendAttribute(subel, "Condition", FlatFileLibrary.Condition.GetOperatorType(el.Field.Condition))
                newnode.AppendChild(subel)
            End If
        Next
        Return newnode
    End Function

    Private Sub GetMessages(ByVal template As IXPathNavigable)
        Dim message As XPathNavigator
        Dim iMessages As XPathNodeIterator
        message = template.CreateNavigator

        If _messages Is Nothing Then
            _messages = New Collection
        End If
        iMessages = message.Select("Templates/Template[@Name='" & _name & "']/Messages/*")

        Do While iMessages.MoveNext
            message = iMessages.Current
            ' Collection keys must be unique, so a later message with the same element name
            ' replaces the earlier one instead of throwing.
            If (_messages.Count > 0) AndAlso _messages.Contains(message.LocalName) Then
                _messages.Remove(message.LocalName)
            End If
            _messages.Add(message.InnerXml, message.LocalName)
        Loop
    End Sub

    ''' <summary>
    ''' Appends the attribute=value pairs of the kept fields to the cardinality's message. With
    ''' message "Missing" and fields Code=A1, Kind=B it returns "Missing(Code=A1, Kind=B)"; with no
    ''' fields it returns "Missing()". Item throws when the template lacks the needed message.
    ''' </summary>
    Public ReadOnly Property DataRuleMessage() As String
        Get
            Dim fld As TemplateField
            Dim message As String
            Dim first As Boolean

            Select Case _parent.Cardinality
                Case CardinalityType.Exists
                    message = _messages.Item("Exists")
                Case CardinalityType.Condition
                    message = _messages.Item("Cardinality")
                Case CardinalityType.NotExists
                    message = _messages.Item("NotExists")
                Case Else
                    message = "Wrong type of query rule."
            End Select
            message &= "("
            first = True
            For Each fld In _template_fields
                If first Then
                    first = False
                    message &= fld.Attribute & "=" & fld.Value
                Else
                    message &= ", " & fld.Attribute & "=" & fld.Value
                End If
            Next
            message &= ")"
            Return message
        End Get
    End Property

    ''' <summary>
    ''' Parent's template, used by AddField's error text.
    ''' </summary>
    Friend ReadOnly Property Template() As Template
        Get
            Return _parent.Template
        End Get
    End Property
End Class
