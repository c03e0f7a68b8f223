' Merges groups of duplicate rows into one output row. MergeRows keeps one
' DuplicateRecordsCollection per master row, holding the master and its duplicate row numbers.
' AfterProcess then has each group ask every MergeProcessor for a merged value, stored as
' Replacement pairs of destination column and text. On writing, only master rows pass through to
' ReplaceRow's line replacement, so duplicate rows are left out. Processors, and the ColumnOrText
' parts they use, are read from and written back to Concatenate XML elements, and
' MergeRows.Initiate passes Initiate down to each processor's column references.
Imports System.Xml
Imports System.Xml.XPath

''' <summary>
''' Rows of one merge group, keyed by the master row. The base constructor already records the
''' master, so enumeration yields the master first and then each duplicate in the order added.
''' </summary>
Public Class DuplicateRecordsCollection
    Inherits RecordsCollection
    Dim _master_row As Integer
    Dim _action As MergeRows
    ''' <summary>
    ''' Empty until ReplaceValues runs; afterwards it holds one entry per processor, in processor
    ''' order.
    ''' </summary>
    Dim _column_replacements As List(Of Replacement)
    Public Sub New(ByVal row As Integer, ByVal action As MergeRows)
        MyBase.New(row)
        Me._master_row = row
        Me._action = action
        Me._column_replacements = New List(Of Replacement)
    End Sub
    Public Property MasterRow() As Integer
        Get
            Return Me._master_row
        End Get
        Set(ByVal value As Integer)
            Me._master_row = value
        End Set
    End Property


    ''' <summary>
    ''' Builds a new list on each call instead of appending, so a second call replaces earlier
    ''' results. Each processor computes its value over every row of this group, for example master
    ''' 3 with duplicates 7 and 9.
    ''' </summary>
    Public Sub ReplaceValues()
        Me._column_replacements = New List(Of Replacement)
        Dim processor As MergeProcessor
        For Each processor In Me._action.MergeProcessors
            Me._column_replacements.Add(New Replacement(processor.Column, processor.GetValue(Me)))
        Next
    End Sub

    Public ReadOnly Property Replacements() As System.Collections.Generic.ICollection(Of Replacement)
        Get
            Return Me._column_replacements
        End Get
    End Property
End Class

''' <summary>
''' Pairs a destination column with the merged text computed for it.
''' </summary>
Public Class Replacement
    Private _column As DataColumn
    Private _value As String
    Friend ReadOnly Property Column() As DataColumn
        Get
            Return Me._column
        End Get
    End Property
    Friend ReadOnly Property Value() As String
        Get
            Return Me._value
        End Get
    End Property
    Public Sub New(column As DataColumn, value As String)
        Me._column = column
        Me._value = value
    End Sub
End Class

