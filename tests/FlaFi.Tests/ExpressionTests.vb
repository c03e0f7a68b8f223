Imports System.IO
Imports Xunit

''' <summary>
''' [expressions] in paths and rule values, evaluated through the Eval3 stand-in.
''' </summary>
Public Class ExpressionTests

    <Fact>
    Public Sub ExpressionsInPathsAreEvaluated()
        Using work As New Workspace()
            work.Write("orders.csv", "Id", "1")
            ' The ErrorLog attribute uses single quotes, so the expression's double quotes need no
            ' escaping. [FileAlias] becomes Orders.
            Dim schema As String = work.Write("schema.xml", Workspace.Header &
                "<Files ErrorLog='logs\errors_[Start.ToString(""yyyyMMdd"")].txt'>" &
                "<File Name=""orders.csv"" Alias=""Orders"" Delimiter="","" HasHeader=""True"" SaveTo=""out\[FileAlias]_valid.csv""><Columns><Column Name=""Id""/></Columns></File></Files>")
            Dim files As New FlatFileLibrary.FlatFileSchema(schema)
            Assert.True(Workspace.Validate(files))
            Assert.True(File.Exists(Path.Combine(work.Folder, "out", "Orders_valid.csv")))
            ' The expected name comes from the schema's Start, so the check holds even if the
            ' clock passes midnight during the run.
            Assert.True(File.Exists(Path.Combine(work.Folder, "logs", "errors_" & files.Start.ToString("yyyyMMdd") & ".txt")))
        End Using
    End Sub

    <Fact>
    Public Sub RuleValuesCompareAgainstTheExpressionsValue()
        Using work As New Workspace()
            work.Write("data.csv", "Qty", "9", "12")
            Assert.True(work.Validate("<File Name=""data.csv"" Alias=""D"" Delimiter="","" HasHeader=""True""><Columns><Column Name=""Qty""><Value Column=""Qty"" Condition=""&lt;"" Value=""[2*5]""/></Column></Columns></File>"))
            work.AssertErrors("3|D.Qty = 12")
        End Using
    End Sub

    <Fact>
    Public Sub AnExpressionThatDoesNotParseFailsTheRun()
        Using work As New Workspace()
            work.Write("data.csv", "Qty", "9")
            ' "[2*]" does not parse. The run returns False and the log names the column it stopped
            ' on.
            Assert.False(work.Validate("<File Name=""data.csv"" Alias=""D"" Delimiter="","" HasHeader=""True""><Columns><Column Name=""Qty""><Value Column=""Qty"" Condition=""&lt;"" Value=""[2*]""/></Column></Columns></File>"))
            Assert.Contains("Data validation stopped on column: D.Qty", work.ExecutionLog())
        End Using
    End Sub
End Class
