' Part of the Eval3 stand-in: the general functions that every expression can call, whatever its
' environment.

''' <summary>
''' Functions available in every expression, for example "[Today.ToString(""dd/MM/yyyy"")]" in a
''' rule value.
''' </summary>
Public Class evalFunctions
    Public Function Now() As Date
        Return DateTime.Now
    End Function

    Public Function Today() As Date
        Return DateTime.Today
    End Function
End Class
