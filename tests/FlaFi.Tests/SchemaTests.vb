Imports System.IO
Imports System.Threading
Imports FlatFileLibrary
Imports Xunit

''' <summary>
''' Writing a schema back to XML, building a file definition from a sample file, and checking a
''' definition as a Windows Forms host does.
''' </summary>
Public Class SchemaTests

    <Fact>
    Public Sub SavedSchemaLoadsBackTheSameDefinition()
        Using work As New Workspace()
            ' The data include a duplicate Id, a code absent from products.csv and a blank Qty, so
            ' the rules below have rows to fail.
            work.Write("orders.csv", "Id,Code,Qty,Lo", "1,A1,2,1", "2,ZZ,1,5", "2,C3,,1")
            work.Write("products.csv", "Code,MaxQty", "A1,3", "C3,0")
            work.Write("fixed.txt", "001ab", "   cd")
            work.Write("plain.txt", "A|10", "B|30")
            QueryTests.CreateDatabase(Path.Combine(work.Folder, "ref.db"))
            ' The template's ValueField takes its value from the Kind attribute, which the Query
            ' below supplies through its ProductCheck child (Kind="tool").
            work.Write("templates.xml", "<Templates><Template Name=""ProductCheck""><Source><From>Products</From><WhereFields>",
                       "<MapField Name=""Code"" Type=""VarChar""/><ValueField Name=""Kind"" Type=""VarChar"" Attribute=""Kind""/>",
                       "</WhereFields></Source><Messages><Exists>Product must exist</Exists></Messages></Template></Templates>")
            ' The schema uses nearly every rule and action form: Unique, Compare with Where and
            ' Delete, template and inline Query, Or/Not, a compare against the lookup file's
            ' Products.MaxQty, a fixed file, Merge/Concatenate and a Link with Enforce. A round
            ' trip that dropped any of them would change the log or the output.
            Dim original As String = work.WriteSchema(
                "<Connection Name=""ref"" ConnectionString=""Data Source=" & Path.Combine(work.Folder, "ref.db") & """/>" &
                "<Template Name=""tpl"" Path=""templates.xml""/>" &
                "<File Name=""orders.csv"" Alias=""Orders"" Delimiter="","" HasHeader=""True"" SaveTo=""out\orders.csv""><Columns>" &
                "<Column Name=""Id""><Unique/><Compare Column=""Lo"" Condition=""&gt;=""><Where><Value Column=""Qty"" Condition=""IS NOT NULL""/></Where><Action><Delete/></Action></Compare></Column>" &
                "<Column Name=""Code"" Required=""True""><Query Connection=""ref"" Template=""tpl"" Exists=""True""><ProductCheck Kind=""tool""/></Query>" &
                "<Query Connection=""ref"" RowCount=""1"" Condition=""&lt;=""><From>Products</From><WhereFields><MapField Name=""Code"" Type=""VarChar""/></WhereFields></Query></Column>" &
                "<Column Name=""Qty""><Or><Required/><Length Column=""Qty"" Condition=""&lt;"" Value=""2""/></Or><Not><Compare Column=""Products.MaxQty"" Condition=""&gt;""/></Not></Column>" &
                "<Column Name=""Lo""/></Columns></File>" &
                "<File Name=""products.csv"" Alias=""Products"" Delimiter="","" HasHeader=""True"" Lookup=""True""><Columns><Column Name=""Code""/><Column Name=""MaxQty""/></Columns></File>" &
                "<File Name=""fixed.txt"" Alias=""F"" Type=""Fixed""><Columns><Column Name=""Id"" StartAt=""1"" Length=""3""><And><Empty/><Value Column=""Id"" Condition=""LIKE"" Value=""0*""/></And></Column></Columns></File>" &
                "<File Name=""plain.txt"" Alias=""P"" Delimiter=""|""><Columns><Column Name=""Num"" Index=""1""><Value Column=""Num"" Condition=""&gt;"" Value=""20""/>" &
                "<Unique><Action><Merge><Concatenate Column=""Num""><JoinWith>+</JoinWith><SourceColumn Name=""Num""/></Concatenate></Merge></Action></Unique></Column></Columns></File>" &
                "<Link DataFile=""Orders"" ForeignKey=""Code"" Lookup=""Products"" PrimaryKey=""Code"" CaseSensitive=""False""><Enforce><Where><Value Column=""Id"" Condition=""!="" Value=""2""/></Where><Action><Delete/></Action></Enforce></Link>")
            ' Saved before the run, while the link's Where is not yet initiated.
            Dim first As New FlatFileSchema(original)
            Dim saved As String = Path.Combine(work.Folder, "saved.xml")
            Assert.True(first.Save(saved))
            Assert.True(Workspace.Validate(first))
            ' Keeps the first run's errors and valid rows, then deletes "out" so the second run
            ' must write out/orders.csv afresh rather than leave the first run's file to compare.
            Dim expected As String() = work.Errors()
            Dim valid As String() = work.Lines("out/orders.csv")
            Directory.Delete(Path.Combine(work.Folder, "out"), True)

            Dim second As New FlatFileSchema(saved)
            Assert.True(second.Save(Path.Combine(work.Folder, "again.xml")))
            ' Compares the saved text with a second save of the reloaded schema, not with the
            ' hand-written XML, so saving must be stable after one round trip.
            Assert.Equal(File.ReadAllText(saved), File.ReadAllText(Path.Combine(work.Folder, "again.xml")))
            Assert.True(Workspace.Validate(second))
            Assert.Equal(expected, work.Errors())
            Assert.Equal(valid, work.Lines("out/orders.csv"))
            ' Without this, two empty logs would compare equal and the round trip would pass
            ' without testing anything.
            Assert.NotEmpty(expected)
            ' A schema made with no source and saved with no path gives False.
            Assert.False(New FlatFileSchema().Save())
        End Using
    End Sub

    <Fact>
    Public Sub ACallerMayMoveAFileAndRemoveARuleThenSaveTheLogOfItsRun()
        Using work As New Workspace()
            work.Write("in/data.csv", "Qty", "5", "150")
            Dim files As New FlatFileSchema(work.WriteSchema("<File Name=""data.csv"" Alias=""D"" Delimiter="","" HasHeader=""True""><Columns><Column Name=""Qty"">" &
                "<Value Column=""Qty"" Condition=""&gt;"" Value=""10""/><Value Column=""Qty"" Condition=""&lt;"" Value=""100""/></Column></Columns></File>"))
            Dim data As FlatFile = files("D")
            ' Path is set twice and the second value wins: data.csv was written under "in", not
            ' beside schema.xml.
            data.Path = files.Path
            data.Path = Path.Combine(work.Folder, "in")
            ' Checks are indexed from 0, so this removes Qty < 100. After that 150 passes and only
            ' 5 fails > 10. RunChecks runs this one file, and SaveLog writes the errors.txt that
            ' AssertErrors reads.
            data.Column("Qty").Checks(1).Remove()
            Assert.True(data.RunChecks(New AutoResetEvent(False)))
            Assert.True(files.SaveLog(Path.Combine(work.Folder, "errors.txt")))
            work.AssertErrors("2|D.Qty = 5")
        End Using
    End Sub

    <Fact>
    Public Sub ExecutionLoggerSavesToTheFileNamedAndSaysWhenItCannot()
        Using work As New Workspace()
            Dim log As New ErrorLogger()
            Assert.True(log.LogError("Something failed", "Test"))
            Dim folder As String = Environment.CurrentDirectory
            ' SaveLog resolves "execution.txt" against the current directory. Since that directory
            ' is process-wide, it is restored in Finally even if the save throws.
            Environment.CurrentDirectory = work.Folder
            Try
                Assert.True(log.SaveLog("execution.txt"))
            Finally
                Environment.CurrentDirectory = folder
            End Try
            Assert.Contains("Error Message: Something failed", work.ExecutionLog())
            ' A single 300-character file name is longer than common file systems allow, and
            ' SaveLog is expected to report False rather than throw.
            Assert.False(log.SaveLog(Path.Combine(work.Folder, New String("a"c, 300) & ".txt")))
        End Using
    End Sub

    <Fact>
    Public Sub FileFromASampleTakesItsColumnsFromTheHeader()
        Using work As New Workspace()
            Dim schema As New FlatFileSchema()
            ' Columns are named from the sample's header line, in order. AddFile and the
            ' Save/reload below show they persist: three columns come back.
            Dim sample As FlatFile = FlatFile.Create(work.Write("sample.csv", "Id,Name,Qty", "1,a,2"), "S", ",", """", FileType.Delimited, schema, True)
            Assert.Equal({"Id", "Name", "Qty"}, sample.Columns.Select(Function(c) c.Name))
            schema.AddFile(sample)
            Assert.True(schema.Save(Path.Combine(work.Folder, "new.xml")))
            Dim reloaded As New FlatFileSchema(Path.Combine(work.Folder, "new.xml"))
            Assert.Equal(3, reloaded("S").Columns.Count)

            ' An empty middle header is reported as column(2), counting from 1.
            Dim empty As FileFormatException = Assert.Throws(Of FileFormatException)(Function() FlatFile.Create(work.Write("empty.csv", "Id,,Qty"), "E", ",", """", FileType.Delimited, schema, True))
            Assert.StartsWith("Header of the column(2) in the sample file [E] is empty.", empty.Message)
            ' "id" clashes with "Id", so names are matched without case, and the message quotes
            ' the later spelling.
            Dim repeated As FileFormatException = Assert.Throws(Of FileFormatException)(Function() FlatFile.Create(work.Write("dup.csv", "Id,Name,id"), "R", ",", """", FileType.Delimited, schema, True))
            Assert.StartsWith("Column name [id] is duplicated in the file [R].", repeated.Message)
        End Using
    End Sub

    ''' <summary>
    ''' Runs the example host (FlatFileLibrary/example, built for .NET Framework) under Mono in a
    ''' virtual display, and presses Enter on each message box, as a user closes it.
    ''' </summary>
    <Fact>
    Public Sub DefinitionCheckShowsEachWarningInAMessageBoxThenGivesFalse()
        Using work As New Workspace()
            ' A bare File element with no columns, which the example host is expected to answer
            ' with at least one warning box.
            Dim definition As String = work.Write("unchecked.xml", "<?xml version=""1.0""?>", "<Files><File Name=""a.csv""/></Files>")
            ' Xvfb picks a free display and writes its number. It must not reset when its last client
            ' (an xdotool call) leaves, or the example may find no display.
            Dim xvfb As New ProcessStartInfo("Xvfb", {"-displayfd", "1", "-nolisten", "tcp", "-noreset", "-screen", "0", "1024x768x24"})
            ' With -displayfd 1, Xvfb prints the display number it chose on standard output, so
            ' that output is redirected and its first line read.
            xvfb.RedirectStandardOutput = True
            Using display As Process = Process.Start(xvfb)
                Try
                    Dim screen As String = ":" & display.StandardOutput.ReadLine()
                    Dim start As New ProcessStartInfo("mono", {DefinitionCheck, definition})
                    start.Environment("DISPLAY") = screen
                    start.RedirectStandardOutput = True
                    Using check As Process = Process.Start(start)
                        ' Output is read in the background while the loop runs, so a full pipe
                        ' cannot stall the example.
                        Dim output As Task(Of String) = check.StandardOutput.ReadToEndAsync()
                        Dim boxes As New HashSet(Of String)
                        Dim waited As Stopwatch = Stopwatch.StartNew()
                        ' Polls every 200 ms, for up to 60 s, until the example exits.
                        Do Until check.HasExited
                            If waited.Elapsed > TimeSpan.FromSeconds(60) Then Throw New TimeoutException("The example did not end.")
                            ' A message box is the only top-level window.
                            Dim box As String = Xdotool(screen, "search", "--onlyvisible", "--maxdepth", "1", "--name", ".").Split(vbLf)(0)
                            If box <> "" Then
                                ' The set counts distinct boxes, since the same box can be seen
                                ' again before the Return takes effect.
                                boxes.Add(box)
                                Xdotool(screen, "windowfocus", "--sync", box, "key", "Return")
                            End If
                            Thread.Sleep(200)
                        Loop
                        Assert.NotEmpty(boxes)
                        ' The example prints the check's result, and the warnings must end in
                        ' False.
                        Assert.Equal("False", output.Result.Trim())
                    End Using
                Finally
                    ' Kill runs in Finally so Xvfb never outlives the test, even after a timeout
                    ' or a failed assert.
                    display.Kill()
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The example as the solution builds it, in the configuration of these tests.
    ''' </summary>
    Private Shared ReadOnly Property DefinitionCheck() As String
        Get
            ' Takes the name of the folder above the test output folder, for example Debug in
            ' bin/Debug/<framework>/, as the build configuration.
            Dim configuration As String = New DirectoryInfo(AppContext.BaseDirectory).Parent.Name
            ' Five levels up from the test output folder lands at the folder holding tests and
            ' FlatFileLibrary, beneath which the example is built for net48.
            Return Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "..", "FlatFileLibrary", "example", "bin", configuration, "net48", "DefinitionCheck.exe"))
        End Get
    End Property

    Private Shared Function Xdotool(ByVal screen As String, ByVal ParamArray args() As String) As String
        ' Each call runs against the virtual display given, and Workspace.Output waits for xdotool
        ' to exit, so the Return is sent before the next poll.
        Dim start As New ProcessStartInfo("xdotool", args)
        start.Environment("DISPLAY") = screen
        Return Workspace.Output(start)
    End Function
End Class
