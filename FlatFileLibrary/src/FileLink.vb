''' <summary>
''' Defines a relationaship (reference) between two files.ct
''' </summary>
''' <remarks></remarks>
Partial Public Class FileLink
    Implements Xml.IHasXmlNode, IDataRule
    ''' <summary>
    ''' A link is also run as a data rule (IDataRule). CompareKeys must be set through CaseSensitive
    ''' or SetCompareKeys before PopulateIndex runs, and every constructor does one of these.
    ''' </summary>
    Private _case_sensitive As Boolean
    Private _pk As DataColumn
    ''' <summary>
    ''' the primary key column in the file referenced through the namespace
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>This can be the same as the foreign key</remarks>
    Public Property PrimaryKey() As DataColumn
        Get
            Return _pk
        End Get
        Set(ByVal Value As DataColumn)
            _pk = Value
        End Set
    End Property

    Private _fk As DataColumn
    Private _execution_lookup As FlatFile
    Private _files As FlatFileSchema

    ''' <summary>
    ''' the physical file whose column is the foreign key
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ForeignKey() As DataColumn
        Get
            Return _fk
        End Get
        Set(ByVal Value As DataColumn)
            _fk = Value
        End Set
    End Property

    ''' <summary>
    ''' Short hand proprety to get the datasource from the Foreign Key. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property File() As DataTable
        Get
            Return _fk.Datasource
        End Get
    End Property

    ''' <summary>
    ''' Short hand proprety to get the the filename the Foreign Key belongs to. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FileName() As String
        Get
            Return _fk.Table.AliasName
        End Get
    End Property

    ''' <summary>
    ''' Short hand proprety to get the name of the file of the lookup that contains the Primary Key
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LookupName() As String
        Get
            ' Without a primary key column there is no lookup table, so this is Nothing.
            If Lookup Is Nothing = False Then
                Return Lookup.AliasName
            End If
            Return Nothing
        End Get
    End Property


    Private _enforce As Boolean
    ''' <summary>
    ''' Gets or sets a value to determine whether the Referential Integrity rule should be enforced when doing mapping and filtering or simply used as a lookup without verification
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Enforce() As Boolean
        Get
            Return _enforce
        End Get
        Set(ByVal Value As Boolean)
            _enforce = Value
        End Set
    End Property

    ''' <summary>
    ''' Indexes the lookup file according to the primary key
    ''' </summary>
    ''' <remarks></remarks>
    Public Function Load(ByVal wait As System.Threading.AutoResetEvent) As Boolean
        ' The execution lookup has to exist before InitiateColumns, because AddColumn adds columns
        ' to ExecutionLookup. The fixed-width branch passes no delimiter, qualifier or schema.
        If TypeOf Lookup Is DelimitedFile Then
            Dim d As DelimitedFile = CType(Lookup, DelimitedFile)
            _execution_lookup = FlatFile.Create(d.Path, d.FileType, d.AliasName, d.Delimiter, d.Qualifier, _files)
            d = Nothing
        Else
            Dim fwf As FlatFile = CType(Lookup, FlatFile)
            _execution_lookup = FlatFile.Create(fwf.Path, fwf.FileType, fwf.AliasName)

            fwf = Nothing
        End If
        ' Each step returns False on failure, and the later steps are skipped. Only PopulateIndex
        ' relies on its own logging.
        If InitiateColumns() = False Then
            GlobalErr.logger.LogError("Could not initiate columns for file validation", "FileLink.Load")
            Return False
        End If
        If File Is Nothing Then
            GlobalErr.logger.LogError("File " + FileName() + " was not defined. Please correct your schema", "FileLink.Load")
            Return False
        End If

        If Lookup.Load(wait) = False Then
            GlobalErr.logger.LogError("Failed to load file: " & Lookup.AliasName, "FileLink.Load")
            Return False

        End If

        If Not PopulateIndex() Then
            Return False
        End If


        Return True

    End Function

    Protected Delegate Function CompareKeysFunc(ByVal primaryKey As String, ByVal foreignKey As String) As Boolean

    Protected Function CompareKeysCase(ByVal primaryKey As String, ByVal foreignKey As String) As Boolean
        Return primaryKey = foreignKey
    End Function

    Protected Function CompareKeyNoCase(ByVal primaryKey As String, ByVal foreignKey As String) As Boolean
        ' Both keys are upper-cased, so "abc" matches "ABC" when CaseSensitive is False.
        Return UCase(primaryKey) = UCase(foreignKey)
    End Function
    Dim CompareKeys As CompareKeysFunc
    Private _action As RowAction

    ' Stores that index that hold as a key each row number of the table being checked, and the Values is a list of
    ' indexes in the lookup whose primary keys are equal to the foreign key.
    Private _index As List(Of List(Of Integer))

    ''' <summary>
    ''' Indexes the lookup file according to the primary key
    ''' </summary>
    ''' <remarks></remarks>
    Public Function PopulateIndex() As Boolean
        Const func As String = "FileLink.PopulateIndex"
        If _index Is Nothing Then
            _index = New List(Of List(Of Integer))
        End If

        Dim currentAction As RowAction = Nothing

        ' An action with no column of its own is tied to the foreign key column.
        If _action IsNot Nothing AndAlso _action.Column Is Nothing Then
            _action.Column = Me.ForeignKey
        End If


        Dim fk, pk As DataColumn

        fk = _fk
        pk = _pk

        If fk Is Nothing Then
            GlobalErr.logger.LogError("Foreign Key column name is wrong", func)
            Return False
        End If

        ' Rows are read by column index, so the index must be assigned (0 or more) before
        ' indexing.
        If fk.Index < 0 Then
            GlobalErr.logger.LogError("Foreign Key column Index has not been assigned: " & _fk.FullName & "", func)
            Return False
        End If

        If pk Is Nothing Then
            GlobalErr.logger.LogError("Primary Key column name is wrong", func)
            Return False
        End If


        ' Example: foreign keys "A", "", "B" against primary keys "B", "A" give _index =
        ' [[0,1],[1],[2,0]]. The row with the empty key gets an entry without a match.
        Dim pKey, fKey As String
        Dim matched As Boolean = False
        Dim row, lookupIndex As Integer
        row = 0
        For row = 0 To fk.Table.Rows - 1 Step 1
            fKey = fk(row)
            matched = False
            Dim values As List(Of Integer) = New List(Of Integer)

            ' The row number is stored as the entry's first item; every row has its entry.
            values.Add(row) 'we add the row, which is the first element of the list
            ' An empty foreign key's entry has no match, so it is reported when Enforce is set.
            If Len(fKey) > 0 Then
                lookupIndex = 0
                For Each pKey In pk
                    ' Empty primary keys never match. Only the first match is kept, so an entry
                    ' holds at most two items.
                    If Len(pKey) > 0 AndAlso CompareKeys(fKey, pKey) Then
                        values.Add(lookupIndex)
                        ' An error is raised only for a row left without a match.
                        matched = True
                        Exit For
                    End If
                    lookupIndex += 1
                Next
            End If
            _index.Add(values)


            ' An error is recorded only when Enforce is set and there is either no Where clause or
            ' it holds for this row. AddError gets the 1-based row number.
            If matched = False AndAlso _enforce Then
                'throw the error if none of the primary keys match
                If _where Is Nothing OrElse _where.Evaluate(row) Then
                    ' The error records the action, which is applied to the row through AddAction.
                    File.AddError(fk, row + 1, _action, fKey, Me)
                    currentAction = _action
                End If

            End If

            ' AddAction is called for every row, with Nothing for rows that passed.
            File.AddAction(currentAction, row)

            currentAction = Nothing
        Next

        Return True
    End Function

    ''' <summary>
    ''' Determines the global metadata row of the file at the lookup of primary keys.
    ''' </summary>
    ''' <param name="row"></param>
    ''' <returns>The row at the lookup file</returns>
    ''' <remarks></remarks>
    Public Function LookupRow(ByVal row As Integer) As Integer
        ' Returns -1 when there is no index, the row is past the last entry, or there was no
        ' match. With the example index, LookupRow(0) = 1 and LookupRow(1) = -1.
        If _index Is Nothing OrElse _index.Count = 0 Then
            Return -1
        End If
        If row >= _index.Count Then
            Return -1
        End If

        If _index.Item(row).Item(0) = row Then
            If _index.Item(row).Count > 1 Then
                Return _index.Item(row).Item(1)
            Else
                Return -1
            End If
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Gets the instance of the Flat File object that represnets the lookup Table in its execution form.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ExecutionLookup() As FlatFile
        Get
            Return _execution_lookup
        End Get
    End Property

    ''' <summary>
    ''' Gets the lookup DataTable 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Lookup() As DataTable
        Get
            ' The lookup table is always taken from the primary key column.
            If Not _pk Is Nothing Then
                Return _pk.Datasource
            End If
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' We have to initiate all the columns so that during the process wrong references can be detected
    ''' when they are being added
    ''' </summary>
    ''' <remarks></remarks>

    Public Function InitiateColumns() As Boolean
        ' Always returns True. The primary key goes first so that later columns can be checked
        ' against it.
        AddColumn(_pk)
        If Not _where Is Nothing Then
            _where.Initiate()
            _where.InitiateMyColumns()
        End If
        Return True
    End Function


    Friend ReadOnly Property Document() As Xml.XmlDocument
        Get
            If Not _files Is Nothing Then
                Return _files.Document
            End If
            Return Nothing
        End Get
    End Property


    Public Sub AddColumn(ByVal column As DataColumn)

        ' The first column creates _extChecks and goes straight to the execution lookup.
        If _extChecks Is Nothing Then
            _extChecks = New AndChecksCollection(column)
            Me.ExecutionLookup.AddColumn(column)
            Return

        End If

        ' A name already in ColumnsToLoad is not added again.
        For Each col As DataColumn In Me.Lookup.ColumnsToLoad
            If col.Name = column.Name Then
                column = col
                Return
            End If
        Next
        Me.ExecutionLookup.Columns.Add(column)


    End Sub
    ''' <summary>
    ''' These overloads default to Enforce False and case-sensitive comparison.
    ''' </summary>
    Public Sub New(ByVal foreignKey As FileColumn, ByVal primaryKey As FileColumn, ByVal files As FlatFileSchema)
        Me.New(CType(foreignKey, DataColumn), CType(primaryKey, DataColumn), files, False)

    End Sub

    Public Sub New(ByVal foreignKey As FileColumn, ByVal primaryKey As FileColumn, ByVal files As FlatFileSchema, ByVal enforce As Boolean)
        Me.New(CType(foreignKey, DataColumn), CType(primaryKey, DataColumn), files, enforce)
    End Sub

    Public Sub New(ByVal foreignKey As DataColumn, ByVal primaryKey As DataColumn, ByVal files As FlatFileSchema, ByVal enforce As Boolean, Optional ByVal caseSensitive As Boolean = True)
        _pk = primaryKey
        _fk = foreignKey
        _enforce = enforce
        _files = files
        Me.CaseSensitive = caseSensitive

    End Sub

    ''' <summary>
    ''' The copy shares the key columns and schema and keeps the enforce and case settings. The
    ''' action and Where clause are not copied.
    ''' </summary>
    Public Function Copy() As FileLink
        Return New FileLink(_fk, _pk, _files, _enforce, _case_sensitive)
    End Function

    Public Sub New(ByVal definition As System.Xml.XPath.IXPathNavigable, ByVal files As FlatFileSchema)
        '<xsd:element name="Link">
        '<xsd:complexType>
        '  <xsd:sequence>
        '    <xsd:element name="Enforce" type="ActionEnforce" minOccurs="0" maxOccurs="1"/>
        '  </xsd:sequence>
        '    <xsd:attributeGroup ref="RelationAttributes"/>
        '</xsd:complexType>
        '      <xsd:key name="testkey">
        '      <xsd:selector xpath=""/>
        '      <xsd:field xpath=""/>
        '    </xsd:key>
        '</xsd:element>
        _files = files
        ' Enforce stays False unless an Enforce child element is present.
        Dim definitionNav As System.Xml.XPath.XPathNavigator = definition.CreateNavigator
        _enforce = False
        Dim linkFile As String = definitionNav.GetAttribute("DataFile", "")
        Dim lookupFile As String = definitionNav.GetAttribute("Lookup", "")
        Dim sPK As String = definitionNav.GetAttribute("PrimaryKey", "")


        Dim sFK As String = definitionNav.GetAttribute("ForeignKey", "")


        ' A NullReferenceException while resolving file or column names is rethrown as a schema
        ' error, with the original as its inner exception.
        Try
            _fk = files(linkFile)(sFK)
            _pk = files(lookupFile)(sPK)
        Catch ex As NullReferenceException
            Throw New Xml.XmlException("Wrong definition of the relational link. Check file and column names.", ex)

        End Try
        If _fk Is Nothing OrElse _pk Is Nothing Then Throw New Xml.XmlException("Wrong definition of the relational link. Check file and column names.")
        ' Only the exact text "False" turns case sensitivity off. A missing attribute or any other
        ' value leaves it on.
        _case_sensitive = Not (definitionNav.GetAttribute("CaseSensitive", "") = "False")
        ' The field is set directly, bypassing the property, so the comparer must be chosen here.
        SetCompareKeys(_case_sensitive)


