''' <summary>
''' Reports the start time, end time and duration of the shared logger in GlobalErr. If that logger
''' is Nothing, Start and Finish return the current time and Duration returns a zero TimeSpan;
''' otherwise Duration is EndTime minus StartTime.
''' </summary>
Public Class EvaluateErrorLogsExpression

    Public Shared Function Start() As DateTime
        Dim logger As ErrorLogger = GlobalErr.logger
        If logger Is Nothing Then
            Return Now
        Else
            Return CDate( logger.StartTime )
        End If
    End Function
    Public Shared Function Finish() As DateTime
        Dim logger As ErrorLogger = GlobalErr.logger
        If logger Is Nothing Then
            Return Now
        Else
            Return CDate( logger.EndTime )
        End If

    End Function
    Public Shared Function Duration() As TimeSpan
        Dim logger As ErrorLogger = GlobalErr.logger
        If logger Is Nothing Then
            Return New TimeSpan( 0 )
        Else
            Dim v As Object = logger.EndTime - logger.StartTime
            If v Is Nothing Then
                Return Nothing
            Else
                Return CType(v, TimeSpan)
            End If
        End If

    End Function
End Class
