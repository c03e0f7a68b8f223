' Filter conditions compare a value read from data (the first value) against a benchmark (the
' second value) with an operator such as =, <, IN, LIKE, REGEXP, BETWEEN or IS NULL. The Create
' factories inspect the benchmark text and the operator to pick a numeric, string or date
' subclass, then set ConditionOperator, which binds a private delegate to the matching evaluation
' method. A caller then assigns FirstValue, which also records whether the value is empty, and
' reads Result. Result settles empty values by the blank-value rule before calling the bound
' evaluator. Subclasses supply typed storage, parsing and comparisons, and the base derives the
' negated comparisons from their opposites.
Imports System.Text.RegularExpressions
Imports System.Globalization
Public MustInherit Class Condition
#Region "Public MustOverride Functions and properties"
    Public MustOverride Property FirstValue() As String
    Public MustOverride Property SecondValue() As String
#End Region

#Region "Public Functions"
    Protected MustOverride Function EvaluateEquals() As Boolean
    Protected MustOverride Function EvaluateGreater() As Boolean
    Protected MustOverride Function EvaluateLess() As Boolean
    Protected MustOverride Function EvaluateIN() As Boolean
    Protected MustOverride Function EvaluateLike() As Boolean
    Protected MustOverride Function EvaluateBetween() As Boolean
    Protected MustOverride Function EvaluateIsNull() As Boolean
#End Region

    ''' <summary>
    ''' If the value is empty or null, allow blank values
    ''' Non-required
    ''' </summary>
Public Shared Function Create(ByVal benchmark As String, ByVal condition As EnumOperator) As Condition
        ' AllowBlankValues is passed as False, so an empty first value makes Result false for
        ' every operator except IS NULL and IS NOT NULL.
        Return Create(benchmark, condition, False)
    End Function

    ''' <summary>
    ''' Set by each subclass's FirstValue setter and read by Result before any evaluator runs.
    ''' </summary>
    Protected Property IsEmptyValue() As Boolean

        Get
            Return _is_empty_value
        End Get
        Set(ByVal Value As Boolean)
            _is_empty_value = Value
        End Set
    End Property
    Public Overrides Function ToString() As String
        Select Case _condition_type
            Case EnumOperator.IsNotNull, EnumOperator.IsNull
                ' Null checks have no operand, so only the keyword is returned, e.g. "IS NULL";
                ' other operators append the benchmark text, e.g. "> 5".
                Return GetOperatorType(_condition_type) & ""
            Case Else
                Return GetOperatorType(_condition_type) & " " & SecondValue
        End Select
    End Function

    ''' <summary>
    ''' GetValueType classifies the benchmark text to choose the subclass. The operator is set after
    ''' construction because the ConditionOperator setter reads SecondValue, which must already hold
    ''' the benchmark.
    ''' </summary>
    Public Shared Function Create(ByVal benchmark As String, ByVal condition As EnumOperator, ByVal allowBlankValues As Boolean) As Condition
        Dim oCondition As Condition

        Select Case GetValueType(benchmark, condition)
            Case EnumBenchmarkType.None
                oCondition = New StringCondition(benchmark)
            Case EnumBenchmarkType.DateType
                ' The format index is kept so that later first values are parsed with the same
                ' date pattern, and the same style, so that both compare in any time zone.
                Dim formatIndex As Integer = IsDateFormat(benchmark)
                oCondition = New DateCondition(Date.ParseExact(benchmark, ConditionDateFormat.DateFormats(formatIndex), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal), formatIndex)
            Case EnumBenchmarkType.DateArray
                ' The list's parts carry the format, so the first part's is taken.
                oCondition = New DateCondition(benchmark, IsDateFormat(Strings.Split(benchmark, ",")(0)))
            Case EnumBenchmarkType.Numeric
                oCondition = New NumericCondition(CType(benchmark, Integer))
            Case EnumBenchmarkType.NumericArray
                ' Reached only for IN and BETWEEN, whose benchmark is a comma list such as "1,5".
                oCondition = New NumericCondition(benchmark, ",")
            Case EnumBenchmarkType.StringType
                oCondition = New StringCondition(benchmark)
            Case Else
                ' StringType and any other classification both fall back to text comparison.
                oCondition = New StringCondition(benchmark)
        End Select
        oCondition.ConditionOperator = condition
        oCondition.AllowBlankValues = allowBlankValues
        Return oCondition
    End Function

    Public Shared Function Create(ByVal benchmark As String, ByVal operatorText As String) As Condition
        Return Create(benchmark, operatorText, False)
    End Function
    ''' <summary>
    ''' The operator text is mapped with the benchmark in view, so "=" with an empty benchmark
    ''' becomes IS NULL and "!=" becomes IS NOT NULL before the subclass is chosen.
    ''' </summary>
    Public Shared Function Create(ByVal benchmark As String, ByVal operatorText As String, _
ByVal allowBlankValues As Boolean) As Condition

        Dim condType As EnumOperator
        condType = GetOperatorType(operatorText, benchmark)

        Return Create(benchmark, condType, allowBlankValues)
    End Function

    ''' <summary>
    ''' Starts as IsNotSet, for which Result returns true without evaluating.
    ''' </summary>
    Private _condition_type As EnumOperator = EnumOperator.IsNotSet
    Private _benchmark_type As EnumBenchmarkType = EnumBenchmarkType.None
    Private _is_empty_value As Boolean
    ''' <summary>
    ''' Stores the inverse of AllowBlankValues.
    ''' </summary>
    Private _required As Boolean

    Private Delegate Function EvalFunc() As Boolean
    ''' <summary>
    ''' Bound by the ConditionOperator setter and called by Result; it stays Nothing until an
    ''' operator is set.
    ''' </summary>
    Private Evaluate As EvalFunc

