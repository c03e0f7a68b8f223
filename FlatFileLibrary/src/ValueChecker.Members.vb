Partial Public Class ValueChecker

    ''' <summary>
    ''' Has the same signature as GeneralChecker.Evaluate, one row number in and one Boolean out, so
    ''' EvaluateRow can hold any such function.
    ''' </summary>
    Public Delegate Function CheckEvaluate(ByVal row As Integer) As Boolean

    Protected EvaluateRow As CheckEvaluate
    Private _my_column As DataColumn
    Private _my_column_str As String
    Private _my_column_index As Integer = -1
    Private _type As ValueCheckerType
    Private _cond As Condition
    Private _val_func As ValueRuleFunction
    Private _link As FileLink

End Class
