Imports System.Threading

''' <summary>
''' A check over a column. RunChecks runs it across the table, and Evaluate tests one row.
''' RowAction.Check reads Column from the rule, so Column must be set before the rule is handed
''' to an action.
''' </summary>
Public Interface IDataRule
    ReadOnly Property Type() As DataRuleType
    Function RunChecks(ByVal wait As AutoResetEvent) As Boolean
    Function Evaluate(ByVal row As Integer) As Boolean

    'This property specifies the check's column
    Property Column() As DataColumn

    'It is used to point to the rule's action.
    Property Action() As RowAction
    ReadOnly Property ErrorMessage() As String

    Property InWhere() As Boolean
    Property Parent() As IDataRule

End Interface