#Region "New"
    ''' <summary>
    ''' Only operator text is given, so the placeholder benchmark "dummy" is used, which classifies
    ''' as text.
    ''' </summary>
    Public Shared Function Create(ByVal condition As String) As Condition
        Return Create("dummy", condition)
    End Function
    ''' <summary>
    ''' Here the condition argument carries the operator's numeric enum value as text, which CInt
    ''' converts. The one-argument GetValueType chooses a numeric condition for any text other than
    ''' "LIKE".
    ''' </summary>
    Public Shared Function Create(ByVal benchmark As Long, ByVal condition As String) As Condition
        Dim c As Condition
        Dim type As EnumBenchmarkType
        type = GetValueType(condition)
        If type = EnumBenchmarkType.Numeric Then
            c = New NumericCondition(CType(benchmark, Integer))
        Else
            c = New StringCondition(CStr(benchmark))
        End If

        c.ConditionOperator = CType(CInt(condition), EnumOperator)
        Return c
    End Function
#End Region


#Region "Shared Functions"


    'Dates should be validated in DateCondition New, not here


    ''' <summary>
    ''' Validates that value has one of date formats, specified in the ConditionDateFormat
    ''' </summary>
    ''' <returns>Format index from ConditionDateFormat if succesfull, -1 if non of Date formats is applicable</returns>
    Protected Shared Function IsDateFormat(ByVal value As String) As Integer
        ' Returns the index of the first pattern in ConditionDateFormat.RegExpDateFormats that
        ' matches the whole value. The same index selects the parse pattern in DateFormats, so the
        ' two lists must stay in the same order.
        If value Is Nothing Then Return -1
        Dim i As Integer = 0
        Dim reg As String

        For Each reg In ConditionDateFormat.RegExpDateFormats
            ' Anchoring with ^ and $ keeps a date embedded in longer text from counting.
            If Regex.IsMatch(value, "^" & reg & "$") Then
                Return i
            End If

            i += 1
        Next
        Return -1
    End Function
    ''' <summary>
    ''' The checks run in priority order: LIKE and REGEXP always keep text; empty benchmarks for =,
    ''' IS NULL and IS NOT NULL need no typed operand; then come a single date, a comma list of
    ''' dates, a numeric list, a single number and finally plain text.
    ''' </summary>
    Private Shared Function GetValueType(ByVal value As String, ByVal operatorText As EnumOperator) As EnumBenchmarkType

        If operatorText = EnumOperator.IsLike Then Return EnumBenchmarkType.StringType
        If operatorText = EnumOperator.RegularExpression Then Return EnumBenchmarkType.StringType
        If operatorText = EnumOperator.IsEqual _
            AndAlso (value = "" OrElse value Is Nothing) Then
            'THIS IS IMPORTANT "" = "" must be null
            Return EnumBenchmarkType.None
        End If
        If String.IsNullOrEmpty(value) Then
            If operatorText = EnumOperator.IsNull OrElse operatorText = EnumOperator.IsNotNull Then
                Return EnumBenchmarkType.None
            End If
        End If

        If IsDateFormat(value) >= 0 Then
            Return EnumBenchmarkType.DateType
        End If
        If DateCondition.ArrayOfDates(value, ",") Then
            Return EnumBenchmarkType.DateArray
        End If
        ' The list form applies only to IN and BETWEEN; with any other operator, "1,5" falls
        ' through to the single-number check.
        If NumericCondition.ArrayOfNumbers(value, ",") _
            AndAlso (operatorText = EnumOperator.IsIn OrElse operatorText = EnumOperator.IsBetween) Then
            Return EnumBenchmarkType.NumericArray
        End If

        If IsNumeric(value) Then
            Return EnumBenchmarkType.Numeric
        End If
        Return EnumBenchmarkType.StringType
    End Function

    Private Shared Function GetValueType(ByVal operatorText As String) As EnumBenchmarkType

        If operatorText = "LIKE" Then Return EnumBenchmarkType.StringType

        Return EnumBenchmarkType.Numeric
    End Function
    ''' <summary>
    ''' The benchmark matters only for = and !=, where an empty one turns them into IS NULL and IS
    ''' NOT NULL. Matching ignores case, so "like" and "Between" are accepted, and unknown text
    ''' gives IsNotSet.
    ''' </summary>
    Public Shared Function GetOperatorType(ByVal operatorText As String, ByVal value As String) As EnumOperator
        'Returns EnumOperator.IsNotSet if operatorText IsNot recognized
        If operatorText Is Nothing Then Return EnumOperator.IsNotSet
        Select Case operatorText.ToUpper(CultureInfo.InvariantCulture)
            Case "="
                If String.IsNullOrEmpty(value) Then Return EnumOperator.IsNull
                Return EnumOperator.IsEqual
            Case "!="
                If String.IsNullOrEmpty(value) Then Return EnumOperator.IsNotNull
                Return EnumOperator.NotEquals
            Case ">"
                Return EnumOperator.Greater
            Case "<"
                Return EnumOperator.Less
            Case "<="
                Return EnumOperator.EqualsOrLess
            Case ">="
                Return EnumOperator.EqualsOrGreater
            Case "IN"
                Return EnumOperator.IsIn
            Case "LIKE"
                Return EnumOperator.IsLike
            Case "REGEXP"
                Return EnumOperator.RegularExpression
            Case "NOT NULL"
                Return EnumOperator.IsNotNull
            Case "IS NOT NULL"
                Return EnumOperator.IsNotNull
            Case "IS NULL"
                Return EnumOperator.IsNull
            Case "BETWEEN"
                Return EnumOperator.IsBetween
            Case Else
                Return EnumOperator.IsNotSet
        End Select

    End Function
    ''' <summary>
    ''' The reverse mapping used by ToString. Both "NOT NULL" and "IS NOT NULL" come back as "IS NOT
    ''' NULL", and IsNotSet gives Nothing.
    ''' </summary>
    Public Shared Function GetOperatorType(ByVal value As EnumOperator) As String
        Select Case value
            Case EnumOperator.IsBetween
                Return "BETWEEN"
            Case EnumOperator.EqualsOrGreater
                Return ">="
            Case EnumOperator.IsEqual
                Return "="
            Case EnumOperator.EqualsOrLess
                Return "<="
            Case EnumOperator.Greater
                Return ">"
            Case EnumOperator.IsIn
                Return "IN"
            Case EnumOperator.Less
                Return "<"
            Case EnumOperator.IsLike
                Return "LIKE"
            Case EnumOperator.NotEquals
                Return "!="
            Case EnumOperator.RegularExpression
                Return "REGEXP"
            Case EnumOperator.IsNull
                Return "IS NULL"
            Case EnumOperator.IsNotNull
                Return "IS NOT NULL"
            Case EnumOperator.IsNotSet
                Return Nothing
            Case Else
                Return Nothing
        End Select
    End Function


#End Region

    Public Property ConditionOperator() As EnumOperator
        Get
            Return _condition_type
        End Get
        Set(ByVal value As EnumOperator)
            ' Storing the operator also rebinds Evaluate, so the setter must run after the
            ' benchmark is stored.
            _condition_type = value
            Select Case value
                Case EnumOperator.IsEqual
                    ' An empty benchmark switches = to the null test; for example, a string
                    ' condition built from "" with = evaluates as IS NULL.
                    If String.IsNullOrEmpty(SecondValue) Then
                        Evaluate = AddressOf EvaluateIsNull
                    Else
                        Evaluate = AddressOf EvaluateEquals
                    End If
                Case EnumOperator.NotEquals
                    If String.IsNullOrEmpty(SecondValue) Then
                        Evaluate = AddressOf EvaluateNotNull
                    Else
                        Evaluate = AddressOf EvaluateNotEquals
                    End If
                Case EnumOperator.Greater
                    Evaluate = AddressOf EvaluateGreater
                Case EnumOperator.Less
                    Evaluate = AddressOf EvaluateLess

                Case EnumOperator.EqualsOrLess
                    Evaluate = AddressOf EvaluateEqualLess
                Case EnumOperator.EqualsOrGreater
                    Evaluate = AddressOf EvaluateEqualGreater
                Case EnumOperator.IsIn
                    Evaluate = AddressOf EvaluateIN
                Case EnumOperator.IsLike
                    Evaluate = AddressOf EvaluateLike
                Case EnumOperator.RegularExpression
                    Evaluate = AddressOf EvaluateRegularExpression
                Case EnumOperator.IsNull

                    Evaluate = AddressOf EvaluateIsNull
                Case EnumOperator.IsNotNull
                    Evaluate = AddressOf EvaluateNotNull

                Case EnumOperator.IsBetween
                    Evaluate = AddressOf EvaluateBetween
                Case EnumOperator.IsNotSet
                    ' The field already holds IsNotSet when this throws, so Result afterwards
                    ' returns true.
                    Throw New System.ArgumentException("Operator vaue is not set for codition")
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Each condition defines if blank value (passed as first value to Condition.Evaluate
    ''' result has to be positive or negative.
    ''' If AllowBlankValue is set to true then blank value always isspecified as evaluation succesfull.
    ''' If it is set to false, then evaluation might(depends on condition type) either 
    ''' fail or success
    ''' </summary>
    Public Property AllowBlankValues() As Boolean
        Get
            ' The storage is inverted: AllowBlankValues True means _required is False, which makes
            ' Result true for an empty first value under most operators.
            Return Not _required
        End Get
        Set(ByVal Value As Boolean)
            _required = Not Value
        End Set
    End Property
    Protected Property BenchmarkType() As EnumBenchmarkType
        Get
            Return _benchmark_type
        End Get
        Set(ByVal Value As EnumBenchmarkType)
            _benchmark_type = Value
        End Set
    End Property

