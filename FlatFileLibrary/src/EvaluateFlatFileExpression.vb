''' <summary>
''' Exposes one FlatFile through four calls: its alias, its name, its validation start time and a
''' column looked up by name. Each call reads the wrapped file at the moment it is made.
''' </summary>
Public Class EvaluateFlatFileExpression
    Dim _file As FlatFile

    Sub New(ByVal file As FlatFile)
        _file = file
    End Sub

    Function FileAlias() As String
        Return _file.AliasName
    End Function

    Function FileName() As String
        Return _file.Name
    End Function

    Function Start() As Date
        Return _file.ValidationStart
    End Function

    Function Column(ByVal name As String) As DataColumn
        Return _file(name)
    End Function
End Class
