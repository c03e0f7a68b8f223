' Checks each row's value, or its length, against a fixed operand, using a comparison operator
' held in a Condition object. The rule is built either from arguments or from a Value or Length
' XML element. Initiate then rebuilds the condition from the evaluated operand, and Evaluate(row)
' runs a delegate chosen by whether the column it reads lies in the rule's own table or in another
' table reached through a link. For each row, the value first passes through _val_func, which
' keeps the text or turns it into its length, and is set as the condition's FirstValue before
' Result is read. GetNode writes the rule back in the same XML form the reading constructor
' accepts.
Imports System.Xml
Imports System.Xml.XPath

<Xml.Serialization.XmlRoot("Value")> _
Partial Public Class ValueChecker
    Inherits GeneralChecker

    ''' <summary>
    ''' Compares the two tables by reference; reading MyColumn may first create the column.
    ''' </summary>
    Public ReadOnly Property InSameTable() As Boolean
        Get
            Return MyColumn.Datasource Is Column.Datasource
        End Get
    End Property
    ''' <summary>
    ''' Registers the read column in its table's load list so that its data is loaded. If an equal
    ''' column is already listed, the rule switches to that listed instance so both share one loaded
    ''' column. A column with no table fails initiation.
    ''' </summary>
    Public Overrides Function InitiateMyColumns() As Boolean
        If MyBase.InitiateMyColumns() Then
            Dim ds As DataTable = MyColumn.Datasource
            If ds Is Nothing Then
                Return False
            End If
            If Not ds.ColumnForLoadExists(MyColumn.Name) Then
                ds.AddColumnToLoad(MyColumn)
            Else
                For Each load_column As DataColumn In ds.ColumnsToLoad
                    If load_column = MyColumn Then
                        _my_column = Nothing
                        _my_column = load_column
                        Exit For
                    End If
                Next
            End If
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Created lazily, the first time it is read while unset, from the column name taken from XML,
    ''' in the rule's own table and with -1 passed as its index.
    ''' </summary>
    Public Property MyColumn() As DataColumn
        Get
            If _my_column Is Nothing Then
                _my_column = TableColumn.Create(Column.Datasource, _my_column_str, -1)
            End If

            Return _my_column
        End Get
        Set(ByVal value As DataColumn)
            _my_column = value
        End Set
    End Property

    Public Overrides ReadOnly Property Type() As DataRuleType
        Get
            Select Case _type
                Case ValueCheckerType.Value
                    Return DataRuleType.Value
                Case ValueCheckerType.Length
                    Return DataRuleType.Length
            End Select
        End Get
    End Property

    Public ReadOnly Property FunctionType() As ValueCheckerType
        'type of check - on value, or on length value
        Get
            Return _type
        End Get
    End Property

    ''' <summary>
    ''' Len gives the character count as an Integer, which is returned as text: "abc" gives "3", and
    ''' Nothing gives "0".
    ''' </summary>
    Private Shared Function TakeLength(ByVal value As String) As String
        Return Len(value)
    End Function

    Private Shared Function TakeValue(ByVal value As String) As String
        Return value
    End Function

    ''' <summary>
    ''' A regular-expression pattern is used exactly as written; any other operand goes through
    ''' ReplaceExpression.Evaluate first.
    ''' </summary>
    Public ReadOnly Property EvaluatedValue() As String
        Get
            If Condition.GetOperatorType(OperatorString, Value) <> EnumOperator.RegularExpression Then
                Return ReplaceExpression.Evaluate(Value)
            Else
                Return Value
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only a top-level rule passes Column.AllowBlankValues to the condition. When MyColumn has a
    ''' format, comparisons use DateCondition with that format. Regex and Like remain text matches,
    ''' and IS NULL and IS NOT NULL check blanks as on any column.
    ''' </summary>
    Public Overrides Function Initiate() As Boolean
        ' Builds the condition from EvaluatedValue, replacing any condition the constructor made
        ' from the raw Value.
        If String.IsNullOrEmpty(MyColumn.Format) Then
            If Parent.Parent Is Nothing Then
                _cond = Condition.Create(EvaluatedValue, OperatorString, Column.AllowBlankValues)
            Else
                _cond = Condition.Create(EvaluatedValue, OperatorString)
            End If
        Else
            Dim t As EnumOperator = Condition.GetOperatorType(OperatorString, Value)
            If t = EnumOperator.RegularExpression OrElse t = EnumOperator.IsLike OrElse t = EnumOperator.IsNull OrElse t = EnumOperator.IsNotNull Then
                _cond = Condition.Create(EvaluatedValue, OperatorString, Column.AllowBlankValues)
            Else
                _cond = New DateCondition(EvaluatedValue, MyColumn.Format, Condition.GetOperatorType(OperatorString, Value))
                _cond.AllowBlankValues = Column.AllowBlankValues
            End If
        End If
        ' The where clause is initiated only after the condition is in place, and its failure
        ' fails the rule.
        If Not Where Is Nothing AndAlso Not Me.Where.Initiate() Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only interruption and out-of-range errors are logged here, and both are rethrown; any other
    ''' exception passes up unlogged.
    ''' </summary>
    Public Overrides Function RunChecks(ByVal wait As Threading.AutoResetEvent) As Boolean
        MyBase.RunChecks(wait)
        Try
            Return Evaluate()
        Catch ex As InterruptedException
            GlobalErr.logger.LogError(ex.Message, "ValueChecker.RunChecks")
            Throw
        Catch ex As System.ArgumentOutOfRangeException
            GlobalErr.logger.LogError(ex.Message, "ValueChecker.RunChecks")
            Throw
        End Try

    End Function

    Public Overrides Function Evaluate(ByVal row As Integer) As Boolean
        ' A rule read from XML inside a ChecksCollection that is not in a where clause has no
        ' evaluator yet, so it is chosen by the table of the column it reads.
        If EvaluateRow Is Nothing Then
            ' The delegate is chosen once and kept, so later rows skip the table comparison.
            EvaluateRow = If(InSameTable, New CheckEvaluate(AddressOf EvaluateSameFile), New CheckEvaluate(AddressOf EvaluateOtherFile))
        End If
        Return EvaluateRow.Invoke(row)
    End Function

    ''' <summary>
    ''' allowNullValues reaches only this first condition; Initiate later replaces it with one that
    ''' does not take this flag.
    ''' </summary>
    Sub New(ByVal myColumn As DataColumn, ByVal column As DataColumn, ByVal checkFunction As ValueCheckerType, ByVal operatorType As String, ByVal value As String, ByVal allowNullValues As Boolean)
        If Not myColumn Is Nothing Then
            _my_column = myColumn
        Else
            ' Without a column of its own the rule checks its column, as a rule read from XML does.
            _my_column = column
        End If
        If Not column Is Nothing Then
            Me.Column = column
        End If
        Me._type = checkFunction
        Me.OperatorString = operatorType
        Me.Value = value
        _cond = Condition.Create(value, operatorType, allowNullValues)
        ' The evaluator depends on table identity, and a column from another table is read through
        ' a link.
        If _my_column.Datasource Is Me.Column.Datasource Then
            EvaluateRow = New CheckEvaluate(AddressOf EvaluateSameFile)
        Else
            EvaluateRow = New CheckEvaluate(AddressOf EvaluateOtherFile)
        End If
        ' Any other type leaves _val_func unset, and EvaluateSameFile then logs and fails each
        ' row.
        Select Case _type
            Case ValueCheckerType.Value
                _val_func = New ValueRuleFunction(AddressOf TakeValue)
            Case ValueCheckerType.Length
                _val_func = New ValueRuleFunction(AddressOf TakeLength)
        End Select
    End Sub

    ''' <summary>
    ''' ArgumentOutOfRangeException derives from ArgumentException, so it must be caught first to be
    ''' logged and rethrown. Any other ArgumentException makes just this row fail instead of
    ''' stopping the run.
    ''' </summary>
    Protected Function EvaluateSameFile(ByVal row As Integer) As Boolean
        If Not _my_column Is Nothing AndAlso Not _val_func Is Nothing Then
            Try
                CurrentValue = _my_column(row)
                _cond.FirstValue = _val_func(CurrentValue)
                Return _cond.Result
            Catch ex As ArgumentOutOfRangeException
                GlobalErr.logger.LogError("Column or row index is out of range", "ValueChecker.EvaluateSameFile", row)
                Throw
            Catch ex As ArgumentException
                Return False
            Catch ex As IndexOutOfRangeException
                GlobalErr.logger.LogError("Column or row index is out of range", "ValueChecker.EvaluateSameFile", row)
                Throw
            Catch ex As Exception
                Throw
            End Try
        Else
            GlobalErr.logger.LogError("Column was not initiated for the check or evaluation function is not set", "EvaluateSameFile")
            Return False
        End If
    End Function

    ''' <summary>
    ''' The link is set up on first use and then reused. A negative row from LookupRow leaves the
    ''' value Nothing, so a Length rule compares "0" for that row. Any failure is logged with the
    ''' link's file name and rethrown.
    ''' </summary>
    Protected Function EvaluateOtherFile(ByVal row As Integer) As Boolean
        If _link Is Nothing Then
            GeneralChecker.SetLink(Parent, _my_column, _link)
        End If
        If Not _my_column Is Nothing Then
            Try
                Dim link_row As Integer = _link.LookupRow(row)
                Dim link_value As String
                If link_row < 0 Then
                    link_value = Nothing
                Else
                    link_value = _my_column(link_row)
                End If
                CurrentValue = link_value
                _cond.FirstValue = _val_func(link_value)

            Catch ex As Exception
                GlobalErr.logger.LogError(Err.Number, ex.Message, ex.Source, "Link.Name=" + _link.FileName)
                Throw
            End Try
            Return _cond.Result
        Else
            GlobalErr.logger.LogError("Column _column Is Nothing", "ValueChecker.EvaluateOtherFile")
            Return False
        End If

    End Function

    ''' <summary>
    ''' The element name sets the check type and its value function; any element other than Value or
    ''' Length is rejected.
    ''' </summary>
    Public Sub New(ByVal definition As IXPathNavigable, ByVal parent As IDataRule, ByVal column As DataColumn)
        MyBase.New(column, parent)
        Dim self As XPathNavigator = definition.CreateNavigator()
        Select Case self.LocalName
            Case "Value"
                _type = ValueCheckerType.Value
                _val_func = New ValueRuleFunction(AddressOf TakeValue)
            Case "Length"
                _type = ValueCheckerType.Length
                _val_func = New ValueRuleFunction(AddressOf TakeLength)
            Case Else
                Throw New System.Xml.XmlException("Attribue name is wrong")
        End Select

        ' A blank Column attribute makes the rule read its own column, and then an Index attribute
        ' must have moved _my_column_index away from -1.
        If Not String.IsNullOrEmpty(self.GetAttribute("Index", "")) Then
            _my_column_index = CType(self.GetAttribute("Index", ""), Integer)
        End If
        _my_column_str = self.GetAttribute("Column", "")
        If String.IsNullOrEmpty(_my_column_str) Then
            _my_column = Column
            If _my_column_index = -1 Then
                'This should now be in the validate
                Throw New Xml.XmlException("Either Index or Name attribute should be provided in Column node")
            End If
        End If


        Dim alias_name As String
        Try
            alias_name = FlatFile.GetFileAlias(_my_column_str)
            ' Rules directly inside a ChecksCollection and outside a where clause get no evaluator
            ' here; Evaluate(row) picks one on first use. For the others, a table alias in the
            ' Column attribute that differs from the parent table's alias means the column is read
            ' from another file.
            If Not TypeOf (Parent) Is ChecksCollection OrElse Parent.InWhere Then
                If Not String.IsNullOrEmpty(alias_name) AndAlso Not Parent Is Nothing AndAlso Not alias_name = Parent.Column.Datasource.AliasName Then
                    EvaluateRow = New CheckEvaluate(AddressOf EvaluateOtherFile)
                Else
                    EvaluateRow = New CheckEvaluate(AddressOf EvaluateSameFile)
                End If
            End If

            OperatorString = self.GetAttribute("Condition", "")
            If String.IsNullOrEmpty(OperatorString) Then
                Throw New System.Xml.XmlException("Condition attribute is missing in the value comparison rule")
            End If
            Value = self.GetAttribute("Value", "")
        Catch ex As System.NullReferenceException
            Throw New System.Xml.XmlException("Required attribute not found", ex)
        End Try
    End Sub

    ''' <summary>
    ''' A shallow copy would share _cond, whose FirstValue is overwritten on each row, so the copy
    ''' gets its own condition with the same blank setting. The where clause is cloned against the
    ''' copy.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim copy As ValueChecker = CType(MemberwiseClone(), ValueChecker)
        Dim allow As Boolean
        If _cond Is Nothing Then
            allow = False
        Else
            allow = _cond.AllowBlankValues
        End If
        copy._cond = Condition.Create(Value, OperatorString, allow)
        copy.Where = WhereClone(copy)
        Return copy
    End Function

    ''' <summary>
    ''' The column is named only when the rule sits in a where clause: by short name when it is the
    ''' rule's own column, otherwise by full name. For a Value rule on column Code in a where
    ''' clause, with operator = and value X, the message is "Code = X". The null tests are spelled
    ''' out, and an empty value is left off.
    ''' </summary>
    Public Overrides ReadOnly Property DataRuleMessage() As String
        Get
            Dim column_text As String
            If InWhere Then
                If _my_column.Datasource Is Me.Column.Datasource Then
                    If _my_column Is Me.Column Then
                        column_text = _my_column.Name
                    Else
                        column_text = _my_column.FullName
                    End If
                Else
                    column_text = _my_column.FullName
                End If

            Else
                column_text = ""
            End If
            Select Case _type
                Case ValueCheckerType.Value
                    Dim sign As String
                    Select Case OperatorType
                        Case EnumOperator.IsNull
                            sign = "IS NULL"
                        Case EnumOperator.IsNotNull
                            sign = "IS NOT NULL"
                        Case Else
                            sign = OperatorString
                    End Select
                    Dim msg As String = ""
                    If Not String.IsNullOrEmpty(column_text) Then
                        msg = column_text
                    End If
                    msg = msg + " " + sign
                    If Not String.IsNullOrEmpty(Value) Then
                        msg = msg + " " + Value
                    End If
                    Return msg
                Case ValueCheckerType.Length
                    Return "Length(" + column_text + ") " + OperatorString + " " + Value
                Case Else
                    Return "Wrong function type in value checker"
            End Select
        End Get
    End Property
    ''' <summary>
    ''' The Condition attribute is written in normalised form, by mapping the operator to its enum
    ''' type and back to text, and no Value attribute is written for the two null tests.
    ''' </summary>
    Friend Overrides Function GetNode() As System.Xml.XmlNode
        Dim element_name As String
        Select Case _type
            Case ValueCheckerType.Value
                element_name = "Value"
            Case ValueCheckerType.Length
                element_name = "Length"
            Case Else
                Throw New System.NotImplementedException
        End Select

        Dim node As XmlElement = Document.CreateElement("", element_name, "")
        ' Column is written for every rule, since the reader needs it (or Index) on each. MyColumn
        ' makes the column of a rule not yet initiated, such as one in a link's Where.
        If Not String.IsNullOrEmpty(MyColumn.Name) Then
            Dim column_attr As XmlAttribute = Document.CreateAttribute("", "Column", "")
            ' A column in the rule's own table is written by its short name, and one in another
            ' table by its full name, so the reading constructor can tell the table from its
            ' alias.
            If InSameTable Then
                column_attr.Value = _my_column.Name
            Else
                column_attr.Value = _my_column.FullName
            End If
            node.Attributes.Append(column_attr)
        End If
        Dim condition_attr As XmlAttribute = Document.CreateAttribute("", "Condition", "")
        condition_attr.Value = Condition.GetOperatorType(Condition.GetOperatorType(OperatorString, Value))
        node.Attributes.Append(condition_attr)
        Select Case Condition.GetOperatorType(OperatorString, Value)
            Case EnumOperator.IsNull, EnumOperator.IsNotNull
            Case Else
                Dim value_attr As XmlAttribute = Document.CreateAttribute("", "Value", "")
                value_attr.Value = Me.Value
                node.Attributes.Append(value_attr)
        End Select
        AppendWhereXml(node)
        AppendActionXml(node)
        Return node
    End Function

    Public Overrides Function SetIndexes() As Boolean
        Return MyBase.SetIndexes()
    End Function

    Public Overrides ReadOnly Property RuleName() As String
        Get
            Select Case FunctionType
                Case ValueCheckerType.Value
                    Return "Value"
                Case ValueCheckerType.Length
                    Return "Length"
            End Select
        End Get
    End Property
End Class