#Region "evalaution"
    Public ReadOnly Property Result() As Boolean

        Get
            ' Order matters. An unset operator passes. An empty first value is then settled
            ' without the evaluator: IS NULL gives true, IS NOT NULL gives false, and anything
            ' else is true only when blanks are allowed. Only a non-empty value reaches Evaluate.
            If _condition_type = EnumOperator.IsNotSet Then Return True

            If _is_empty_value Then
                Select Case _condition_type
                    Case EnumOperator.IsNull
                        Return True
                    Case EnumOperator.IsNotNull
                        Return False
                    Case Else
                        Return Not _required 'IF Value is emptu Eval result is False unless required wasnt set to True (ignore error)
                End Select
            End If
            Return Evaluate()
        End Get
    End Property

    ''' <summary>
    ''' Lets a subclass change the operator without rebinding Evaluate, as
    ''' StringCondition.SecondValue does.
    ''' </summary>
    Protected Property ConditionType() As EnumOperator
        Get
            Return _condition_type
        End Get
        Set(ByVal value As EnumOperator)
            _condition_type = value
        End Set
    End Property

    ''' <summary>
    ''' These defaults are derived from the opposite comparison, e.g. &gt;= is "not &lt;". The
    ''' subclasses here override some of them with direct comparisons.
    ''' </summary>
    Protected Overridable Function EvaluateNotEquals() As Boolean
        Return Not EvaluateEquals()
    End Function

    Protected Overridable Function EvaluateEqualGreater() As Boolean
        Return Not EvaluateLess()
    End Function

    Protected Overridable Function EvaluateEqualLess() As Boolean
        Return Not EvaluateGreater()
    End Function

    Protected Overridable Function EvaluateRegularExpression() As Boolean
        ' Only StringCondition overrides this; for the other types, REGEXP logs an error and
        ' passes.
        GlobalErr.logger.LogError("Should be called from String Condition Class Object", "Condition.EvalRegExp")
        Return True
    End Function

    Protected Overridable Function EvaluateNotSet() As Boolean

        Return True
    End Function

    Protected Overridable Function EvaluateNotNull() As Boolean
        ' Not-null is the negation of each subclass's own null test.
        Return Not EvaluateIsNull()

    End Function

