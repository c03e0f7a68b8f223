''' <summary>
''' Replaces each bracketed run in a string, such as [expr] with at least one character and no
''' nested brackets, with the evaluator's result as text. Null or empty input is returned as it is.
''' Each Evaluate call builds a new evaluator, with evalFunctions and the optional environment, in a
''' module-level field that EvaluateExpression reads, so concurrent calls would share it.
''' </summary>
Public Module ReplaceExpression
    Private ev As Eval3.eval3lib.Evaluator
    Public Function Evaluate(ByVal value As String) As String
        Return Evaluate(value, Nothing)
    End Function
    Public Function Evaluate(ByVal value As String, ByVal environment As Object) As String
        If String.IsNullOrEmpty(value) Then Return value
        ev = New Eval3.eval3lib.Evaluator(Eval3.eParserSyntax.dotnet, False)
        ev.AddEnvironmentFunctions(New evalFunctions())
        If environment IsNot Nothing Then
            ev.AddEnvironmentFunctions(environment)
        End If
        Return _
            System.Text.RegularExpressions.Regex.Replace(value, "[\[][^\[\]]{1,}[\]]", AddressOf EvaluateExpression)
    End Function
    Private Function EvaluateExpression(ByVal match As System.Text.RegularExpressions.Match) As String
        Dim str As String = Replace(Replace(match.Value, "]", ""), "[", "")
        Dim op As Eval3.eval3lib.opCode = ev.Parse(str)
        Dim vl As Object = op.value
        Return Eval3.eval3lib.Evaluator.ConvertToString(vl)
    End Function
End Module