''' <summary>
''' Builds one destination column's merged value from a source column over a group of rows. _aggr
''' selects the aggregation: the object constructor always sets it to Concatenate, and the XML
''' constructor sets it only when the element is named Concatenate.
''' </summary>
Public Class MergeProcessor
    Private _column As ColumnOrName
    Private _start_with As ColumnOrText
    Private _end_with As ColumnOrText
    Private _join_with As String
    Private _source_column As ColumnOrName
    Private _started As Boolean

    ''' <summary>
    ''' Start text for a given row: either the fixed text or the start column's value at that row,
    ''' as ColumnOrText.Value decides.
    ''' </summary>
    Private ReadOnly Property StartWith(ByVal row As Integer) As String
        Get
            Return _start_with.Value(row)
        End Get
    End Property

    Public ReadOnly Property StartWith() As ColumnOrText
        Get
            Return Me._start_with
        End Get
    End Property

    Public ReadOnly Property EndWith() As ColumnOrText
        Get
            Return Me._end_with
        End Get
    End Property

    Public ReadOnly Property SourceColumn() As DataColumn
        Get
            Return Me._source_column.Column
        End Get
    End Property

    Public Property JoinWith() As String
        Get
            Return Me._join_with
        End Get
        Set(ByVal value As String)
            Me._join_with = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a Concatenate processor from objects instead of XML. startWith and endWith may be
    ''' Nothing; they are then left out of both the merged value and the written node.
    ''' </summary>
    Public Sub New(ByVal destination As DataColumn, ByVal source As DataColumn, ByVal startWith As ColumnOrText, ByVal endWith As ColumnOrText, ByVal joinWith As String, ByVal action As RowAction)
        Me._column = New ColumnOrName(destination)
        Me._source_column = New ColumnOrName(source)
        Me._start_with = startWith
        Me._end_with = endWith
        Me._join_with = joinWith
        Me._action = action
        ' The parts given are those of a Concatenate.
        Me._aggr = AddressOf Concatenate
    End Sub

    Public ReadOnly Property Column() As DataColumn
        Get
            Return Me._column.Column
        End Get
    End Property

    Private Delegate Function _aggr_function(ByVal master As DuplicateRecordsCollection) As String
    Private _aggr As _aggr_function
    Private _action As RowAction

    ''' <summary>
    ''' Runs the chosen aggregation over the group. The master row supplies StartWith and EndWith
    ''' whenever those read from a column.
    ''' </summary>
    Public Function GetValue(ByVal master As DuplicateRecordsCollection) As String
        Return Me._aggr.Invoke(master)
    End Function

    ''' <summary>
    ''' Example: StartWith "[", JoinWith ",", source values A, B, C and EndWith "]" give "[A,B,C ]".
    ''' The join goes only between values, never right after StartWith. A space always goes before
    ''' the EndWith value. Without StartWith and EndWith the joined values stand alone.
    ''' </summary>
    Private Function Concatenate(ByVal master As DuplicateRecordsCollection) As String
        Dim _is_started As Boolean
        Dim _merged_value As String = ""
        ' StartWith is read at the master row only; a Nothing or empty value adds nothing.
        If Me._start_with IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.StartWith(master.MasterRow)) Then
            _merged_value = Me.StartWith(master.MasterRow)
        End If
        ' Set just before the loop so that the first row gets no join text in front of it.
        _is_started = True
        Dim row As Integer
        For Each row In master
            If _is_started Then
                _is_started = False
            Else
                _merged_value &= Me._join_with
            End If
            ' Trace for master 3 with duplicate 7, join ";" and source values "x" and "y": the
            ' first pass gives "x", the second adds ";y", so the result is "x;y". A Nothing join
            ' is treated as empty by &, so the values then run together.
            _merged_value &= Me._source_column(row)
        Next
        ' EndWith is read at the master row. When it resolves to Nothing, only the space is added.
        If Me._end_with IsNot Nothing Then _merged_value &= " " & Me._end_with.Value(master.MasterRow)

        Return _merged_value
    End Function

    ''' <summary>
    ''' Reads a processor from one aggregation element, whose Column attribute names the
    ''' destination. Only an element named Concatenate sets the aggregation and reads its children.
    ''' Children with other names are ignored, and a later child of the same name overwrites an
    ''' earlier one.
    ''' </summary>
    Public Sub New(ByVal definition As System.Xml.XPath.IXPathNavigable, ByVal action As RowAction)
        Dim node As XPathNodeIterator
        Me._action = action

        Dim xml_element As System.Xml.XPath.XPathNavigator = definition.CreateNavigator
        node = xml_element.SelectChildren(XPathNodeType.Element)
        Me._column = New ColumnOrName(xml_element.GetAttribute("Column", ""), action.Check)
        Select Case xml_element.Name
            Case "Concatenate"
                Me._aggr = AddressOf Concatenate
                Dim child_item As System.Xml.XPath.XPathNavigator
                For Each child_item In node
                    Select Case child_item.LocalName
                        Case "StartWith"
                            Me._start_with = New ColumnOrText(child_item, action)
                        Case "EndWith"
                            Me._end_with = New ColumnOrText(child_item, action)
                        Case "JoinWith"
                            Me._join_with = child_item.Value
                        Case "SourceColumn"
                            Me._source_column = New ColumnOrName(child_item.GetAttribute("Name", ""), Me._action.Check)
                    End Select
                Next
                ' SourceColumn is the only required child; StartWith, EndWith and JoinWith stay
                ' Nothing when absent.
                If Me._source_column Is Nothing Then
                    Throw New XmlException("SourceColumn element is required in the Merge.Concatenate action.")
                End If
        End Select
    End Sub

    ''' <summary>
    ''' StartWith and EndWith are written only when set. JoinWith is always written, and is empty
    ''' when not set. Texts are written as text and read back as text.
    ''' </summary>
    Public Function GetNode() As System.Xml.XmlNode
        Dim new_element As XmlNode
        Dim temp As XmlNode
        new_element = Me._action.Column.Document.CreateElement("Concatenate")

        ' The destination is the Column attribute and the source a SourceColumn element, as the
        ' reader takes them.
        CustomGeneralFunctions.XmlNodeAppendAttribute(new_element, "Column", Me._column.Name)
        temp = Me._action.Column.Document.CreateElement("SourceColumn")
        CustomGeneralFunctions.XmlNodeAppendAttribute(temp, "Name", Me._source_column.Name)
        new_element.AppendChild(temp)

        If Not Me._start_with Is Nothing Then
            new_element.AppendChild(Me._start_with.GetNode)
        End If
        If Not Me._end_with Is Nothing Then
            new_element.AppendChild(Me._end_with.GetNode)
        End If

        temp = Me._action.Column.Document.CreateElement("JoinWith")
        temp.InnerText = Me._join_with
        new_element.AppendChild(temp)

        Return new_element
    End Function

    ''' <summary>
    ''' Initiates the destination, then the optional start and end parts, then the source. It always
    ''' returns True.
    ''' </summary>
    Public Function Initiate() As Boolean
        Me._column.Initiate()
        If Me._start_with IsNot Nothing Then Me._start_with.Initiate()
        If Me._end_with IsNot Nothing Then Me._end_with.Initiate()
        Me._source_column.Initiate()
        Return True
    End Function
