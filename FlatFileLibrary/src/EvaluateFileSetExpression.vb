''' <summary>
''' Reports the start time and execution time of the FlatFileSchema passed in.
''' </summary>
Public Class EvaluateFileSetExpression
    Private _check As FlatFileSchema
    Sub New(ByVal check As FlatFileSchema)
        _check = check
    End Sub
    Public Function Start() As DateTime
        Return _check.Start
    End Function
    Public Function Duration() As TimeSpan
        Return _check.ExecutionTime
    End Function
End Class
