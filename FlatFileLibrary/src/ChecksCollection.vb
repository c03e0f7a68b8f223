' Groups child checkers into one rule whose subclasses combine their results. CreateRuleContainer
' picks the subclass from the XML element name, then builds each child element and attaches it
' through Add, which reparents it. Setting InWhere on a container pushes the flag through the
' whole tree. Initiate, InitiateMyColumns, SetIndexes and GetNode walk children with For Each,
' which yields a sorted snapshot, so they follow sort order rather than insertion order, and the
' setup calls stop at the first child that fails. Clone gives the copy its own cloned children.
Imports System.Xml
Imports System.Xml.XPath

Partial Public MustInherit Class ChecksCollection
    Inherits GeneralChecker
    Implements IEnumerable(Of GeneralChecker)

#Region "New"
    ''' <summary>
    ''' Me.New runs first and may create an empty list; the supplied collection then replaces it and
    ''' becomes the live child list.
    ''' </summary>
    Protected Sub New(ByVal checks As ICollection(Of GeneralChecker), ByVal parent As IDataRule)
        Me.New(parent)
        _checks = checks
    End Sub

    Protected Sub New(ByVal parent As IDataRule)
        Me.Parent = parent
        ' With a parent the container takes the parent's column; a root container starts outside
        ' any Where.
        If parent IsNot Nothing Then
            Me.Column = parent.Column
        Else
            MyBase.InWhere = False
            Me.SetInWhereInChildren(False)
        End If
        If Me.Checks Is Nothing Then _checks = New List(Of GeneralChecker)
    End Sub

#End Region

#Region "Functions"

    ''' <summary>
    ''' Stops at the first child that fails to initiate; a Where that fails to initiate fails too.
    ''' </summary>
    Public Overrides Function Initiate() As Boolean
        Dim ch As GeneralChecker
        For Each ch In Me
            If Not ch.Initiate() Then Return False
        Next
        If Me.Where IsNot Nothing Then
            If Not Me.Where.Initiate() Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The base class resolves its own columns first, and children are asked only if that succeeds.
    ''' </summary>
    Public Overrides Function InitiateMyColumns() As Boolean
        If MyBase.InitiateMyColumns Then
            Dim ch As GeneralChecker
            For Each ch In Me
                If Not ch.InitiateMyColumns Then Return False
            Next
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Counts only direct children, so a container holding empty groups is not empty.
    ''' </summary>
    Public Shared Function IsNullOrEmpty(ByVal check As ChecksCollection) As Boolean
        If check Is Nothing OrElse check.Checks.Count = 0 Then Return True
        Return False
    End Function

#End Region

#Region "Variables"

#Region "Members"

    Public ReadOnly Property Checks() As ICollection(Of GeneralChecker)
        Get
            Return _checks
        End Get
    End Property

    Public Overrides Function RunChecks(ByVal wait As System.Threading.AutoResetEvent) As Boolean
        MyBase.RunChecks(wait)
        Me.Initiate()
        Return MyBase.Evaluate()
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return _checks.Count
        End Get
    End Property

    ''' <summary>
    ''' Nothing is ignored; any other checker is appended to the stored list and its Parent is
    ''' replaced by this container.
    ''' </summary>
    Public Overridable Sub Add(ByVal check As GeneralChecker)
        If check Is Nothing Then Exit Sub
        _checks.Add(check)
        check.Parent = Me
    End Sub

    ''' <summary>
    ''' MemberwiseClone copies only the reference to the child list, so the copy gets a new list of
    ''' cloned children whose parent is the copy; without this, both containers would share
    ''' children. The Where is cloned with the copy as owner. A container without a list clones to
    ''' Nothing.
    ''' </summary>
    Public Overrides Function Clone() As Object

        Dim g As GeneralChecker
        Dim gnew As GeneralChecker
        Dim ccCollectionNew As ChecksCollection = Nothing
        Dim checks_new As List(Of GeneralChecker) = New List(Of GeneralChecker)

        If _checks Is Nothing Then Return Nothing
        ccCollectionNew = MemberwiseClone()
        For Each g In _checks
            gnew = g.Clone
            gnew.Parent = ccCollectionNew
            checks_new.Add(gnew)
        Next
        ccCollectionNew._checks = checks_new

        ccCollectionNew.Where = Me.WhereClone(ccCollectionNew)
        ccCollectionNew.Column = Me.Column()
        Return ccCollectionNew
    End Function

    ''' <summary>
    ''' Indexes the stored list in insertion order, which can differ from the sorted order that For
    ''' Each yields.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As GeneralChecker
        Get
            Return _checks(index)
        End Get
        Set(ByVal value As GeneralChecker)
            _checks(index) = value
        End Set
    End Property

    ''' <summary>
    ''' Children are joined on new lines by OperatorText and wrapped in parentheses only when there are
    ''' two or more. For example, children "a" and "b" give "(a " &amp; vbCrLf &amp; OperatorText &amp;
    ''' " b)". A NOT group gets a "NOT " prefix.
    ''' </summary>
    Public Overrides ReadOnly Property DataRuleMessage() As String
        Get
            Dim g As GeneralChecker
            Dim first As Boolean = True
            Dim str As String = ""
            ' A single child's message is returned without parentheses.
            If _checks Is Nothing Then Return Nothing

            For Each g In _checks
                If Not first Then str &= " " & vbCrLf & OperatorText & " "
                str &= g.DataRuleMessage
                first = False
            Next

            If _checks IsNot Nothing AndAlso _checks.Count > 1 Then str = "(" & str & ")"

            If TypeOf Me Is NotChecksCollection Then
                str = "NOT " & str
            End If

            Return str
        End Get
    End Property

    Public Overrides Function SetIndexes() As Boolean
        If MyBase.SetIndexes Then
            Dim ch As GeneralChecker
            For Each ch In Me
                If Not ch.SetIndexes Then Return False
            Next
            Return True
        Else
            Return False
        End If

    End Function

#End Region

#Region "Shared"

    ''' <summary>
    ''' Only And, Not and Or elements are accepted; anything else throws NotImplementedException.
    ''' InWhere is set while the list is still empty, so each child is given the flag directly
    ''' through Create.
    ''' </summary>
    Public Shared Function CreateRuleContainer(ByVal definition As IXPathNavigable, ByVal parent As IDataRule, ByVal column As DataColumn, ByVal inWhere As Boolean) As ChecksCollection
        Dim cont As XPathNavigator = definition.CreateNavigator
        Dim t As DataRuleType = GetCheckType(cont.Name)
        Dim g_list As New List(Of GeneralChecker)
        Dim res As ChecksCollection
        Select Case t
            Case DataRuleType.AndContainer
                res = New AndChecksCollection(g_list, parent)
            Case DataRuleType.NotContainer
                res = New NotChecksCollection(g_list, parent)
            Case DataRuleType.OrContainer
                res = New OrChecksCollection(g_list, parent)
            Case Else
                Throw New NotImplementedException("CreateContainerCheck can only except Container types of checks")

        End Select
        res.InWhere = inWhere

        ' Where and Action elements are skipped; every other element becomes a child with this
        ' container as parent and the caller's column.
        If cont.MoveToFirstChild Then
            Do
                If cont.LocalName = "Where" Then
                ElseIf cont.LocalName = "Action" Then
                Else
                    Dim li As GeneralChecker = Create(cont, res, column, inWhere)
                    res.Add(li)
                End If
            Loop While cont.MoveToNext
        End If

        Return res

    End Function

