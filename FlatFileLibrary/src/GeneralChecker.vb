Imports System.Xml
Imports System.Xml.XPath

Partial Public MustInherit Class GeneralChecker
    Implements IDataRule, ICloneable, IHasXmlNode, IComparable

    ''' <summary>
    ''' Raised through OnEvaluated at most once per Evaluate() call: on completion, on an index
    ''' error, or just before an interruption. It carries the success flag and the count of failed
    ''' rows so far.
    ''' </summary>
    Public Event Evaluated As EventHandler(Of EvaluatedEventArgs)

    ''' <summary>
    ''' Column whose rows are scanned. Document is taken from it, so rules with no column cannot
    ''' build XML.
    ''' </summary>
    Protected _column As DataColumn
    ''' <summary>
    ''' Stop signal stored by RunChecks and polled without blocking after each row in Evaluate.
    ''' </summary>
    Protected _wait As System.Threading.AutoResetEvent
    ''' <summary>
    ''' Resolves a column from another datasource through the parent's link, keyed by the column's
    ''' datasource alias. On success it replaces column ByRef with the same-named column of the
    ''' link's lookup and returns the link. Otherwise it logs, returns False, and leaves column and
    ''' link unchanged.
    ''' </summary>
    Protected Shared Function SetLink(ByVal parent As IDataRule, ByRef column As DataColumn, ByRef link As FileLink) As Boolean
        Dim alias_ As String = column.Datasource.AliasName
        If parent.Column.Datasource.LinkExists(alias_) Then
            link = parent.Column.Datasource.GetLink(alias_)
            column = link.Lookup.Column(column.Name)
        Else
            GlobalErr.logger.LogError("File link does not exist: from " & alias_ & " to " & parent.Column.Datasource.AliasName, "SetLink")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Marks a rule inside a Where. It is copied from the parent in the constructor, and the Parent
    ''' setter can only turn it on, never off.
    ''' </summary>
    Private _in_where As Boolean
    Private _parent As IDataRule
    Private _action As RowAction
    Private _where As AndChecksCollection
    Private _operator As String
    Private _value As String
    Private _current_value As String

    Public Overridable Property InWhere() As Boolean Implements IDataRule.InWhere
        Get
            Return _in_where
        End Get
        Set(ByVal value As Boolean)
            _in_where = value
        End Set
    End Property


    Public Property Parent() As IDataRule Implements IDataRule.Parent
        Get
            Return _parent
        End Get
        Set(ByVal value As IDataRule)
            ' Nothing is ignored, so the previous parent is kept.
            If Not value Is Nothing Then
                _parent = value

                If _parent.InWhere Then _
                    _in_where = True
            End If
        End Set
    End Property

    Public Overloads Shared Function Create(ByVal xmlDefinition As IXPathNavigable, ByVal parent As IDataRule, ByVal column As DataColumn, ByVal inWhere As Boolean) As GeneralChecker
        Dim rule As GeneralChecker
        rule = Create(xmlDefinition, parent, column)
        ' Set after construction, so it overrides whatever InWhere value the new rule took from
        ' its parent.
        rule.InWhere = inWhere

        Return rule
    End Function


    Public Overloads Shared Function Create(ByVal definition As IXPathNavigable, ByVal parent As IDataRule, ByVal column As DataColumn) As GeneralChecker
        Dim xNav As XPathNavigator = definition.CreateNavigator
        Dim check As GeneralChecker, t As DataRuleType, wh As XPathNavigator

        ' Dispatches on the element's local name. Records, Reference and unknown names reach Case
        ' Else and throw NotImplementedException.
        t = GetCheckType(xNav.LocalName)

        Select Case t
            Case DataRuleType.Required
                check = New RequiredChecker(parent, column)
            Case DataRuleType.Empty
                check = New EmptyChecker(CType(parent, GeneralChecker), column)
            Case DataRuleType.Value, DataRuleType.Length
                check = New ValueChecker(definition, parent, column)
            Case DataRuleType.Compare
                check = New CompareChecker(definition, parent, column)
            Case DataRuleType.AndContainer, DataRuleType.OrContainer, DataRuleType.NotContainer
                Dim parentInWhere As Boolean

                ' With no parent, a container starts outside a Where (False).
                If Not parent Is Nothing Then
                    parentInWhere = parent.InWhere
                End If

                check = ChecksCollection.CreateRuleContainer(definition, parent, column, parentInWhere)
            Case DataRuleType.Unique
                check = UniqueChecker.CreateUniqueRule(definition, CType(parent, GeneralChecker), column)
            Case DataRuleType.Query
                ' The definition must itself be an XPathNavigator here, or the cast throws
                ' InvalidCastException.
                check = QueryChecker.CreateQueryCheck(CType(definition, XPathNavigator), parent, column)
            Case Else
                Throw New NotImplementedException
        End Select

        ' A fresh navigator is used for each child lookup, so the navigation done by the
        ' constructors above has no effect. The Where child becomes an And container owned by the
        ' new check with InWhere True.
        wh = definition.CreateNavigator
        If wh.MoveToChild("Where", "") Then _
            check.Where = CType(ChecksCollection.CreateRuleContainer(wh, check, check.Column, True), AndChecksCollection)

        xNav = definition.CreateNavigator
        If xNav.MoveToChild("Action", "") Then _
            check.Action = RowAction.Create(xNav, check)

        Return check
    End Function

    Public Property OperatorString() As String
        Get
            Return _operator
        End Get
        Set(ByVal value As String)
            _operator = value
        End Set
    End Property

    ''' <summary>
    ''' Removes this rule first, then adds the replacement to the same parent collection with this
    ''' rule's InWhere. Both steps need a ChecksCollection parent, otherwise Remove throws before
    ''' anything is added.
    ''' </summary>
    Public Sub Replace(ByVal check As GeneralChecker)
        Remove()
        check.InWhere = Me.InWhere

        If TypeOf _parent Is ChecksCollection Then
            CType(_parent, ChecksCollection).Add(check)
        Else
            Throw New NotImplementedException
        End If
    End Sub

    Public Sub Remove()
        If TypeOf _parent Is ChecksCollection Then
            ' Removal relies on Equals being reference identity, so only this exact instance is
            ' taken out.
            CType(_parent, ChecksCollection).Checks.Remove(Me)
        Else
            Throw New NotImplementedException
        End If
    End Sub

    Friend ReadOnly Property Document() As System.Xml.XmlDocument
        Get
            ' XML building calls Document.CreateElement, so GetNode needs a column to be set.
            If Not Column Is Nothing Then
                Return Column.Document
            Else
                Return Nothing
            End If
        End Get
    End Property

    Protected Sub AppendActionXml(ByVal ruleXml As XmlNode)
        If Not _action Is Nothing Then
            ruleXml.AppendChild(_action.GetNode(Me.Document))
        End If
    End Sub

    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(ByVal value As String)
            _value = value
        End Set
    End Property

    Public Property CurrentValue() As String
        Get
            Return _current_value
        End Get
        Set(ByVal value As String)
            _current_value = value
        End Set
    End Property

    Public ReadOnly Property HasWhere() As Boolean
        Get
            ' True only when a Where exists and holds at least one check; an empty Where counts as
            ' none.
            If _where IsNot Nothing AndAlso Where.Checks IsNot Nothing AndAlso _where.Checks.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only stores the stop signal and prepares the rule; subclasses run Evaluate after calling
    ''' this.
    ''' </summary>
    Public Overridable Function RunChecks(ByVal wait As System.Threading.AutoResetEvent) As Boolean Implements IDataRule.RunChecks
        _wait = wait

        Return Initiate()
    End Function

    ''' <summary>
    ''' Scans every row of the column's datasource. Rows the Where rejects are skipped. Each failing
    ''' row is counted and reported with a 1-based row number and the rule's action. Example: three
    ''' rows where only row index 1 fails give one AddError for row 2 and an errors count of 1.
    ''' </summary>
    Public Overridable Function Evaluate() As Boolean
        Dim errors As Integer

        ' These precondition failures log and return False without raising Evaluated.
        If _column Is Nothing Then
            GlobalErr.logger.LogError("Column is not set for the check", "GeneralChecker.Evaluate")
            Return False
        End If
        If _column.Index < 0 Then
            GlobalErr.logger.LogError("Column index is not set or is out of range", "GeneralChecker.Evaluate")
            Return False
        End If
        If Not Action Is Nothing Then
            Me.Column = Column
        End If

        Dim ac As RowAction
        For Row As Integer = 0 To Column.Datasource.Rows - 1
            ac = Nothing

            If _where Is Nothing OrElse _where.Evaluate(Row) Then
                Try
                    If Not Me.Evaluate(Row) Then
                        errors += 1
                        _column.Datasource.AddError(_column, Row + 1, _action, Me.CurrentValue, Me)
                        ac = _action
                    End If
                Catch ex As IndexOutOfRangeException
                    GlobalErr.logger.LogError("Index out of range in rule evaluation for column", "GeneralChecker.Evaluate", Me.Column.Name & "(" & Row & ")")
                    OnEvaluated(False, errors)
                    Return False
                End Try
            End If

            ' Called for every row, with Nothing when the row passed or was skipped by the Where.
            _column.Datasource.AddAction(ac, Row)

            If Not _wait Is Nothing Then
                ' A timeout of 0 polls the signal without blocking. If it is set, listeners are
                ' told of the failure before InterruptedException leaves the loop, and the errors
                ' and actions already recorded remain.
                If _wait.WaitOne(0, False) Then
                    OnEvaluated(False, errors)
                    Throw New InterruptedException("File validation was stopped", _column.Datasource.AliasName, Me.Column.Name)
                End If
            End If
        Next
        ' True means the scan completed; failed rows are reported through the errors count and
        ' AddError, not through this result.
        OnEvaluated(True, errors)
        Return True
    End Function

    Private Sub OnEvaluated(ByVal result As Boolean, ByVal errors As Integer)
        RaiseEvent Evaluated(Me, New EvaluatedEventArgs(result, errors))
    End Sub

    Public Shared Function GetCheckType(ByVal check As String) As DataRuleType

        ' "Column" is read as Value and "Where" as an And container; any unknown name yields None.
        Select Case check
            Case "Length" : Return DataRuleType.Length
            Case "Value", "Column" : Return DataRuleType.Value
            Case "Compare" : Return DataRuleType.Compare
            Case "Records" : Return DataRuleType.Records
            Case "Reference" : Return DataRuleType.Reference
            Case "Required" : Return DataRuleType.Required
            Case "Empty" : Return DataRuleType.Empty
            Case "Not" : Return DataRuleType.NotContainer
            Case "And" : Return DataRuleType.AndContainer
            Case "Where" : Return DataRuleType.AndContainer
            Case "Or" : Return DataRuleType.OrContainer
            Case "Unique" : Return DataRuleType.Unique
            Case "Query" : Return DataRuleType.Query
        End Select
        Return DataRuleType.None
    End Function

    Public Shared Function GetCheckType(ByVal check As DataRuleType) As String
        ' This is not a full inverse of the string overload: Compare is written as "Attribute",
        ' and Unique has no case and yields "".
        Select Case check
            Case DataRuleType.Length : Return "Length"
            Case DataRuleType.Value : Return "Value"
            Case DataRuleType.Compare : Return "Attribute"
            Case DataRuleType.Records : Return "Records"
            Case DataRuleType.Reference : Return "Reference"
            Case DataRuleType.Required : Return "Required"
            Case DataRuleType.Empty : Return "Empty"
            Case DataRuleType.None : Return "Unidentified"
            Case DataRuleType.AndContainer : Return "And"
            Case DataRuleType.OrContainer : Return "Or"
            Case DataRuleType.NotContainer : Return "Not"
            Case DataRuleType.Query : Return "Query"
        End Select

        Return ""
    End Function

    Protected Sub AppendWhereXml(ByVal ruleXml As XmlNode)
        ' A Where that is Nothing or empty writes no element.
        If Not ChecksCollection.IsNullOrEmpty(Me.Where) Then _
            ruleXml.AppendChild(CType(Me.WhereXml, XmlNode))
    End Sub

    Public ReadOnly Property WhereXml() As IXPathNavigable
        Get
            ' Builds a <Where> element holding each inner check's own node, in collection order.
            If Not ChecksCollection.IsNullOrEmpty(_where) Then
                Dim root As XmlNode, c As GeneralChecker

                root = Document.CreateNode(XmlNodeType.Element, "", "Where", "")

                For Each c In _where
                    root.AppendChild(c.GetNode)
                Next
                Return root
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Overridable ReadOnly Property ErrorMessage() As String Implements IDataRule.ErrorMessage
        Get
            ' Example: a Required rule with a Where reads "Value is required", a new line, "
            ' WHERE", a new line, then a tab and the Where's message. An empty Where message adds
            ' nothing.
            Dim m As String = Me.DataRuleMessage

            If Not _where Is Nothing Then
                Dim w_check As String = Where.DataRuleMessage
                If Not String.IsNullOrEmpty(w_check) Then
                    m &= vbNewLine & " WHERE" & vbNewLine & vbTab & w_check
                End If
            End If

            Return m
        End Get
    End Property

    Public Overridable Property Action() As RowAction Implements IDataRule.Action
        Get
            Return _action
        End Get
        Set(ByVal value As RowAction)
            _action = value
        End Set
    End Property

    Public Property Where() As AndChecksCollection
        Get
            Return _where
        End Get
        Set(ByVal value As AndChecksCollection)
            _where = value
        End Set
    End Property

    ''' <summary>
    ''' Used to get operator and work with it
    ''' </summary>
    Public Property OperatorType() As EnumOperator
        Get
            ' Derived from both the operator text and the value; the setter rewrites only the
            ' operator text and leaves _value as it was.
            Return Condition.GetOperatorType(Me._operator, Me._value)
        End Get
        Set(ByVal value As EnumOperator)
            Me._operator = Condition.GetOperatorType(value)
        End Set
    End Property

    ''' <summary>
    ''' Clones the Where and points the copy at the new owner, so a cloned rule does not share its
    ''' Where with the original.
    ''' </summary>
    Public Function WhereClone(ByVal parent As IDataRule) As AndChecksCollection
        If _where IsNot Nothing Then
            Dim w As AndChecksCollection
            w = CType(_where.Clone, AndChecksCollection)
            w.Parent = parent
            Return w
        Else
            Return Nothing
        End If
    End Function

    Protected Sub New(ByVal column As DataColumn, ByVal parent As IDataRule)
        _column = column

        _parent = parent
        ' A child rule under a rule that is inside a Where is itself inside a Where.
        If Not _parent Is Nothing Then _in_where = parent.InWhere
    End Sub

    Protected Sub New()
    End Sub

    Public Overridable Function InitiateMyColumns() As Boolean
        ' The base rule has no columns of its own to prepare, so only its Where is prepared; with
        ' no Where it succeeds.
        If Not _where Is Nothing Then Return _where.InitiateMyColumns
        Return True
    End Function

    Public Overridable Function SetIndexes() As Boolean
        ' Same delegation as InitiateMyColumns: True when there is no Where.
        If Not _where Is Nothing Then Return _where.SetIndexes
        Return True
    End Function

    Public Property Column() As DataColumn Implements IDataRule.Column
        Get
            Return _column
        End Get
        Set(ByVal value As DataColumn)
            _column = value
        End Set
    End Property

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' Unique rules go after the others; rules of the same side are equal, so sorts stay consistent.
        If (Type = DataRuleType.Unique) = (CType(obj, GeneralChecker).Type = DataRuleType.Unique) Then Return 0
        ' Example: a Unique rule compared with a Required rule gives 1, so in a sort Unique rules
        ' come last.
        If Type = DataRuleType.Unique Then
            Return 1
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' A check equals only itself, so removing it from its group removes no other check.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return obj Is Me
    End Function

    Public Overrides Function GetHashCode() As Int32
        ' Object's reference-based hash, which matches the identity-only Equals.
        Return MyBase.GetHashCode
    End Function
End Class
