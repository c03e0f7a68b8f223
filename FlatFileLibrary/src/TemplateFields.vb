''' <summary>
''' Ordered list of TemplateField entries that any caller can enumerate but only this assembly can
''' fill. Each entry pairs a ValueFieldCondition with the template attribute that named it. A flag
''' decides whether CustomQueryTemplate.GetNode writes the entry as an attribute or as a Parameter
''' element.
''' </summary>
Public Class TemplateFields
    Implements System.Collections.Generic.IEnumerable(Of TemplateField)
    Private _fields As Generic.List(Of TemplateField)
    Friend Sub New()
        _fields = New Generic.List(Of TemplateField)
    End Sub
    Friend Sub Add(ByVal field As TemplateField)
        _fields.Add(field)
    End Sub

    ''' <summary>
    ''' field must be a ValueFieldCondition at run time: TemplateField takes that type, and the
    ''' implicit conversion throws InvalidCastException for a MappedFieldCondition.
    ''' </summary>
    Friend Sub Add(ByVal field As FieldCondition, ByVal attribute As String)
        _fields.Add(New TemplateField(field, attribute))
    End Sub

    Friend Sub Add(ByVal field As FieldCondition, ByVal attribute As String, ByVal hasCondition As Boolean)
        _fields.Add(New TemplateField(field, attribute, hasCondition))
    End Sub

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of TemplateField) _
        Implements System.Collections.Generic.IEnumerable(Of TemplateField).GetEnumerator
        Return _fields.GetEnumerator
    End Function

    ''' <summary>
    ''' Non-generic form required by IEnumerable(Of T); it hands out the same list enumerator.
    ''' </summary>
    Public Function GetEnumerator1() As System.Collections.IEnumerator _
        Implements System.Collections.IEnumerable.GetEnumerator
        Return _fields.GetEnumerator
    End Function
End Class

Public Class TemplateField
    Private _field As ValueFieldCondition
    Private _attribute As String
    Private _has_condition As Boolean

    ''' <summary>
    ''' Defaults hasCondition to False, so GetNode writes the entry as a Parameter child.
    ''' </summary>
    Friend Sub New(ByVal [field] As ValueFieldCondition, ByVal attribute As String)
        Me.New([field], attribute, False)
    End Sub

    Friend Sub New(ByVal [field] As ValueFieldCondition, ByVal attribute As String, ByVal hasCondition As Boolean)
        _field = field
        _attribute = attribute
        _has_condition = hasCondition
    End Sub

    Public ReadOnly Property Field() As ValueFieldCondition
        Get
            Return _field
        End Get
    End Property

    Public ReadOnly Property Attribute() As String
        Get
            Return _attribute
        End Get
    End Property

    Public ReadOnly Property HasCondition() As Boolean
        Get
            Return _has_condition
        End Get
    End Property

    ''' <summary>
    ''' Raw stored text, whereas Value returns it after ReplaceExpression.Evaluate.
    ''' </summary>
    Public ReadOnly Property OriginalValue() As String
        Get
            Return _field.Value
        End Get
    End Property

    ' internally the value can be changed during the evaluation of fields
    Public ReadOnly Property Value() As String
        Get
            Return _field.SecondValue
        End Get
    End Property
End Class
