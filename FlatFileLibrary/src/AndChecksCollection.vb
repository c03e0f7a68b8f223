''' <summary>
''' Passes only when every child passes.
''' </summary>
Public Class AndChecksCollection
    Inherits ChecksCollection

#Region "Functions"

    ''' <summary>
    ''' Stops at the first failing child. An empty group returns True.
    ''' </summary>
    Public Overrides Function Evaluate(ByVal row As Integer) As Boolean
        ' For a group built from a column, or a nested group that took its parent's column in the
        ' base constructor, the row's value is stored as CurrentValue before any child runs.
        If Not Me.Column Is Nothing Then
            Me.CurrentValue = Me.Column(row)
        End If
        ' For Each uses the sorted snapshot from GetEnumerator, so children run in sort order
        ' rather than insertion order. That order decides which failing child ends the loop.
        For Each g As GeneralChecker In Me
            If Not g.Evaluate(row) Then Return False
        Next
        Return True
    End Function

#End Region

#Region "New"
    Public Sub New(ByVal checks As ICollection(Of GeneralChecker), ByVal parent As IDataRule)
        MyBase.New(checks, parent)
    End Sub 'New

    Public Sub New(ByVal parent As IDataRule)
        MyBase.New(parent)
    End Sub 'New

    Public Sub New(ByVal column As DataColumn)
        ' With Nothing as the parent, the base treats this as a top-level group and sets InWhere
        ' to False. The column is assigned only after that.
        MyBase.New(Nothing)
        Me.Column = column
    End Sub 'New

#End Region

#Region "Variables"

#Region "Members"

    Public Overrides ReadOnly Property Type() As DataRuleType
        Get
            Return DataRuleType.AndContainer
        End Get
    End Property


#End Region

#End Region

    Public Overrides ReadOnly Property RuleName() As String
        Get
            Return "And"
        End Get
    End Property

    Protected Overrides ReadOnly Property OperatorText() As String
        Get
            Return "AND"
        End Get
    End Property
End Class
