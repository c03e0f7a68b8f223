''' <summary>
''' Exception type with the three usual constructors, passing message and inner exception on to
''' Exception.
''' </summary>
Public Class RuleConditionException
    Inherits Exception

    Public Sub New()

    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