#Region "Load rule from XML"
        ' Only the first Enforce element is read; the Exit Do stops the scan after it.
        If definitionNav.MoveToFirstChild Then
            Do
                '    <xsd:element name="Enforce" type="ActionEnforce" minOccurs="0" maxOccurs="1"/>
                If definitionNav.Name = "Enforce" Then
                    _enforce = True
                    Dim enforceNav As System.Xml.XPath.XPathNavigator = definitionNav.CreateNavigator
                    If enforceNav.MoveToFirstChild Then

                        Do
                            If enforceNav.Name = "Action" Then
                                '      <xsd:complexType>
                                '  <xsd:sequence>
                                '    <xsd:element name="Action" type="ActionReference"/>
                                '  </xsd:sequence>
                                ' </xsd:complexType>
                                Action = RowAction.Create(enforceNav, Me)
                            ElseIf enforceNav.Name = "Where" Then
                                ' </xsd:sequence>
                                '          <xsd:element name="Where" type="WhereClause" minOccurs="0" maxOccurs="1"/>
                                ' </xsd:sequence>


                                Me._where = ChecksCollection.CreateRuleContainer(enforceNav, Me, Me.Column, True)
                                ' The Where clause is marked so its rules act as a filter for this
                                ' link.
                                Me._where.InWhere = True

                            End If

                        Loop While enforceNav.MoveToNext
                    End If
                    Exit Do

                End If
            Loop While definitionNav.MoveToNext

        End If
