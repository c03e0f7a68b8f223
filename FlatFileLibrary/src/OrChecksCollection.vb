''' <summary>
''' Passes when at least one child passes.
''' </summary>
Public Class OrChecksCollection
    Inherits ChecksCollection

#Region "New"

    Public Sub New(ByVal parent As GeneralChecker)
        ' Starts with an empty list, so Evaluate returns False until a child is added through Add.
        MyBase.New(New List(Of GeneralChecker), parent)
    End Sub 'New

    Public Sub New(ByVal checks As ICollection(Of GeneralChecker), ByVal parent As IDataRule)
        ' CreateRuleContainer uses this form, passing an empty list that it fills afterwards
        ' through Add.
        MyBase.New(checks, parent)

    End Sub 'New

#End Region

#Region "Functions"

    ''' <summary>
    ''' Stops at the first passing child. An empty group returns False.
    ''' </summary>
    Public Overrides Function Evaluate(ByVal row As Integer) As Boolean
        ' CurrentValue is set from the group's column before any child runs, so it holds this
        ' row's value whether or not a child passes.
        If Not Column Is Nothing Then
            Me.CurrentValue = Column(row)
        End If

        ' Children run in the sorted snapshot order. The first one that passes ends the loop, so
        ' later children are not evaluated for this row.
        For Each g As GeneralChecker In Me
            If (g.Evaluate(row)) Then
                Return True
            End If
        Next
        Return False
    End Function

#End Region

#Region "Variables"

#Region "Members"

    Public Overrides ReadOnly Property Type() As DataRuleType
        Get
            Return DataRuleType.OrContainer
        End Get
    End Property


#End Region

#End Region

    Public Overrides ReadOnly Property RuleName() As String
        Get
            Return "Or"
        End Get
    End Property

    Protected Overrides ReadOnly Property OperatorText() As String
        Get
            Return "OR"
        End Get
    End Property

End Class
