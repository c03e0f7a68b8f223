' Compares, row by row, a value from a checked column with a value from a reference column, using
' a Condition built from the Condition attribute. The constructor accepts either a Column
' attribute, where the checked value comes from the rule's own column, or two Column child
' elements naming the checked column and then the reference column. Column objects are created
' lazily by the RefColumn and MyColumn getters and registered for loading in InitiateMyColumns.
' Evaluate, DataRuleMessage and GetNode read the fields directly, so the columns must have been
' created, normally by InitiateMyColumns, before those run. Columns from another data source are
' reached through a FileLink row lookup.
Imports System.Xml
Imports System.Xml.XPath

Public Class CompareChecker
    Inherits GeneralChecker

#Region "Properties"
    ''' <summary>
    ''' MemberwiseClone shares the condition, links and column objects with the original; only the
    ''' Where gets a fresh copy owned by the clone.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Dim c As CompareChecker
        c = MemberwiseClone()
        c.Where = Me.WhereClone(c)
        Return c
    End Function

#End Region

#Region "New"
    ''' <summary>
    ''' For example, Column="B" on a rule for column A compares A with B. With two Column children
    ''' instead, the first child supplies the checked column and the second the reference column.
    ''' </summary>
    Public Sub New(ByVal definition As IXPathNavigable, ByVal parent As IDataRule, ByVal column As DataColumn)
        MyBase.New(column, parent)

        Dim def As XPathNavigator
        def = definition.CreateNavigator

        ' The index is set only when the attribute is present and non-empty; otherwise it stays -1.
        ' The implicit conversion to Integer throws on non-numeric text.
        If def.GetAttribute("Index", "") <> "" Then
            _ref_column_index = def.GetAttribute("Index", "")
        End If
        _ref_column_str = def.GetAttribute("Column", "")
        OperatorString = def.GetAttribute("Condition", "")
        If String.IsNullOrEmpty(OperatorString) Then
            Throw New XmlException("Compare rule is missing Condition attribute")
        End If

        '-----------------------------------------------
        'Reading the ToCompare column
        '-----------------------------------------------
        If String.IsNullOrEmpty(def.GetAttribute("Column", "")) Then 'With two Column children

            ' In the two-child form, the first element sets the checked column and must give a
            ' Name or a non-negative Index.
            If def.MoveToFirstChild Then
                'Getting Column Name and Index
                _my_column_str = def.GetAttribute("Name", "")
                If def.GetAttribute("Index", "") <> "" Then _my_column_index = def.GetAttribute("Index", "")
                If String.IsNullOrEmpty(_my_column_str) AndAlso _my_column_index < 0 Then

                    Throw New XmlException("Either Name or Index Attribute should be provided " &
                             "in Column node of the Compare rule")
                End If
            Else
                Throw New XmlException("Compare rule should have at list one column definition")
            End If
            ' The next element sibling, if any, sets the reference column. Its Name overwrites the
            ' empty Column attribute value, and its Index overwrites any Index read from the
            ' Compare element; without a second element, that Index is the only reference.
            If def.MoveToNext(XPathNodeType.Element) Then
                _ref_column_str = def.GetAttribute("Name", "")
                If def.GetAttribute("Index", "") <> "" Then _ref_column_index = def.GetAttribute("Index", "")
                If _ref_column_str Is Nothing Then
                    Throw New XmlException("Either Name or Index Attribute should be provided in Column node of the Compare rule")
                End If
            End If
        Else
            'If string is empty or nothing then there is no need in assiging anything. All done in _ref_column
            ' With a Column attribute, the checked value comes from the rule's own column.
            If Not String.IsNullOrEmpty(_ref_column_str) Then
                _my_column = column
            End If

        End If
        ' Whichever form named it, the reference column needs a name or an index.
        If String.IsNullOrEmpty(_ref_column_str) And (_ref_column_index = -1) Then
            Throw New XmlException("Either Index or Name attribute should be provided in Column node")
        End If

        '-----------------------------------------------
        'Reading Condition attribute
        '-----------------------------------------------
        Try
        Catch ex As NullReferenceException
            Throw New XmlException("Condition attribute is missing in the compare rule", ex)
        End Try
        ' The Condition is created once here and reused by Evaluate for every row, which
        ' overwrites its two values each time.
        _cond = Condition.Create(OperatorString)
    End Sub

#End Region

#Region "Functions"

    ''' <summary>
    ''' Only the Where needs per-run setup; columns are resolved in InitiateMyColumns.
    ''' </summary>
    Public Overrides Function Initiate() As Boolean
        Return Where Is Nothing OrElse Where.Initiate()

    End Function