#End Region

    End Sub

    ''' <summary>
    ''' Always False; assigned values are ignored.
    ''' </summary>
    Public Property InWhere() As Boolean Implements IDataRule.InWhere
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' A link never has a parent rule; assigned values are ignored.
    ''' </summary>
    Public Property Parent() As IDataRule Implements IDataRule.Parent
        Get
            Return Nothing
        End Get
        Set(ByVal Value As IDataRule)
        End Set
    End Property

    Public Sub SetCompareKeys(ByVal caseSensitive As Boolean)
        If caseSensitive Then
            CompareKeys = AddressOf CompareKeysCase
        Else
            CompareKeys = AddressOf CompareKeyNoCase
        End If
    End Sub

    ''' <summary>
    ''' Creates an XML node from the relationship between two Flat Files, providing references to both the Foreign and Primary Key
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNode() As Xml.XmlNode Implements Xml.IHasXmlNode.GetNode

        Dim linkNode, enforceNode As Xml.XmlNode
        Dim attr, pk, fk, lookupAttr As Xml.XmlAttribute
        linkNode = Document.CreateElement("Link")
        attr = Document.CreateAttribute("DataFile")
        pk = Document.CreateAttribute("PrimaryKey")
        fk = Document.CreateAttribute("ForeignKey")
        lookupAttr = Document.CreateAttribute("Lookup")

        ' CaseSensitive is written only when False, which matches the reader's default of True.
        If _case_sensitive = False Then
            Dim caseAttr As Xml.XmlAttribute
            caseAttr = Document.CreateAttribute("CaseSensitive")
            caseAttr.Value = "False"
            linkNode.Attributes.Append(caseAttr)
        End If


        pk.Value = PrimaryKey.Name
        fk.Value = ForeignKey.Name
        lookupAttr.Value = Me.LookupName
        attr.Value = FileName


        linkNode.Attributes.Append(pk)
        linkNode.Attributes.Append(fk)
        linkNode.Attributes.Append(lookupAttr)
        linkNode.Attributes.Append(attr)

        ' The Enforce element is written even without an action, so reading it back sets Enforce
        ' again. Its Where comes before its Action.
        If Enforce Then
            enforceNode = Document.CreateElement("Enforce")
            If Not ChecksCollection.IsNullOrEmpty(_where) Then
                Dim whereNode As Xml.XmlNode = Document.CreateElement("Where")
                For Each check As GeneralChecker In _where
                    whereNode.AppendChild(check.GetNode)
                Next
                enforceNode.AppendChild(whereNode)
            End If

            If _action IsNot Nothing Then
                enforceNode.AppendChild(_action.GetNode(Document))
            End If

            linkNode.AppendChild(enforceNode)
        End If
        Return linkNode

    End Function


    ''' <summary>
    ''' Flushes the lookup table
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Flush()
        If Not Lookup Is Nothing Then
            Lookup.Flush()
        End If

    End Sub

    Public Property CaseSensitive() As Boolean
        Get
            Return _case_sensitive
        End Get
        Set(ByVal Value As Boolean)
            _case_sensitive = Value
            SetCompareKeys(Value)
        End Set
    End Property