#End Region

#End Region

    ''' <summary>
    ''' Child containers override this property too, so setting it reaches every level of the tree.
    ''' </summary>
    Public Overrides Property InWhere() As Boolean
        Get
            Return MyBase.InWhere
        End Get
        Set(ByVal value As Boolean)
            MyBase.InWhere = value
            Me.SetInWhereInChildren(value)
        End Set
    End Property

    ''' <summary>
    ''' Guarded because the constructor can call this before any child list exists.
    ''' </summary>
    Private Sub SetInWhereInChildren(ByVal value As Boolean)
        If Me.Checks IsNot Nothing Then
            For Each ch As GeneralChecker In Me.Checks
                ch.InWhere = value
            Next
        End If
    End Sub

#Region "XmlNode"
    ''' <summary>
    ''' Children are written in sort order, followed by the Where XML and then the Action XML.
    ''' </summary>
    Friend Overrides Function GetNode() As XmlNode
        Dim ch As GeneralChecker
        Dim node As XmlNode = Document.CreateElement("", GetCheckType(Me.Type), "")
        For Each ch In Me
            node.AppendChild(ch.GetNode)
        Next
        Me.AppendWhereXml(node)
        Me.AppendActionXml(node)
        Return node
    End Function

#End Region


#Region "Enumerators"
    ''' <summary>
    ''' Index-based enumerator over the list it is given. It starts before the first item, so
    ''' Current is valid only after MoveNext returns True. An empty list sets the last index to -1,
    ''' and MoveNext returns False at once.
    ''' </summary>
    Private Class MyEnumerator
        Implements IEnumerator

        Public Sub New(ByVal checks As List(Of GeneralChecker))
            _checks = checks
            iCount = _checks.Count - 1
        End Sub

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return _checks(iIndex)
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            If iIndex < iCount Then
                iIndex += 1
                Return True
            Else
                Return False
            End If
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            iIndex = -1
        End Sub

        Dim iIndex As Integer = -1
        Dim iCount As Integer
        Dim _checks As List(Of GeneralChecker)

    End Class

    ''' <summary>
    ''' Enumerates a sorted copy, so changing the children during a For Each does not disturb the
    ''' loop. Sort uses the default comparer and so depends on GeneralChecker's own ordering.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Dim temp_list As New List(Of GeneralChecker)
        Dim g As GeneralChecker
        For Each g In _checks
            temp_list.Add(g)
        Next
        temp_list.Sort()
        Return New MyEnumerator(temp_list)
    End Function

    ''' <summary>
    ''' Generic counterpart with the same sorted snapshot.
    ''' </summary>
    Public Function GetEnumerator1() As System.Collections.Generic.IEnumerator(Of GeneralChecker) Implements System.Collections.Generic.IEnumerable(Of GeneralChecker).GetEnumerator
        Dim temp_list As New List(Of GeneralChecker)
        Dim g As GeneralChecker
        For Each g In _checks
            temp_list.Add(g)
        Next
        temp_list.Sort()
        Return temp_list.GetEnumerator
    End Function
#End Region
End Class
