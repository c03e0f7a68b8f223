' Checks that a column, or a set of columns, holds no repeated value across the rows of its table.
' Evaluate() first has BuildIndex group row numbers in _hash_index by the text of the hash column.
' Evaluate(row) then compares the row only with the rows sharing its key, and reports it when an
' earlier, undeleted row matches. With a MergeRows action, each duplicate is passed to that action
' together with its master row. MultipleUniqueChecker keys the index on one chosen column but
' confirms a match on every listed column, and CreateUniqueRule picks between the two classes from
' the XML definition.
Imports System.Xml
Imports System.Xml.XPath

Partial Public Class UniqueChecker
    Inherits GeneralChecker

    ''' <summary>
    ''' MemberwiseClone copies references, so the clone shares _hash_index and _merge with this
    ''' rule.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Return MemberwiseClone()
    End Function

    ''' <summary>
    ''' The base constructor takes column before parent, the reverse of this signature.
    ''' </summary>
    Sub New(ByVal parent As IDataRule, ByVal column As DataColumn)
        MyBase.New(column, parent)
    End Sub

    Protected ReadOnly Property Index() As Hashtable
        Get
            Return _hash_index
        End Get
    End Property

    ''' <summary>
    ''' A MergeRows action is also kept in _merge so that AddDuplicate can record each duplicate
    ''' against its master; other actions are only passed to the base and clear _merge.
    ''' </summary>
    Public Overrides Property Action() As RowAction
        Get
            Return MyBase.Action
        End Get
        Set(ByVal value As RowAction)
            MyBase.Action = value
            If TypeOf (value) Is MergeRows Then
                _merge = value
            Else
                _merge = Nothing
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property DataRuleMessage() As String
        Get
            Return Column.Name + " unique constraint"
        End Get
    End Property
    ''' <summary>
    ''' A definition with at least one Column child element, in no namespace, makes a multi-column
    ''' rule; otherwise only the given column is checked.
    ''' </summary>
    Public Shared Function CreateUniqueRule(ByVal definition As IXPathNavigable, ByVal parent As GeneralChecker, ByVal column As DataColumn) As UniqueChecker
        Dim nav As XPathNavigator = definition.CreateNavigator()
        If nav.MoveToChild("Column", "") Then
            Return New MultipleUniqueChecker(definition, parent, column)
        Else
            Return New UniqueChecker(parent, column)
        End If
    End Function

    Public Overrides Function RunChecks(ByVal wait As Threading.AutoResetEvent) As Boolean
        MyBase.RunChecks(wait)
        Return Evaluate()
    End Function
    ''' <summary>
    ''' Only the first action queued for the row decides, and Delete or Move means removed. A
    ''' missing table, action list or entry, or a row past the end of Actions, gives False.
    ''' </summary>
    Protected Function DeletedRow(ByVal row As Integer) As Boolean
        If Not Column Is Nothing AndAlso Not Column.Datasource Is Nothing AndAlso Not Column.Datasource.Actions Is Nothing AndAlso Column.Datasource.Actions.Count > row AndAlso Not Column.Datasource.Actions(row) Is Nothing AndAlso Column.Datasource.Actions(row).Count > 0 Then
            Select Case Column.Datasource.Actions(row)(0).Type
                Case EnumActionType.Delete, EnumActionType.Move
                    Return True
                Case Else
                    Return False
            End Select
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The index is rebuilt before the rows are checked, because Evaluate(row) reads its buckets
    ''' and Index is Nothing until the first build.
    ''' </summary>
    Public Overloads Overrides Function Evaluate() As Boolean
        BuildIndex()
        Return MyBase.Evaluate()
    End Function

    Public Overloads Overrides Function Evaluate(ByVal row As Integer) As Boolean
        If DeletedRow(row) Then
            Return True
        End If
        CurrentValue = Column(row)
        Dim text As String = HashColumn(row)
        ' Blanks use the same marker as BuildIndex, so the lookup finds the bucket of blank rows.
        If String.IsNullOrEmpty(text) Then
            text = "^EMPTY$"
        End If
        Dim rows As RecordsCollection = CType(Index.Item(text), RecordsCollection)
        ' Only earlier rows are searched, so the first occurrence acts as master and passes: for
        ' values A, B, A in rows 0 to 2, row 2 matches row 0 and fails. DuplicateRows confirms
        ' each candidate, because rows sharing a key need not be equal, such as a blank cell and
        ' one literally holding ^EMPTY$.
        If rows.Count > 1 Then
            For Each found As Integer In rows
                If found < row AndAlso DuplicateRows(found, row) Then
                    ' A deleted or moved earlier row cannot be a master, so the search moves on to
                    ' the next candidate.
                    If Not DeletedRow(found) Then
                        AddDuplicate(found, row)
                        Return False
                    End If
                End If
            Next
            Return True
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Uses VB string equality, under which an empty cell and Nothing are equal.
    ''' </summary>
    Protected Overridable Function DuplicateRows(ByVal i As Integer, ByVal j As Integer) As Boolean
        Return Column(i) = Column(j)
    End Function
    ''' <summary>
    ''' Acts only for a MergeRows action. The action is queued on the master row the first time that
    ''' row becomes a master, so a master with several duplicates gets it once while each duplicate
    ''' is still recorded.
    ''' </summary>
    Protected Sub AddDuplicate(ByVal master As Integer, ByVal duplicate As Integer)
        If Not _merge Is Nothing Then
            If Not _merge.IsMasterRecord(master) Then
                Column.Datasource.AddAction(Action, master)
            End If
            _merge.AddDuplicateRow(master, duplicate)
        End If
    End Sub

    Protected Overridable ReadOnly Property HashColumn() As DataColumn
        Get
            Return Column
        End Get
    End Property
    ''' <summary>
    ''' Groups row numbers by cell text in ascending row order, with blanks under ^EMPTY$. Cells X,
    ''' blank, X in rows 0 to 2 give X mapped to rows 0 and 2 and ^EMPTY$ mapped to row 1. The table
    ''' is sized to the row count only on the first build; later builds clear and refill it.
    ''' </summary>
    Protected Sub BuildIndex()
        If Not _hash_index Is Nothing Then
            _hash_index.Clear()
        Else
            _hash_index = New Hashtable(HashColumn.Datasource.Rows)
        End If
        Dim value As String
        Dim rows As RecordsCollection
        For i As Integer = 0 To HashColumn.Datasource.Rows - 1
            value = HashColumn(i)
            If String.IsNullOrEmpty(value) Then
                value = "^EMPTY$"
            End If
            If Not _hash_index.ContainsKey(value) Then
                rows = New RecordsCollection(i)
                _hash_index.Add(value, rows)
            Else
                rows = CType(_hash_index.Item(value), RecordsCollection)
                rows.AddRow(i)
            End If
        Next
    End Sub

    Public Sub AfterProcess()
        If Not _merge Is Nothing Then
            _merge.AfterProcess()
        End If
    End Sub

    Friend Overrides Function GetNode() As System.Xml.XmlNode
        Dim node As XmlElement = Document.CreateElement("Unique", "")
        AppendWhereXml(node)
        AppendActionXml(node)
        Return node
    End Function

    Public Sub New(ByVal parent As GeneralChecker, ByVal column As DataColumn)
        Me.Column = column
        Me.Parent = parent
    End Sub

    Public Overrides ReadOnly Property Type() As DataRuleType
        Get
            Return DataRuleType.Unique
        End Get
    End Property

    ''' <summary>
    ''' The action is initiated before the where clause, and a failure of either stops the rule from
    ''' starting.
    ''' </summary>
    Public Overrides Function Initiate() As Boolean
        If Not Action Is Nothing AndAlso Not Action.Initiate() Then
            Return False
        End If
        Return Where Is Nothing OrElse Where.Initiate()
    End Function
    Public Overridable ReadOnly Property UniqueColumns() As IEnumerable(Of DataColumn)
        Get
            Dim result As New List(Of DataColumn)
            result.Add(Column)
            Return result
        End Get
    End Property

    Public Overrides ReadOnly Property RuleName() As String
        Get
            Return "Unique"
        End Get
    End Property

End Class

Partial Public Class MultipleUniqueChecker
    Inherits UniqueChecker

    ''' <summary>
    ''' Each Column child becomes a ColumnOrName resolved by name through the parent. The child
    ''' marked Index="Hash" keys the index, and the last one wins if several are marked; with none,
    ''' Initiate uses the first listed column.
    ''' </summary>
    Sub New(ByVal definition As IXPathNavigable, ByVal parent As IDataRule, ByVal column As DataColumn)
        MyBase.New(parent, column)
        Dim nav As XPathNavigator = definition.CreateNavigator()
        Dim node As XPathNodeIterator = nav.Select("Column")
        _unique_columns = New List(Of ColumnOrName)()
        Dim column_name As String
        Dim unique_column As ColumnOrName
        For Each column_i As XPathNavigator In node
            column_name = column_i.GetAttribute("Name", "")
            unique_column = New ColumnOrName(column_name, parent)
            _unique_columns.Add(unique_column)
            If column_i.GetAttribute("Index", "") = "Hash" Then
                _hash_column = unique_column
            End If
        Next
    End Sub

    ''' <summary>
    ''' If indexColumn is not in columns, it still keys the index through its own ColumnOrName, but
    ''' it is not compared and GetNode marks no child for it.
    ''' </summary>
    Public Sub New(ByVal parent As IDataRule, ByVal columns As IList(Of DataColumn), ByVal indexColumn As DataColumn)
        MyBase.New(parent, parent.Column)
        _unique_columns = New List(Of ColumnOrName)()
        For Each list_column As DataColumn In columns
            _unique_columns.Add(New ColumnOrName(list_column))
            ' The index column, when listed, is the listed entry, so GetNode marks it.
            If list_column Is indexColumn Then _hash_column = _unique_columns(_unique_columns.Count - 1)
        Next
        If _hash_column Is Nothing Then _hash_column = New ColumnOrName(indexColumn)
    End Sub

    ''' <summary>
    ''' The child that is the same object as _hash_column is marked Index="Hash", which the XML
    ''' constructor reads back as the hash column.
    ''' </summary>
    Friend Overrides Function GetNode() As System.Xml.XmlNode
        Dim node As XmlElement = CType(MyBase.GetNode(), XmlElement)
        For Each unique_column As ColumnOrName In _unique_columns
            Dim child As XmlNode = Document.CreateElement("Column", "")
            CustomGeneralFunctions.XmlNodeAppendAttribute(child, "Name", unique_column.Name)
            If unique_column Is _hash_column Then
                CustomGeneralFunctions.XmlNodeAppendAttribute(child, "Index", "Hash")
            End If
            node.AppendChild(child)
        Next
        Return node
    End Function

    Protected Overrides ReadOnly Property HashColumn() As DataColumn
        Get
            Return _hash_column.Column
        End Get
    End Property

    ''' <summary>
    ''' After the listed columns, the chosen hash column is initiated again through its own
    ''' reference. When none was chosen, the first listed column takes the role without further
    ''' initiation.
    ''' </summary>
    Public Overrides Function Initiate() As Boolean
        If MyBase.Initiate() Then
            For Each unique_column As ColumnOrName In _unique_columns
                unique_column.Initiate()
            Next
        Else
            Return False
        End If
        If _hash_column Is Nothing Then
            _hash_column = _unique_columns(0)
        Else
            _hash_column.Initiate()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Columns A and B give "Unique constraint on A,B".
    ''' </summary>
    Public Overrides ReadOnly Property DataRuleMessage() As String
        Get
            Dim msg As String = "Unique constraint on "
            Dim first As Boolean = True
            For Each unique_column As ColumnOrName In _unique_columns
                If first Then
                    msg += unique_column.Name
                    first = False
                Else
                    msg += "," + unique_column.Name
                End If
            Next
            Return msg
        End Get
    End Property

    Public Overrides Function Evaluate() As Boolean
        Return MyBase.Evaluate()
    End Function

    ''' <summary>
    ''' Every listed column must match, because the index key only narrows the candidates: keyed on
    ''' A, rows (1, x) and (1, y) share a bucket but are not duplicates.
    ''' </summary>
    Protected Overrides Function DuplicateRows(ByVal i As Integer, ByVal j As Integer) As Boolean
        For Each unique_column As ColumnOrName In _unique_columns
            If Not unique_column(j) = unique_column(i) Then
                Return False
            End If
        Next
        Return True
    End Function

    Public Overrides ReadOnly Property Type() As DataRuleType
        Get
            Return DataRuleType.MultipleColumnUnique
        End Get
    End Property

    Public Overrides ReadOnly Property UniqueColumns() As IEnumerable(Of DataColumn)
        Get
            Dim result As New List(Of DataColumn)
            For Each unique_column As ColumnOrName In _unique_columns
                result.Add(unique_column.Column)
            Next
            Return result
        End Get
    End Property
    Public ReadOnly Property IndexedColumn() As DataColumn
        Get
            Return _hash_column.Column
        End Get
    End Property
    Public Overrides ReadOnly Property RuleName() As String
        Get
            Return "Unique Columns"
        End Get
    End Property
End Class