#Region "IDatarule"

    Public Function Evaluate(ByVal row As Integer) As Boolean Implements IDataRule.Evaluate

        ' Every row has its entry at its own position. A row at or past Count throws from the List
        ' indexer. The result is True only for an entry with exactly two items, the row and its
        ' match.
        Dim rows As List(Of Integer) = Me._index.Item(row)
        If Not rows Is Nothing Then
            If rows.Count = 2 Then
                If rows.Item(0) >= 0 Then
                    Return True
                End If
            End If

            Return False
        Else
            Return False
        End If

    End Function

    Public Function RunChecks(wait As System.Threading.AutoResetEvent) As Boolean Implements IDataRule.RunChecks
        ' The index is built only when it is missing or empty, so repeated runs reuse it.
        If (_index Is Nothing OrElse _index.Count = 0) AndAlso Not Me.PopulateIndex() Then
            Return False
        End If

        Dim i As Integer = 0
        Dim errors As Integer = 0
        Dim currentAction As RowAction
        For i = 0 To Me._index.Count - 1
            currentAction = Nothing
            If Evaluate(i) = False Then
                errors += 1

                ' AddError takes the row counted from 1, as every rule gives it.
                Me.Column.Table.AddError(Me.Column, i + 1, Me._action, Me.Column(i), Me)
                currentAction = Me._action


            End If

            Me.Column.Datasource.AddAction(currentAction, i)

        Next

        ' True only when no entry failed.
        Return errors = 0
    End Function

    Public Property Column() As DataColumn Implements IDataRule.Column
        Get
            Return Me.ForeignKey
        End Get
        Set(ByVal Value As DataColumn)
            Me.ForeignKey = Value
        End Set
    End Property

    Public ReadOnly Property ErrorMessage() As String Implements IDataRule.ErrorMessage
        Get
            Return "Reference between " + Me.FileName() + " and " + Me.LookupName() & " is broken"
        End Get
    End Property


    Public Property Action() As RowAction Implements IDataRule.Action
        Get
            Return _action
        End Get
        Set(ByVal Value As RowAction)
            _action = Value
        End Set
    End Property

    Public ReadOnly Property Type() As DataRuleType Implements IDataRule.Type
        Get
            Return DataRuleType.Reference
        End Get
    End Property

#End Region

End Class
