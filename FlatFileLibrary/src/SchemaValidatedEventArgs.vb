''' <summary>
''' Event data that carries a Boolean validation result, which handlers can read and also change.
''' </summary>
Public Class SchemaValidatedEventArgs
    Inherits EventArgs
    Private _result As Boolean
    Sub New(ByVal result As Boolean)
        _result = result
    End Sub
    Public Property Result() As Boolean
        Get
            Return _result
        End Get
        Set(ByVal value As Boolean)
            _result = value
        End Set
    End Property
End Class
