' Provides the abstract base for the actions attached to data rules, with factories that build a
' concrete action either from an action type or from an XML definition whose first child element
' names the action. Setting Check also copies the rule's column into the action, so Column follows
' the rule. Actions are ordered by their EnumActionType value through CompareTo and the < and >
' operators. The = operator treats any two Deletes as equal, and treats Move or Copy actions as
' equal when their target text matches. Unknown names and construction failures are reported
' through the shared error logger.
Imports System.IO
Imports System.Xml.XPath
Public MustInherit Class RowAction
    Implements IComparable, ICloneable

    ''' <summary>
    ''' Assigned by the Check setter from the rule's column, or directly through the Column
    ''' property.
    ''' </summary>
    Private _column As DataColumn
    ''' <summary>
    ''' Declared as Object but only assigned through Check, which accepts an IDataRule.
    ''' </summary>
    Private _check As Object

    Friend MustOverride Function Write(ByVal line As String) As Boolean
    ''' <summary>
    ''' When row is omitted it is 0, because Nothing converted to Integer is zero.
    ''' </summary>
    Friend MustOverride Sub Write(ByVal stream As System.IO.StreamWriter, ByVal line As String, Optional ByVal row As Integer = Nothing)
    Public MustOverride Overloads Function Clone() As Object Implements System.ICloneable.Clone
    Public MustOverride Overloads Function Type() As EnumActionType
    ''' <summary>
    ''' Used by = to compare Move and Copy actions, and by GetHashCode.
    ''' </summary>
    Public MustOverride ReadOnly Property TargetText() As String

    Friend Overridable Property Column() As DataColumn
        Get
            Return _column
        End Get
        Set(ByVal value As DataColumn)
            _column = value
        End Set
    End Property

    ''' <summary>
    ''' Orders actions by EnumActionType value. For example, comparing a Delete (1) with a Copy (4)
    ''' finds a.Type greater and returns -1, so the Delete sorts first; equal types return 0 through
    ''' Nothing. obj must be a RowAction, or CType throws.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim a As RowAction = CType(obj, RowAction)
        If a.Type < Type Then Return 1
        If a.Type = Type Then Return Nothing
        If a.Type > Type Then Return -1
    End Function

    Public Shared Operator <(ByVal action1 As RowAction, ByVal action2 As RowAction) As Boolean
        Return action1.Type < action2.Type
    End Operator

    Public Shared Operator >(ByVal action1 As RowAction, ByVal action2 As RowAction) As Boolean
        ' Greater means neither less nor of the same type.
        If (action1 < action2) OrElse action1.Type = action2.Type Then Return False Else Return True
    End Operator


    ''' <summary>
    ''' The setter reads value.Column, so assigning Nothing throws NullReferenceException. The
    ''' action's Column then holds the rule's column as it was when Check was assigned.
    ''' </summary>
    Public Property Check() As IDataRule
        Get
            Return _check
        End Get
        Set(ByVal value As IDataRule)
            _check = value
            Column = value.Column
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Name
    End Function


    ''' <summary>
    ''' Maps an action name to its type. Any name outside the five listed, including Nothing, is
    ''' logged as WrongActionName and yields Dummy instead of throwing.
    ''' </summary>
    Public Shared Function ActionType(ByVal actionName As String) As EnumActionType
        Select Case actionName
            Case Is = "Copy"
                Return EnumActionType.Copy
            Case Is = "Delete"
                Return EnumActionType.Delete
            Case Is = "Move"
                Return EnumActionType.Move
            Case Is = "Replace"
                Return EnumActionType.Replace
            Case Is = "Merge"
                Return EnumActionType.Merge
            Case Else
                GlobalErr.logger.LogError(FlatFileErrorCodes.WrongActionName, "Action has wrong name: " & actionName, "RowAction.ActionType")
                Return EnumActionType.Dummy
        End Select
    End Function

    ''' <summary>
    ''' Dummy yields Nothing. Delete ignores targetText, while Copy, Move and Replace pass it to
    ''' their constructors.
    ''' </summary>
    Public Shared Function Create(ByVal type As EnumActionType, ByVal check As IDataRule, ByVal targetText As String) As RowAction
        Select Case type
            Case Is = EnumActionType.Dummy
                Return Nothing
            Case Is = EnumActionType.Delete
                Return New DeleteRow(check)
            Case Is = EnumActionType.Copy
                Return New CopyRow(targetText, check)
            Case Is = EnumActionType.Move
                Return New MoveRow(targetText, check)
            Case Is = EnumActionType.Replace
                Return New ReplaceRow(targetText, check)
        End Select
    End Function

    Public Shared Function Create(ByVal definition As IXPathNavigable, ByVal check As IDataRule) As RowAction
        Dim xNav = definition.CreateNavigator
        ' The action is read from the first child element of the definition; when there is no
        ' child, no action is created.
        If xNav.MoveToFirstChild Then
            Dim xChildNav As XPathNavigator = xNav.CreateNavigator
            Try
                ' An unknown element name is logged once inside ActionType and then again by the
                ' Case Else below.
                Select Case RowAction.ActionType(xChildNav.LocalName)
                    Case Is = EnumActionType.Copy
                        Return New CopyRow(xChildNav, check)
                    Case Is = EnumActionType.Delete
                        Return New DeleteRow(check)
                    Case Is = EnumActionType.Move
                        Return New MoveRow(xChildNav, check)
                    Case Is = EnumActionType.Replace
                        Return New ReplaceRow(xChildNav, check)
                    Case Is = EnumActionType.Merge
                        Return New MergeRows(xChildNav, check)
                    Case Else
                        GlobalErr.logger.LogError(FlatFileErrorCodes.WrongActionName, "Action has wrong name: " & xChildNav.LocalName, "RowAction.Create")
                        Return Nothing
                End Select
            Catch ex As Exception
                ' Construction errors are logged as InvalidFormatInAction and then rethrown, so
                ' callers still receive the original exception.
                GlobalErr.logger.LogError(FlatFileErrorCodes.InvalidFormatInAction, ex.Message, "RowAction.Create")
                Throw
            End Try
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The base version does nothing and reports success; subclasses may override it.
    ''' </summary>
    Public Overridable Function Initiate() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Inverse of ActionType: Dummy, or any type without a case here, gives Nothing.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Select Case Type()
                Case EnumActionType.Copy
                    Return "Copy"
                Case EnumActionType.Delete
                    Return "Delete"
                Case EnumActionType.Move
                    Return "Move"
                Case EnumActionType.Replace
                    Return "Replace"
                Case EnumActionType.Merge
                    Return "Merge"
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Produces for example &lt;Action&gt;&lt;Move/&gt;&lt;/Action&gt;, which is the shape the XML
    ''' Create reads back, since its first child's name selects the type. Subclasses may override
    ''' this to add their own details.
    ''' </summary>
    Friend Overridable Function GetNode(ByVal document As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim action_node As System.Xml.XmlNode = document.CreateElement("Action")
        Dim action_type_node As System.Xml.XmlNode = document.CreateElement(Me.Name)
        action_node.AppendChild(action_type_node)
        Return action_node
    End Function

#Region "overloaded equality and greater/less methods"
    ''' <summary>
    ''' Delegates to =, so obj must be a RowAction or Nothing; any other type makes CType throw.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return Me = CType(obj, RowAction)
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Actions that = finds equal have equal targets, Delete's being Nothing.
        Return (TargetText & "").GetHashCode()
    End Function

    ''' <summary>
    ''' Two Nothings are equal, and Nothing is never equal to an action. A Delete equals only
    ''' another Delete. Move and Copy are compared by TargetText alone, so a Move and a Copy to the
    ''' same target are equal.
    ''' </summary>
    Public Shared Operator =(ByVal action1 As RowAction, ByVal action2 As RowAction) As Boolean
        If action1 Is Nothing And action2 Is Nothing Then Return True
        If action2 Is Nothing And Not action1 Is Nothing Then Return False
        If action1 Is Nothing And Not action2 Is Nothing Then Return False
        If action1.Type = EnumActionType.Delete Then
            If action2.Type = EnumActionType.Delete Then Return True Else Return False
        ElseIf (action1.Type = EnumActionType.Move OrElse action1.Type = EnumActionType.Copy) AndAlso (action2.Type = EnumActionType.Move OrElse action2.Type = EnumActionType.Copy) Then
            Return action1.TargetText = action2.TargetText
        End If
    End Operator

    Public Shared Operator <>(ByVal action1 As RowAction, ByVal action2 As RowAction) As Boolean
        Return Not (action1 = action2)
    End Operator
#End Region

End Class