#End Region
    ''' <summary>
    ''' Protected, so instances come only from the Create factories or from subclass constructors.
    ''' </summary>
    Protected Sub New()
    End Sub
End Class
''' <summary>
''' Compares numbers held as Single. The benchmark is either one value in val2 or a list in val2_arr
''' for IN and BETWEEN.
''' </summary>
Public Class NumericCondition : Inherits Condition


#Region "Shared Functions"
    ''' <summary>
    ''' Splits the text into one slot per delimited part. A non-numeric part stays 0 rather than
    ''' failing, so "3,x" gives {3, 0}.
    ''' </summary>
    Private Shared Function CSingleArray(ByVal str As String, ByVal delimiter As String) As Single()
        Dim st() As String = Strings.Split(str, delimiter)
        Dim i As Integer
        Dim result() As Single
        ReDim result(UBound(st))
        For i = 0 To UBound(result)
            If IsNumeric(st(i)) Then result(i) = CType(st(i), Integer)
        Next
        Return result
    End Function

#End Region


#Region "Private vars and init"
    Dim val1 As Single
    Dim val2 As Single
    Dim val2_arr() As Single
    ''' <summary>
    ''' Keeps a non-numeric first value so FirstValue can show it as typed; EvaluateIsNull tests it.
    ''' </summary>
    Private _wrong_format_value As String

