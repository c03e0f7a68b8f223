' Example host of the library, as a Windows Forms host calls it: checks the schema definition
' given as the argument, each validation warning shown in a message box, then prints whether
' none came.
Module Program
    Sub Main(ByVal args() As String)
        Dim schema As New FlatFileLibrary.FlatFileSchema()
        Console.WriteLine(schema.DefinitionIsValid(args(0)))
    End Sub
End Module
