Imports System.IO
Imports Xunit

''' <summary>
''' The console program, run as a user runs it.
''' </summary>
Public Class ProgramTests
    ''' <summary>
    ''' Qty must be above 0. A row with Qty 0 is a rule failure, not an execution error.
    ''' </summary>
    Private Const Orders As String = "<File Name=""orders.csv"" Alias=""Orders"" Delimiter="","" HasHeader=""True""><Columns><Column Name=""Qty""><Value Column=""Qty"" Condition=""&gt;"" Value=""0""/></Column></Columns></File>"
    ''' <summary>
    ''' Each pair is a prompt and the key sent for it.
    ''' </summary>
    Private Shared ReadOnly AnyKey As (String, String)() = {("Press any Key to Exit", "x")}

    <Fact>
    Public Sub ValidatesAndWaitsForAKey()
        Using work As New Workspace()
            work.Write("orders.csv", "Id,Qty", "1,5", "2,0")
            work.WriteSchema(Orders)
            Dim output As String = Nothing
            Assert.Equal(0, work.RunInTerminal(output, AnyKey, "schema.xml"))
            Assert.Contains("Starting processing of:schema.xml", output)
            Assert.Contains("orders.csv validated", output)
            Assert.Contains("Validation complete:", output)
            Assert.Equal({"3" & vbTab & "Orders.Qty = 0"}, work.Errors())
        End Using
    End Sub

    <Fact>
    Public Sub SilentPrintsNothingAndWaitsForNoKey()
        Using work As New Workspace()
            work.Write("orders.csv", "Id,Qty", "1,5", "2,0")
            work.WriteSchema(Orders)
            Dim output As String = Nothing
            ' -silent writes nothing to the output and needs no key, but writes the same error
            ' file.
            Assert.Equal(0, work.Run(output, "-silent", "schema.xml"))
            Assert.Equal("", output)
            Assert.Equal({"3" & vbTab & "Orders.Qty = 0"}, work.Errors())
        End Using
    End Sub

    <Fact>
    Public Sub ExecutionErrorsGiveTwoAndTheCauseInTheExecutionLog()
        Using work As New Workspace()
            work.WriteSchema(Orders)
            Dim output As String = Nothing
            ' orders.csv does not exist yet, so the load fails and the exit code is 2.
            Assert.Equal(2, work.RunInTerminal(output, AnyKey, "schema.xml"))
            Assert.Contains("Errors during execution of file orders.csv:", output)
            Assert.Contains("File not found for the load", work.ExecutionLog())
            ' A row with only one field leaves Qty out of range, which is also an execution error.
            work.Write("orders.csv", "Id,Qty", "1")
            Assert.Equal(2, work.Run(output, "-silent", "schema.xml"))
            Assert.Contains("Column index is out of range: Orders.Qty. Row 2 of the file orders.csv has wrong format.", work.ExecutionLog())
            work.Write("orders.csv", "Id,Qty", "1,0")
            ' A file named logs stands where the error log's folder must be created, so creating
            ' the folder fails.
            work.Write("logs", "a file where the log's folder should be")
            work.Write("schema.xml", Workspace.Header & "<Files ErrorLog=""logs\errors.txt"" ExecutionLog=""execution.txt"">" & Orders & "</Files>")
            Assert.Equal(2, work.Run(output, "-silent", "schema.xml"))
            Assert.Contains("Failed to create directory", work.ExecutionLog())
        End Using
    End Sub

    <Fact>
    Public Sub SchemaErrorsGiveThree()
        Using work As New Workspace()
            Dim output As String = Nothing
            ' A missing schema, XML that does not parse and no argument at all each give exit code
            ' 3 after the prompt's key.
            Assert.Equal(3, work.RunInTerminal(output, {("File not found. Please check that file path is correct: missing.xml.", "x")}, "missing.xml"))
            work.Write("broken.xml", "<Files><File")
            Assert.Equal(3, work.RunInTerminal(output, {("Error in xml file:", "x")}, "broken.xml"))
            Assert.Equal(3, work.RunInTerminal(output, {("Please provide path to the Flat File Schema as an argument", "x")}))
        End Using
    End Sub

    <Fact>
    Public Sub SilentAloneTakesTheOnlySchemaOfTheWorkingFolder()
        Using work As New Workspace()
            work.Write("orders.csv", "Id,Qty", "1,0")
            work.WriteSchema(Orders)
            Dim output As String = Nothing
            ' Without a path, -silent takes schema.xml, the only .xml file. Once other.xml is
            ' added there are two, and the exit code is 3.
            Assert.Equal(0, work.Run(output, "-silent"))
            Assert.Equal({"2" & vbTab & "Orders.Qty = 0"}, work.Errors())
            work.Write("other.xml", "<Files/>")
            Assert.Equal(3, work.Run(output, "-silent"))
        End Using
    End Sub

    <Fact>
    Public Sub PressingCStopsTheRunAfterAnyOtherKey()
        Using work As New Workspace()
            Using data As New StreamWriter(Path.Combine(work.Folder, "orders.csv"))
                data.WriteLine("Id,Qty")
                ' Four million rows keep the validation running while the keys arrive.
                For row As Integer = 1 To 4000000
                    data.WriteLine(row & ",1")
                Next
            End Using
            work.WriteSchema(Orders)
            Dim output As String = Nothing
            ' "q" does not cancel, so the prompt comes again. "c" stops the run with exit code 2.
            Assert.Equal(2, work.RunInTerminal(output, {("Press [c] to cancel validation.", "q"), ("Press [c] to cancel validation.", "c"), ("Press any Key to Exit", "x")}, "schema.xml"))
            Assert.Contains("Process was interupted during validation of file: orders.csv.", work.ExecutionLog())
        End Using
    End Sub
End Class