#End Region

#Region "New"
    Public Sub New(ByVal value As Integer)
        ' The single value goes to val2 and val2_arr stays Nothing; EvaluateIN then treats the
        ' condition as equality, and EvaluateBetween throws.
        SetSecondValue(value)
    End Sub
    Public Sub New(ByVal value As Integer, ByVal operatorType As EnumOperator)
        SetSecondValue(value)
        ConditionOperator = operatorType
    End Sub

    Public Sub New(ByVal value As Integer, ByVal operatorText As String)
        SetSecondValue(value)
        ConditionOperator = GetOperatorType(operatorText, CStr(value))
    End Sub
    ''' <summary>
    ''' List form for IN and BETWEEN. val2 stays 0, so SecondValue and ToString report "0".
    ''' </summary>
    Public Sub New(ByVal value As String, ByVal delimiter As String)
        SetSecondValue(CSingleArray(value, delimiter))
    End Sub

#End Region

    Public Sub SetSecondValue(ByVal value As Single)
        val2 = value
    End Sub
    Public Sub SetSecondValue(ByVal value() As Single)
        val2_arr = value
    End Sub
    Public Overrides Property SecondValue() As String
        Get
            Return CStr(val2)
        End Get
        Set(ByVal value As String)
            ' A non-numeric value is logged and ignored, which leaves the previous benchmark in
            ' place.
            If IsNumeric(value) Then
                val2 = CType(value, Single)
            Else
                GlobalErr.logger.LogError("Value is not numberic: " & value & ".", "NumericCondition.SecondValue")
            End If
        End Set
    End Property
    Public Overrides Property FirstValue() As String
        Get
            If _wrong_format_value Is Nothing Or _wrong_format_value = "" Then
                Return CStr(val1)
            Else
                Return _wrong_format_value
            End If
        End Get
        Set(ByVal value As String)
            ' Emptiness is recorded first so Result can settle blank values. An empty value then
            ' exits without touching val1, which Result never evaluates in that case.
            IsEmptyValue = value = vbNullString Or value Is Nothing
            If value = vbNullString Then Exit Property
            If IsNumeric(value) Then
                val1 = CType(value, Single)
                _wrong_format_value = Nothing
            Else
                ' A non-numeric value compares as 0 but is kept, so FirstValue returns "abc"
                ' rather than "0".
                val1 = 0
                _wrong_format_value = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only if every delimited part is numeric. A value without the delimiter is a one-part
    ''' list, so "7" also passes, which is why GetValueType limits the list form to IN and BETWEEN.
    ''' </summary>
    Public Shared Function ArrayOfNumbers(ByVal value As String, ByVal delimiter As String) As Boolean
        Dim st() As String = Strings.Split(value, delimiter)
        Dim i As Integer
        For i = 0 To UBound(st)
            If Not IsNumeric(st(i)) Then Return False
        Next
        Return True
    End Function

#Region "evaluation functions"
    Protected Overrides Function EvaluateEquals() As Boolean
        Return val1 = val2
    End Function

    Protected Overrides Function EvaluateGreater() As Boolean
        Return val1 > val2
    End Function
    Protected Overrides Function EvaluateEqualGreater() As Boolean
        Return val1 >= val2
    End Function


    Protected Overrides Function EvaluateLess() As Boolean
        Return val1 < val2
    End Function
    Protected Overrides Function EvaluateEqualLess() As Boolean
        Return val1 <= val2
    End Function

    Protected Overrides Function EvaluateBetween() As Boolean
        ' BETWEEN needs the list form with exactly two bounds, both inclusive: with {1, 5}, both 1
        ' and 5 pass.
        If val2_arr Is Nothing Then _
            Throw New RuleConditionException("Between operator can only accept two values")
        If UBound(val2_arr) = 1 Then
            Return val1 >= val2_arr(0) And val1 <= val2_arr(1)
        Else
            Throw New RuleConditionException("Between operator can only accept two values")
        End If
    End Function

    Protected Overrides Function EvaluateIN() As Boolean
        If val2_arr Is Nothing Then Return val1 = val2
        Dim i As Integer
        For i = 0 To val2_arr.Length - 1
            If val1 = val2_arr(i) Then
                Exit For
            End If
        Next
        ' The index runs past the last slot only when no match broke the loop early. For example,
        ' 3 in {1, 3} stops at index 1 and returns true, while 4 runs to 2 and returns false.
        Return i <= val2_arr.Length - 1
    End Function
    Protected Overrides Function EvaluateLike() As Boolean
        ' LIKE applies only to text, so a numeric condition never matches.
        Return False
    End Function

    Protected Overrides Function EvaluateIsNull() As Boolean
        ' Reports null whenever no rejected text is held; empty values never get here because
        ' Result handles them first.
        If _wrong_format_value Is Nothing OrElse _wrong_format_value = "" Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region
End Class
''' <summary>
''' Compares text with VB string operators. The benchmark is kept whole in val2 and also split on
''' commas into val2_arr for IN and BETWEEN.
''' </summary>
Public Class StringCondition : Inherits Condition

    Dim val1 As String
    Dim val2 As String
    Dim val2_arr() As String

    Public Sub New(ByVal value As String)
        val2 = value

        val2_arr = Strings.Split(value, ",")
        ' Parts are trimmed only when there is more than one, so "a, b" gives {"a", "b"}, while a
        ' lone " a " keeps its spaces.
        If val2_arr.Length > 1 Then
            Dim i As Integer
            For i = 0 To val2_arr.Length - 1
                val2_arr(i) = Trim(val2_arr(i))
            Next
        End If
    End Sub
    Public Sub New(ByVal value() As String)
        ' val2 stays Nothing here, so SecondValue is Nothing and = binds to the IS NULL evaluator.
        val2_arr = value
    End Sub
    Public Shared Function ArrayOfString(ByVal value As String, ByVal delimiter As String) As Boolean
        Dim st() As String = Strings.Split(value, delimiter)
        Return st.Length > 0
    End Function

    Public Overrides Property SecondValue() As String
        Get
            Return val2
        End Get
        Set(ByVal Value As String)
            ' An empty benchmark changes = to IS NULL and != to IS NOT NULL through ConditionType,
            ' which does not rebind Evaluate. The binding changes only when ConditionOperator is
            ' set again.
            If String.IsNullOrEmpty(Value) Then
                Select Case ConditionType
                    Case EnumOperator.IsEqual
                        ConditionType = EnumOperator.IsNull
                    Case EnumOperator.NotEquals
                        ConditionType = EnumOperator.IsNotNull
                End Select
            End If
            val2 = Value
        End Set
    End Property
    Public Overrides Property FirstValue() As String
        Get
            Return val1
        End Get
        Set(ByVal value As String)
            val1 = value
            ' Only Nothing or "" count as empty, since VB treats the two as equal; whitespace is a
            ' real value.
            IsEmptyValue = (value = vbNullString)
        End Set

    End Property


#Region "evaluation functions"
    Protected Overrides Function EvaluateEquals() As Boolean
        Return val1 = val2
    End Function

    Protected Overrides Function EvaluateNotEquals() As Boolean
        Return Not (val1 = val2)
    End Function

    Protected Overrides Function EvaluateGreater() As Boolean
        ' Text is ordered character by character, not by number, so "10" is less than "9".
        Return val1 > val2
    End Function

    Protected Overrides Function EvaluateEqualGreater() As Boolean
        Return val1 >= val2
    End Function


    Protected Overrides Function EvaluateLess() As Boolean
        Return val1 < val2
    End Function

    Protected Overrides Function EvaluateEqualLess() As Boolean
        Return val1 <= val2
    End Function

    Protected Overrides Function EvaluateBetween() As Boolean
        ' Unlike the numeric version, both bounds are exclusive, and a list of other than two
        ' parts simply fails. With "a,m", the values "a" and "m" are false while "c" is true.
        Return UBound(val2_arr) = 1 AndAlso (val1 > val2_arr(0) And val1 < val2_arr(1))
    End Function

    'this is array comparison
    Protected Overrides Function EvaluateIN() As Boolean
        Dim i As Integer
        ' A single benchmark is a one-part list, so IN then behaves as equality. The loop index
        ' tells whether a match was found, as in the numeric version.
        For i = 0 To val2_arr.Length - 1
            If val1 = val2_arr(i) Then
                Exit For
            End If
        Next
        Return i <= val2_arr.Length - 1
    End Function

    Protected Overrides Function EvaluateLike() As Boolean
        ' "%" is treated as match-all for numeric text. Otherwise VB Like applies, where * and ?
        ' are the wildcards, so "%" on its own matches only a literal percent sign.
        If val2 = "%" AndAlso IsNumeric(val1) Then Return True
        Return val1 Like val2
    End Function

    Protected Overrides Function EvaluateIsNull() As Boolean
        Return String.IsNullOrEmpty(val1)
    End Function

    Protected Overrides Function EvaluateRegularExpression() As Boolean
        ' Nothing is swapped for "" because Regex.IsMatch throws on a null input. The pattern is
        ' not anchored, so it can match anywhere in the value.
        If val1 Is Nothing Then
            val1 = ""
        End If
        Return Regex.IsMatch(val1, val2)
    End Function
#End Region

End Class
''' <summary>
''' Compares dates parsed with one of the shared ConditionDateFormat patterns, chosen by
''' _format_index, or with a custom _format. All values are parsed as universal time.
''' </summary>
Public Class DateCondition : Inherits Condition
    Dim val1 As Date
    Dim val2 As Date
    Dim val2_arr() As Date
    Dim _wrong_format_value As String
    Dim _format_index As Integer
    Private _format As String

    Public Sub New(ByVal value As Date, ByVal formatIndex As Integer)
        SetSecondValue(value)
        _format_index = formatIndex
    End Sub
    Public Sub New(ByVal value As String, ByVal formatIndex As Integer)
        ' Every part must parse with the same pattern or the constructor throws. BenchmarkType is
        ' not set, so SecondValue reports "".
        SetSecondValue(CDateArray(value, ConditionDateFormat.DateFormats(formatIndex), ","))
        _format_index = formatIndex
    End Sub

    ''' <summary>
    ''' If this construtor is specified than the exact format can be specified and
    ''' is used when parsing and displaying the values, instead of the format
    ''' provided by _format_index 
    ''' </summary>
    Public Sub New(ByVal value As String, ByVal format As String, ByVal operatorValue As EnumOperator)
        ' A custom format takes precedence over the format index for both parsing and display. A
        ' benchmark that does not fit throws. IN and BETWEEN take a list of dates.
        Select Case operatorValue
            Case EnumOperator.IsIn, EnumOperator.IsBetween
                SetSecondValue(CDateArray(value, format, ","))
            Case Else
                SetSecondValue(Date.ParseExact(value, format, System.Globalization.CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal))
        End Select
        _format = format
        ' The operator is set last because its setter reads SecondValue.
        ConditionOperator = operatorValue
    End Sub

    Protected Sub SetSecondValue(ByVal value As Date)
        val2 = value
        ' Marking the type lets SecondValue print the single date.
        BenchmarkType = EnumBenchmarkType.DateType
    End Sub
    Protected Sub SetSecondValue(ByVal value As Date())
        val2_arr = value
    End Sub
    Public Overrides Property SecondValue() As String
        Get
            ' Only a single date has text; list forms report "".
            Select Case BenchmarkType
                Case EnumBenchmarkType.DateType
                    Return CStr(val2)
                Case EnumBenchmarkType.DateArray
                    Return ""
                Case Else
                    Return ""
            End Select
        End Get
        Set(ByVal Value As String)
            'NOT IMPLEMENTED
        End Set
    End Property

    Public Overrides Property FirstValue() As String
        Get
            'first time date is parsed it is read from the source in SWDateFormat.US
            'but it is dispaled dd/MM/yyyy (EU)
            If String.IsNullOrEmpty(_format) Then
                If _wrong_format_value Is Nothing Or _wrong_format_value = "" Then
                    ' Without a custom format, a valid value is shown as day/month/year and a
                    ' rejected value is shown as typed.
                    Return Format$(val1, "dd/MM/yyyy")

                Else
                    Return _wrong_format_value
                End If
            Else
                Return Format$(val1, _format)
            End If
        End Get
        Set(ByVal value As String)
            IsEmptyValue = String.IsNullOrEmpty(value)

            ' Empty values are only flagged; Result settles them, so the parsed date is left as it
            ' was.
            If IsEmptyValue Then Exit Property
            If String.IsNullOrEmpty(_format) Then
                ' Checking has two stages: the regex rejects the wrong shape, then TryParseExact
                ' rejects impossible parts. Both keep the text and throw ArgumentException, which
                ' callers must catch.
                If Not Regex.IsMatch(value, ConditionDateFormat.RegExpDateFormats(_format_index)) Then
                    _wrong_format_value = value
                    val1 = Nothing
                    Throw New System.ArgumentException("Value has incorrect date format.")
                Else
                    ' Clearing is needed so that earlier rejected text does not make
                    ' EvaluateIsNull false for a good value.
                    _wrong_format_value = Nothing
                End If

                If Not Date.TryParseExact(value, _
                            ConditionDateFormat.DateFormats(_format_index), _
                            CultureInfo.InvariantCulture, _
                            DateTimeStyles.AssumeUniversal, _
                            val1) Then
                    _wrong_format_value = value
                    Throw New System.ArgumentException("Value has incorrect values for parts of the string that represent specific part of the date.")
                End If
            Else
                If Not Date.TryParseExact(value, _
                            _format, _
                            CultureInfo.InvariantCulture, _
                            DateTimeStyles.AssumeUniversal, _
                            val1) Then
                    _wrong_format_value = value
                    Throw New System.ArgumentException("Value has incorrect date format.")
                End If
            End If
        End Set
    End Property

