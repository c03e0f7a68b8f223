' A condition comparing a column with a fixed text value: it renders a parameterized SQL fragment,
' adds the matching OleDb parameters and writes itself back as a ValueField element. The raw text
' is kept in _value, while SecondValue passes it through ReplaceExpression.Evaluate. Single-value
' operators bind that evaluated text, but IN and BETWEEN split the raw text on commas.
' ConditionText, NeedParameter and AddParameters must agree on the number of markers, since OleDb
' binds parameters by position.
Imports System.Xml.XPath

Public Class ValueFieldCondition
    Inherits FieldCondition
    ''' <summary>
    ''' Nothing for IS NULL and IS NOT NULL, otherwise the text given. CStr turns Nothing into an
    ''' empty string wherever it is read.
    ''' </summary>
    Private _value As Object
    Private _condition As EnumOperator

    Public Sub New(ByVal fieldName As String, ByVal value As String, ByVal condition As EnumOperator, _
                   ByVal type As System.Data.OleDb.OleDbType)
        MyBase.New(fieldName, condition, type)
        Select Case condition
            Case EnumOperator.IsNull, EnumOperator.IsNotNull
                _value = Nothing
            Case Else
                _value = value
        End Select
    End Sub

    Public Sub Create(ByVal attributeName As String, ByVal value As String, ByVal owner As QueryChecker)
    End Sub

    ' main constructor. it gets the same values as folder Input
    Public Sub New(ByVal xmlDefinition As IXPathNavigable, ByVal owner As QueryChecker, ByVal value As String)
        Me.New(xmlDefinition, owner, value, EnumOperator.IsNotSet)
    End Sub

    Public Sub New(ByVal xmlDefinition As IXPathNavigable, ByVal owner As QueryChecker, ByVal value As String, ByVal cond As EnumOperator)
        MyBase.New(xmlDefinition, owner)
        Dim xComponent As XPathNavigator = xmlDefinition.CreateNavigator
        Dim strCondition As String = xComponent.GetAttribute("Condition", "")

        ' The value is stored before the operator is resolved because GetOperatorType receives
        ' SecondValue, which reads _value.
        Select Case cond
            Case EnumOperator.IsNull, EnumOperator.IsNotNull
                _value = Nothing
            Case Else
                _value = value
        End Select
        ' IsNotSet means take the operator from the element's Condition attribute, defaulting to
        ' IsEqual when it is missing.
        If cond = EnumOperator.IsNotSet Then
            If Not String.IsNullOrEmpty(strCondition) Then
                Me.Condition = FlatFileLibrary.Condition.GetOperatorType(strCondition, Me.SecondValue)
            Else
                Me.Condition = EnumOperator.IsEqual
            End If
        Else
            Me.Condition = cond
        End If
    End Sub

    Public Overrides ReadOnly Property ConditionText() As String
        Get
            ' attribute var in this case can be System.Int32
            Select Case Me.Condition
                Case EnumOperator.RegularExpression
                    ' The only case with a named marker; AddParameters still adds one parameter
                    ' for it.
                    Return " REGEXP_LIKE(" & Name & ", :" & Name & ")"
                Case EnumOperator.IsNull
                    Return Name & " IS NULL"
                Case EnumOperator.IsNotNull
                    Return Name & " IS NOT NULL"
                Case EnumOperator.IsIn
                    ' One marker per comma-separated item: "A,B,C" gives Name IN (?,?,?). An empty
                    ' value still gives one marker, since Split returns one empty item.
                    Dim markers() As String = Split(CStr(_value), ",")
                    For index As Integer = 0 To markers.GetUpperBound(0)
                        markers(index) = "?"
                    Next
                    Return Name & " IN (" & Join(markers, ",") & ")"
                Case EnumOperator.IsBetween
                    ' Two markers; AddParameters demands exactly two comma-separated values.
                    Return Name & " BETWEEN ? AND ? "
                Case Else
                    ' Tests the raw text: an empty value turns = into IS NULL and != into IS NOT
                    ' NULL with no marker, matching NeedParameter.
                    If (Me.Condition = EnumOperator.IsEqual) AndAlso String.IsNullOrEmpty(CStr(_value)) Then
                        Return Name & " IS NULL"
                    ElseIf (Me.Condition = EnumOperator.NotEquals) AndAlso String.IsNullOrEmpty(CStr(_value)) Then
                        Return Name & " IS NOT NULL"
                    Else
                        ' Otherwise the operator text from GetOperatorType followed by one marker.
                        Return Name & " " & FlatFileLibrary.Condition.GetOperatorType(Me.Condition) & " ?"
                    End If
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Reads Value and Condition straight from the element, setting the value first so
    ''' GetOperatorType can see it through SecondValue.
    ''' </summary>
    Public Sub New(ByVal definition As IXPathNavigable, ByVal owner As QueryChecker)
        MyBase.New(definition, owner)
        Dim xComponent As XPathNavigator = definition.CreateNavigator
        Dim strCondition As String = xComponent.GetAttribute("Condition", "")
        _value = xComponent.GetAttribute("Value", "")

        ' if the Condition is not mentioned it is default equal
        If Not String.IsNullOrEmpty(strCondition) Then
            Me.Condition = FlatFileLibrary.Condition.GetOperatorType(strCondition, Me.SecondValue)
        Else
            Me.Condition = EnumOperator.IsEqual
        End If
    End Sub

    ''' <summary>
    ''' Condition is always written as text the constructors can parse back; Value is left out for
    ''' null tests.
    ''' </summary>
    Public Overrides Function GetNode() As Xml.XmlNode
        Dim newnode As Xml.XmlElement = Owner.Document.CreateElement("", "ValueField", "")
        Dim xComponent As XPathNavigator = newnode.CreateNavigator

        xComponent.CreateAttribute("", "Name", "", Me.Name)
        xComponent.CreateAttribute("", "Type", "", TypeToText)
        xComponent.CreateAttribute("", "Condition", "", FlatFileLibrary.Condition.GetOperatorType(Me.Condition))
        Select Case Me.Condition
            Case EnumOperator.IsNull, EnumOperator.IsNotNull
            Case Else
                xComponent.CreateAttribute("", "Value", "", CStr(_value))
        End Select
        Return newnode
    End Function

    Friend ReadOnly Property Value() As String
        Get
            Return CStr(_value)
        End Get
    End Property

    ''' <summary>
    ''' The getter evaluates while the setter stores raw text, so a value read back can differ from
    ''' the one set.
    ''' </summary>
    Friend Property SecondValue() As String
        Get
            'most of time the function doesn`t change the value
            Return ReplaceExpression.Evaluate(CStr(_value))
        End Get
        Set(ByVal value As String)
            _value = value
        End Set
    End Property

    Public Overrides Property Condition() As EnumOperator
        Get
            Return _condition
        End Get
        Set(ByVal value As EnumOperator)
            _condition = value
        End Set
    End Property

    Public Overrides ReadOnly Property Type() As FieldConditionType
        Get
            Return FieldConditionType.Value
        End Get
    End Property

    ''' <summary>
    ''' Null tests never take a parameter and IN always does. = and != take one only for a non-empty
    ''' value, which ConditionText otherwise turns into a null test; the others always do.
    ''' </summary>
    Private ReadOnly Property NeedParameter() As Boolean
        Get
            Select Case Me.Condition
                Case EnumOperator.IsNotNull, EnumOperator.IsNull
                    Return False
                Case EnumOperator.IsIn
                    Return True
                Case Else
                    If String.IsNullOrEmpty(CStr(_value)) AndAlso (Me.Condition = EnumOperator.IsEqual OrElse Me.Condition = EnumOperator.NotEquals) Then
                        Return False
                    Else
                        Return True
                    End If
            End Select
        End Get
    End Property

    ''' <summary>
    ''' BETWEEN "1,10" adds parameters "1" and "10", while "1" or "1,5,10" throws ArgumentException.
    ''' IN items are the raw, untrimmed split pieces, so "A, B" binds "A" and " B".
    ''' </summary>
    Public Overrides Sub AddParameters(ByVal cmd As System.Data.OleDb.OleDbCommand)
        Dim params() As String

        If (NeedParameter) Then
            If (Me.Condition = EnumOperator.IsIn) Then
                For Each item As String In Split(CStr(_value), ",")
                    cmd.Parameters.Add(NewParameter(item))
                Next
            ElseIf (Me.Condition = EnumOperator.IsBetween) Then
                params = Split(CStr(_value), ",")
                If Not params Is Nothing AndAlso params.GetUpperBound(0) = 1 Then
                    cmd.Parameters.Add(NewParameter(params(0)))
                    cmd.Parameters.Add(NewParameter(params(1)))
                Else
                    Throw New ArgumentException("IN operator must have to parameters.")
                End If
            Else
                ' Every other operator binds the evaluated SecondValue, not the raw text.
                cmd.Parameters.Add(NewParameter(SecondValue))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Positional parameter carrying the field's OleDb type, its Size only when above zero, and the
    ''' value as a string.
    ''' </summary>
    Private Function NewParameter(ByVal value As String) As System.Data.OleDb.OleDbParameter
        Dim param As New System.Data.OleDb.OleDbParameter

        If Me.Size > 0 Then
            param.Size = Me.Size
        End If
        param.OleDbType = Me.FieldType
        param.Value = value
        Return param
    End Function
End Class
