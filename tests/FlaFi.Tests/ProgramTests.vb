Imports Xunit

''' <summary>
''' The console program, run as a user runs it.
''' </summary>
Public Class ProgramTests
    Private Const Orders As String = "<File Name=""orders.csv"" Alias=""Orders"" Delimiter="","" HasHeader=""True""><Columns><Column Name=""Qty""><Value Column=""Qty"" Condition=""&gt;"" Value=""0""/></Column></Columns></File>"

    <Fact>
    Public Sub ValidatesAndWaitsForAKey()
        Using work As New Workspace()
            work.Write("orders.csv", "Id,Qty", "1,5", "2,0")
            work.WriteSchema(Orders)
            Dim output As String = Nothing
            Assert.Equal(0, work.RunInTerminal(output, {("Press any Key to Exit", "x")}, "schema.xml"))
            Assert.Contains("Starting processing of:schema.xml", output)
            Assert.Contains("orders.csv validated", output)
            Assert.Contains("Validation complete:", output)
            Assert.Equal({"3" & vbTab & "Orders.Qty = 0"}, work.Errors())
        End Using
    End Sub
End Class