#Region "Shared Functions"
    ''' <summary>
    ''' Throws on the first part that fails to parse, so a list is all-or-nothing.
    ''' </summary>
    Private Shared Function CDateArray(ByVal value As String, ByVal format As String, Optional ByVal delimiter As String = ",") As Date()
        Dim st() As String = Strings.Split(value, delimiter)
        Dim i As Integer
        Dim result(UBound(st)) As Date
        For i = 0 To UBound(result)
            If Not Date.TryParseExact(st(i), format, _
                                      CultureInfo.InvariantCulture, _
                                      DateTimeStyles.AssumeUniversal, _
                                      result(i)) Then
                Throw New System.ArgumentException("Value is not a valid array of dates")
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Each part only needs to match some pattern. A single date also passes as a one-part list,
    ''' which is why GetValueType tests for a single date first.
    ''' </summary>
    Public Shared Function ArrayOfDates(ByVal value As String, ByVal delimiter As String) As Boolean
        Dim st() As String = Strings.Split(value, delimiter)
        Dim i As Integer
        For i = 0 To UBound(st)
            If Condition.IsDateFormat(st(i)) < 0 Then Return False
        Next
        Return True
    End Function
#End Region

#Region "evaluation functions"
    Protected Overrides Function EvaluateEquals() As Boolean
        ' Date.Compare orders by ticks and ignores Kind; every value here is parsed with the same
        ' style, so they line up.
        Return Date.Compare(val1, val2) = 0
    End Function

    Protected Overrides Function EvaluateNotEquals() As Boolean
        Return Date.Compare(val1, val2) <> 0
    End Function

    Protected Overrides Function EvaluateBetween() As Boolean
        ' The bounds are exclusive, and exactly two are needed; any other count returns false.
        If UBound(val2_arr) = 1 AndAlso _
            Date.Compare(val1, val2_arr(0)) > 0 AndAlso _
            Date.Compare(val1, val2_arr(1)) < 0 Then

            Return True
        End If
        Return False
    End Function

    Protected Overrides Function EvaluateGreater() As Boolean
        Return Date.Compare(val1, val2) > 0
    End Function
    Protected Overrides Function EvaluateEqualGreater() As Boolean
        Return Date.Compare(val1, val2) >= 0
    End Function

    Protected Overrides Function EvaluateLess() As Boolean
        Return Date.Compare(val1, val2) < 0
    End Function

    Protected Overrides Function EvaluateEqualLess() As Boolean
        Return Date.Compare(val1, val2) <= 0
    End Function

    Protected Overrides Function EvaluateIN() As Boolean
        ' A list of one date is read as a single date, and IN reduces to equality with it.
        If val2_arr Is Nothing Then Return EvaluateEquals()
        Dim i As Integer
        For i = 0 To val2_arr.Length - 1
            If Date.Compare(val1, val2_arr(i)) = 0 Then Exit For
        Next
        Return i <= val2_arr.Length - 1
    End Function
    Protected Overrides Function EvaluateLike() As Boolean
        Return False
    End Function
    Protected Overrides Function EvaluateIsNull() As Boolean
        ' Null here means no rejected text is held, so valid dates count as null too.
        If Not _wrong_format_value Is Nothing AndAlso _wrong_format_value <> "" Then Return False
        Return True
    End Function
#End Region

End Class
