''' <summary>
''' Event data holding a Boolean result and an error count, both set by the constructor and still
''' writable afterwards through their properties.
''' </summary>
Public Class EvaluatedEventArgs
    Inherits EventArgs

    Private _result As Boolean
    Private _errors As Integer

    Public Sub New(Result As Boolean, Errors As Integer)
        _result = Result
        _errors = Errors
    End Sub

    Public Property Result() As Boolean
        Get
            Return _result
        End Get
        Set(ByVal value As Boolean)
            _result = value
        End Set
    End Property

    Public Property Errors() As Integer
        Get
            Return _errors
        End Get
        Set(ByVal value As Integer)
            _errors = value
        End Set
    End Property
End Class
