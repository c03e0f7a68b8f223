''' <summary>
''' Event data carrying one Boolean result, set by the constructor and writable afterwards through
''' Result.
''' </summary>
Public Class RuleExecutedEventArgs
    Inherits EventArgs

    Private _result As Boolean

    Public Sub New(ByVal result As Boolean)
        _result = result
    End Sub

    Public Property Result As Boolean
        Get
            Return _result
        End Get
        Set(value As Boolean)
            _result = value
        End Set
    End Property
End Class