End Class

''' <summary>
''' Holds either fixed text or a column reference for a StartWith or EndWith part, plus the element
''' name used when writing it back. Non-empty text takes precedence over the column.
''' </summary>
Public Class ColumnOrText
    Private _name As String
    Private _column As ColumnOrName
    Private _text As String
    Private _action As MergeRows

    Public Sub New(ByVal definition As System.Xml.XPath.IXPathNavigable, ByVal action As MergeRows)
        Me._action = action
        Dim temp As XPathNavigator = definition.CreateNavigator
        ' The element's own local name is kept, so GetNode writes back under the same name.
        Me._name = temp.LocalName
        ' A Column child selects column mode. Otherwise the element's text becomes the text.
        If temp.MoveToChild("Column", "") Then
            Dim _col_name As String = temp.GetAttribute("Name", "")
            Me._column = New ColumnOrName(_col_name, action.Check)
        Else
            Me._text = temp.Value
        End If
    End Sub

    ''' <summary>
    ''' Shared by the public constructors. The action must be a MergeRows, or the CType throws.
    ''' </summary>
    Private Sub New(ByVal action As RowAction, ByVal nodeName As String)
        Me._action = CType(action, MergeRows)
        Me._name = nodeName
    End Sub

    Public Sub New(ByVal column As DataColumn, ByVal action As RowAction, ByVal nodeName As String)
        Me.New(action, nodeName)
        Me._column = New ColumnOrName(column)
    End Sub

    Public Sub New(ByVal text As String, ByVal action As RowAction, ByVal nodeName As String)
        Me.New(action, nodeName)
        Me._text = text
    End Sub
    ''' <summary>
    ''' Empty text counts as unset. The column, if any, is then written as a Column child. With
    ''' neither, an empty element is written, which reads back as empty text.
    ''' </summary>
    Friend Function GetNode() As XmlNode
        Dim new_element As XmlNode
        Dim temp As XmlNode
        new_element = Me._action.Column.Document.CreateElement(Me._name)
        If String.IsNullOrEmpty(Me._text) Then
            If Me._column IsNot Nothing Then
                temp = Me._action.Column.Document.CreateElement("Column")
                CustomGeneralFunctions.XmlNodeAppendAttribute(temp, "Name", Me._column.Name)
                new_element.AppendChild(temp)
            End If
        Else
            new_element.InnerText = Me._text
        End If
        Return new_element
    End Function
    Friend Sub Initiate()
        If Me._column IsNot Nothing Then
            Me._column.Initiate()
        End If
    End Sub

    Public ReadOnly Property Column() As DataColumn
        Get
            If Me._column Is Nothing Then
                Return Nothing
            Else
                Return Me._column.Column
            End If
        End Get
    End Property
    Public ReadOnly Property Text() As String
        Get
            Return Me._text
        End Get
    End Property

    ''' <summary>
    ''' Example: text "[" gives "[" for every row. With empty text and column C, row 5 gives C's
    ''' value at row 5. With neither set, the result is Nothing.
    ''' </summary>
    Friend Overloads ReadOnly Property Value(ByVal row As Integer) As String
        Get
            If String.IsNullOrEmpty(Me._text) Then
                If Not Me._column Is Nothing Then
                    Return Me._column(row)
                Else
                    Return Nothing
                End If
            Else
                Return Me._text
            End If
        End Get
    End Property
End Class

Public Class MergeRows
    Inherits ReplaceRow
    ''' <summary>
    ''' Groups are kept in a list and searched linearly by master row number; AddDuplicateRow keeps
    ''' each master in at most one group.
    ''' </summary>
    Private _added_to_file As Collection

    Private _master_records As List(Of DuplicateRecordsCollection)

    Private _processors As List(Of MergeProcessor)

    Public Sub New(ByVal check As IDataRule)
        MyBase.New(check)
        Me._processors = New List(Of MergeProcessor)
        Me._master_records = New List(Of DuplicateRecordsCollection)
    End Sub

    ''' <summary>
    ''' Each child element of the action element becomes one processor, read in document order.
    ''' </summary>
    Public Sub New(ByVal definition As System.Xml.XPath.IXPathNavigable, ByVal check As IDataRule)
        MyBase.New(definition, check)
        Me._processors = New List(Of MergeProcessor)
        Me._master_records = New List(Of DuplicateRecordsCollection)

        Dim xml_element As System.Xml.XPath.XPathNavigator = definition.CreateNavigator
        Dim node As XPathNodeIterator = xml_element.SelectChildren(XPathNodeType.Element)
        For Each xml_element In node
            Me._processors.Add(New MergeProcessor(xml_element, Me))
        Next
    End Sub

    Public Sub AddProcessor(ByVal processor As MergeProcessor)
        Me._processors.Add(processor)
    End Sub

    Public Overrides Function Initiate() As Boolean
        Dim processor As MergeProcessor
        For Each processor In Me.MergeProcessors
            If Not processor.Initiate() Then
                Return False
            End If
        Next
        Return True
    End Function

    Friend Overrides Function GetNode(ByVal document As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim output As XmlNode
        output = MyBase.GetNode(document)
        Dim _processor As MergeProcessor

        For Each _processor In Me._processors
            ' Processor elements go under the first child of the node the base returns, which is
            ' where the base class's own attributes are added.
            output.FirstChild.AppendChild(_processor.GetNode)
        Next

        Return output
    End Function

    Public Overrides Function Clone() As Object
        ' The clone gets the same check but no processors and no groups.
        Return New MergeRows(Me.Check)
    End Function

    ''' <summary>
    ''' Adds dupe to the group whose master is master, creating that group if none exists. Example:
    ''' (3,7) then (3,9) leaves one group enumerating 3, 7, 9. Adding the same dupe twice records it
    ''' twice.
    ''' </summary>
    Public Sub AddDuplicateRow(ByVal master As Integer, ByVal dupe As Integer)
        Dim i_master_record As DuplicateRecordsCollection
        For Each i_master_record In Me._master_records
            If i_master_record.MasterRow = master Then
                i_master_record.AddRow(dupe)
                Exit Sub
            End If
        Next
        i_master_record = New DuplicateRecordsCollection(master, Me)
        i_master_record.AddRow(dupe)
        Me._master_records.Add(i_master_record)
    End Sub

    ''' <summary>
    ''' Returns Nothing for a row that is not a master.
    ''' </summary>
    Default Public ReadOnly Property MasterRecord(ByVal row As Integer) As DuplicateRecordsCollection
        Get
            Dim _master_record As DuplicateRecordsCollection
            For Each _master_record In Me._master_records
                If _master_record.MasterRow = row Then
                    Return _master_record
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property MergeProcessors() As System.Collections.Generic.IEnumerable(Of MergeProcessor)
        Get
            Return Me._processors
        End Get
    End Property

    ''' <summary>
    ''' Computes merged values for every group that exists now. A group created after this call has
    ''' empty Replacements until AfterProcess runs again.
    ''' </summary>
    Public Sub AfterProcess()
        Dim _master_record As DuplicateRecordsCollection
        For Each _master_record In Me._master_records
            _master_record.ReplaceValues()
        Next
    End Sub

    ''' <summary>
    ''' Only master rows reach ReplaceRow's Write; duplicate rows and rows in no group are not
    ''' written. Row defaults to 0, so a call without a row writes only if row 0 is a master.
    ''' </summary>
    Friend Overrides Sub Write(ByVal stream As System.IO.StreamWriter, ByVal line As String, Optional ByVal row As Integer = 0)
        If Me.IsMasterRecord(row) Then
            MyBase.Write(stream, line, row)
        End If
    End Sub

    Public Function IsMasterRecord(ByVal row As Integer) As Boolean
        Dim _master_record As DuplicateRecordsCollection
        For Each _master_record In Me._master_records
            If _master_record.MasterRow = row Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Overrides ReadOnly Property TargetText() As String
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides Function Type() As EnumActionType
        Return EnumActionType.Merge
    End Function
End Class

''' <summary>
''' Ordered list of row numbers that starts with the row passed to the constructor. Repeated rows
''' are kept.
''' </summary>
Public Class RecordsCollection
    Implements IEnumerable(Of Integer)
    Private _records As ICollection(Of Integer)
    Public Sub New(ByVal row As Integer)
        Me._records = New List(Of Integer)
        Me._records.Add(row)
    End Sub

    Public Sub AddRow(ByVal row As Integer)
        If Me._records Is Nothing Then
            Me._records = New List(Of Integer)
        End If
        Me._records.Add(row)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return Me._records.Count
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Integer) Implements System.Collections.Generic.IEnumerable(Of Integer).GetEnumerator
        Return Me._records.GetEnumerator
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Me._records.GetEnumerator
    End Function
End Class