#End Region

#Region "Variables"

#Region "Members"

    ''' <summary>
    ''' Built on first read from the rule column's data source using the stored name and index, then
    ''' cached; the setter can replace it.
    ''' </summary>
    Public Property RefColumn() As DataColumn
        Get
            If (_ref_column Is Nothing) Then
                _ref_column = TableColumn.Create(Column.Datasource, _ref_column_str, _ref_column_index)
            End If
            Return _ref_column
        End Get
        Set(ByVal value As DataColumn)
            _ref_column = value
        End Set
    End Property

    ''' <summary>
    ''' In the Column-attribute form the constructor has already set this to the rule's column, so
    ''' no lookup happens.
    ''' </summary>
    Public Property MyColumn() As DataColumn
        Get
            If (_my_column Is Nothing) Then
                _my_column = TableColumn.Create(Column.Datasource, _my_column_str, _my_column_index)
            End If
            Return _my_column
        End Get
        Set(ByVal value As DataColumn)
            _my_column = value
        End Set
    End Property

    ''' <summary>
    ''' Registers the reference column, and the checked column when it differs from the rule's
    ''' column, with their tables for loading. When the table already lists an equal column, the
    ''' field is swapped for that listed instance, so several rules naming the same column share one
    ''' object. When the checked column is the rule's column, the field is set to the base column
    ''' object itself.
    ''' </summary>
    Public Overrides Function InitiateMyColumns() As Boolean

        If MyBase.InitiateMyColumns Then
            Dim T As DataTable = Me.RefColumn.Datasource
            If Not T.ColumnForLoadExists(Me.RefColumn.Name) Then
                T.AddColumnToLoad(RefColumn)
            Else
                'It fixes the object problem with the Column in case of multiple LookUp of the same column
                Dim col As DataColumn
                For Each col In T.ColumnsToLoad
                    If col = _ref_column Then
                        _ref_column = Nothing
                        _ref_column = col
                        Exit For
                    End If
                Next
            End If
            T = MyColumn.Datasource
            If MyColumn <> MyBase.Column Then
                If Not T.ColumnForLoadExists(_my_column.Name) Then
                    T.AddColumnToLoad(_my_column)
                Else
                    Dim col As DataColumn
                    For Each col In T.ColumnsToLoad
                        If col = _my_column Then
                            _my_column = Nothing
                            _my_column = col
                            Exit For
                        End If
                    Next

                End If
            Else
                _my_column = MyBase.Column
            End If
            Return True
        Else
            Return False
        End If


    End Function

#End Region

    ''' <summary>
    ''' Uses the fields rather than the lazy getters. In the Column-attribute form the text is
    ''' "value " followed by the operator text and the reference column's full name; otherwise the
    ''' checked column's full name comes first.
    ''' </summary>
    Public Overrides ReadOnly Property DataRuleMessage() As String
        Get
            If _my_column = MyBase.Column Then
                Return "value " & Me.OperatorString & _ref_column.FullName
            Else
                Return _my_column.FullName & Me.OperatorString & _ref_column.FullName
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property Type() As DataRuleType
        Get
            Return DataRuleType.Compare
        End Get
    End Property

    ''' <summary>
    ''' Writes the same two forms the constructor reads. When the checked column differs from the
    ''' rule's column, it writes two Column children; otherwise it writes a Column attribute,
    ''' qualified with the reference table's alias when that column belongs to another data source.
    ''' </summary>
    Friend Overrides Function GetNode() As XmlNode

        Dim c As XmlElement
        Dim at As XmlAttribute
        c = Document.CreateElement("", "Compare", "")
        at = Document.CreateAttribute("", "Condition", "")
        at.Value = Condition.GetOperatorType(Condition.GetOperatorType(OperatorString, Value))
        c.Attributes.Append(at)
        If _my_column <> Column Then
            Dim n As XmlNode = Document.CreateElement("", "Column", "")
            at = Document.CreateAttribute("", "Name", "")
            at.Value = _my_column.Name
            n.Attributes.Append(at)
            c.AppendChild(n)
            n = Document.CreateElement("", "Column", "")
            at = Document.CreateAttribute("", "Name", "")
            at.Value = _ref_column.Name
            n.Attributes.Append(at)
            c.AppendChild(n)
        Else
            at = Document.CreateAttribute("", "Column", "")
            If _ref_column.Datasource Is Column.Datasource Then
                at.Value = _ref_column.Name
            Else
                at.Value = _ref_column.Table.AliasName & "." & _ref_column.Name
            End If
            c.Attributes.Append(at)
        End If
        Me.AppendWhereXml(c)
        Me.AppendActionXml(c)
        Return c
    End Function

    ''' <summary>
    ''' A column from the rule's own data source is read at the same row; any other is read at the
    ''' row its link maps to. Each link is set up only on the first row that needs it and reused
    ''' afterwards. CurrentValue records the checked value.
    ''' </summary>
    Public Overrides Function Evaluate(ByVal row As Integer) As Boolean
        Dim r As Integer

        If _my_column.Datasource Is MyBase.Column.Datasource Then
            _cond.FirstValue = _my_column(row)
        Else
            If _my_link Is Nothing Then SetLink(Parent, _my_column, _my_link)
            r = _my_link.LookupRow(row)
            ' As for the reference column, no matching row gives Nothing.
            If r >= 0 Then
                _cond.FirstValue = _my_column(r)
            Else
                _cond.FirstValue = Nothing
            End If
        End If

        If _ref_column.Datasource Is MyBase.Column.Datasource Then
            _cond.SecondValue = _ref_column(row)
        Else
            If _ref_link Is Nothing Then SetLink(Parent, _ref_column, _ref_link)
            r = _ref_link.LookupRow(row)
            If r >= 0 Then
                _cond.SecondValue = _ref_column(r)
            Else
                _cond.SecondValue = Nothing
            End If
        End If
        CurrentValue = _cond.FirstValue
        Return _cond.Result()
    End Function

    ''' <summary>
    ''' Follows the same sequence as a container: base preparation, Where setup, then the base
    ''' Evaluate. Interruption and out-of-range errors are logged and rethrown unchanged.
    ''' </summary>
    Public Overrides Function RunChecks(ByVal wait As System.Threading.AutoResetEvent) As Boolean
        Try
            MyBase.RunChecks(wait)
            Initiate()
            Return MyBase.Evaluate()
        Catch ex As InterruptedException
            GlobalErr.logger.LogError(ex.Message, "ValueChecker.RunChecks")
            Throw
        Catch ex As ArgumentOutOfRangeException
            GlobalErr.logger.LogError(ex.Message, "ValueChecker.RunChecks")
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Index fields default to -1, meaning no index was given; the name fields hold the XML text
    ''' until the column objects are created.
    ''' </summary>
    Private _ref_column_str As String
    Private _ref_column_index As Integer = -1
    Private _my_column As DataColumn
    Private _ref_link As FileLink
    Private _my_link As FileLink
    Private _ref_column As DataColumn
    Private _my_column_str As String
    Private _my_column_index As Integer = -1
    Private _cond As Condition

#End Region

    Public Overrides ReadOnly Property RuleName() As String
        Get
            Return "Compare"
        End Get
    End Property

End Class
