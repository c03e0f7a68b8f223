Imports Xunit

''' <summary>
''' File kinds and column rules, validated through FlatFileSchema; each failing value is one line
''' of the data errors log.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Wraps the given column XML in one comma-delimited file with a header row and a double-quote
    ''' qualifier (written &amp;quot; inside the attribute), aliased D, so every error line reads
    ''' "row|D.Column = value".
    ''' </summary>
    Private Shared Function Delimited(ByVal columns As String) As String
        Return "<File Name=""data.csv"" Alias=""D"" Delimiter="","" StringQualifier=""&quot;"" HasHeader=""True""><Columns>" & columns & "</Columns></File>"
    End Function

    <Fact>
    Public Sub DelimitedFileFindsColumnsByTrimmedNameAndKeepsQuotedDelimiters()
        Using work As New Workspace()
            ' The header names its second column " Name" with a leading space, yet the rule finds
            ' it as "Name". The quoted "Smith, John" must stay one cell, or row 2 would split into
            ' three fields. Rows count file lines with the header as row 1, so "2,Bob" is row 3
            ' and is the only one failing != Bob.
            work.Write("data.csv", "Id, Name", "1,""Smith, John""", "2,Bob")
            Assert.True(work.Validate(Delimited("<Column Name=""Name""><Value Column=""Name"" Condition=""!="" Value=""Bob""/></Column>")))
            work.AssertErrors("3|D.Name = Bob")
        End Using
    End Sub

    <Fact>
    Public Sub DelimitedFileWithoutHeaderFindsColumnsByIndex()
        Using work As New Workspace()
            ' With no HasHeader the first line is already row 1, and Index="1" picks the second
            ' field: "A|10" gives 10, which fails > 20, while 30 passes.
            work.Write("plain.txt", "A|10", "B|30")
            Assert.True(work.Validate("<File Name=""plain.txt"" Alias=""P"" Delimiter=""|""><Columns><Column Name=""Num"" Index=""1""><Value Column=""Num"" Condition=""&gt;"" Value=""20""/></Column></Columns></File>"))
            work.AssertErrors("1|P.Num = 10")
        End Using
    End Sub

    <Fact>
    Public Sub FixedPositionFileReadsAndWritesColumnsByStartAndLength()
        Using work As New Workspace()
            ' StartAt counts from 1, so in "001Anna 0042" Id is "001" and Amount, at positions 9
            ' to 12, is "0042". 0042 passes < 100; 0100 fails on row 2 and its Replace action
            ' writes 0099 into the saved copy.
            work.Write("fixed.txt", "001Anna 0042", "002Bob  0100")
            Assert.True(work.Validate("<File Name=""fixed.txt"" Alias=""F"" Type=""Fixed"" SaveTo=""out.txt""><Columns>" &
                "<Column Name=""Id"" StartAt=""1"" Length=""3""/>" &
                "<Column Name=""Amount"" StartAt=""9"" Length=""4""><Value Column=""Amount"" Condition=""&lt;"" Value=""100""><Action><Replace Value=""0099""/></Action></Value></Column>" &
                "</Columns></File>"))
            ' Only Id and Amount are declared, so the rewritten row 2 leaves the undeclared
            ' positions 4 to 8 blank where "Bob" stood. The passing row 1 is expected exactly as
            ' read.
            work.AssertErrors("2|F.Amount = 0100")
            ' A rewritten line keeps each column at its StartAt.
            Assert.Equal({"001Anna 0042", "002     0099"}, work.Lines("out.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub RequiredAndEmptyFailBlankCells()
        Using work As New Workspace()
            ' Row 2 "x," leaves B blank and row 3 ",y" leaves A blank. Required fails the blank A,
            ' and Empty is expected to fail the blank B, while the filled "y" passes.
            work.Write("data.csv", "A,B", "x,", ",y")
            Assert.True(work.Validate(Delimited("<Column Name=""A""><Required/></Column><Column Name=""B""><Empty/></Column>")))
            work.AssertErrors("3|D.A = ", "2|D.B = ")
        End Using
    End Sub

    <Fact>
    Public Sub ValueOperatorsOnNumbersAndText()
        Using work As New Workspace()
            ' One column for each operator. Row 2 passes every rule and row 3 fails every one, for
            ' example Lt 3 < 2, Le 4 <= 3, In 4 outside 1,2,3, Like "Bob" against A*, Between 11
            ' outside 1 and 10, Null holding x and NotNull left blank.
            work.Write("data.csv", "Eq,Ne,Lt,Gt,Le,Ge,In,Like,Re,Between,Null,NotNull",
                       "5,a,1,9,3,3,2,Ann,AB12,5,,x",
                       "6,b,3,1,4,2,4,Bob,ZZ,11,x,")
            Assert.True(work.Validate(Delimited(
                "<Column Name=""Eq""><Value Column=""Eq"" Condition=""="" Value=""5""/></Column>" &
                "<Column Name=""Ne""><Value Column=""Ne"" Condition=""!="" Value=""b""/></Column>" &
                "<Column Name=""Lt""><Value Column=""Lt"" Condition=""&lt;"" Value=""2""/></Column>" &
                "<Column Name=""Gt""><Value Column=""Gt"" Condition=""&gt;"" Value=""2""/></Column>" &
                "<Column Name=""Le""><Value Column=""Le"" Condition=""&lt;="" Value=""3""/></Column>" &
                "<Column Name=""Ge""><Value Column=""Ge"" Condition=""&gt;="" Value=""3""/></Column>" &
                "<Column Name=""In""><Value Column=""In"" Condition=""IN"" Value=""1,2,3""/></Column>" &
                "<Column Name=""Like""><Value Column=""Like"" Condition=""LIKE"" Value=""A*""/></Column>" &
                "<Column Name=""Re""><Value Column=""Re"" Condition=""REGEXP"" Value=""^[A-Z]{2}[0-9]+$""/></Column>" &
                "<Column Name=""Between""><Value Column=""Between"" Condition=""BETWEEN"" Value=""1,10""/></Column>" &
                "<Column Name=""Null""><Value Column=""Null"" Condition=""IS NULL""/></Column>" &
                "<Column Name=""NotNull""><Value Column=""NotNull"" Condition=""IS NOT NULL""/></Column>")))
            work.AssertErrors("3|D.Eq = 6", "3|D.Ne = b", "3|D.Lt = 3", "3|D.Gt = 1", "3|D.Le = 4", "3|D.Ge = 2",
                              "3|D.In = 4", "3|D.Like = Bob", "3|D.Re = ZZ", "3|D.Between = 11", "3|D.Null = x", "3|D.NotNull = ")
        End Using
    End Sub

    <Fact>
    Public Sub ValueOnDatesWithAndWithoutColumnFormat()
        ' Dates must compare alike in any time zone, so this runs east of UTC.
        Dim zone As String = Environment.GetEnvironmentVariable("TZ")
        ' On Unix, TimeZoneInfo.Local is read from TZ and cached, so the cache is cleared after
        ' the change. The Finally block puts back the earlier value and clears the cache again, so
        ' later tests see the machine's own zone.
        Environment.SetEnvironmentVariable("TZ", "Asia/Tokyo")
        TimeZoneInfo.ClearCachedData()
        Try
            Using work As New Workspace()
                ' Columns without Format are given dd/MM/yyyy text, and the expected results show
                ' they compare as dates. Day 01/01/2021 fails < 31/12/2020, though as text "01…"
                ' sorts before "31…". Iso 2022-02-30 is no real date and fails. The Bt bounds
                ' 2024-01-31 and 2024-03-01 are both expected to fail, while 2024-02-29 passes.
                ' One checks IN with a single-item list.
                work.Write("data.csv", "Day,Iso,Eq,In,One,Ne,Bt,Nul",
                           "30/12/2020,2020-12-30,29/02/2024,31/01/2024,29/02/2024,2024-02-29,2024-02-29,",
                           "01/01/2021,2019-06-15,28/02/2024,01/02/2024,01/03/2024,2024-03-01,2024-03-01,2024-01-31",
                           "15/06/2019,2022-02-30,01/03/2024,29/02/2024,29/02/2024,2024-02-28,2024-01-31,")
                Assert.True(work.Validate(Delimited(
                    "<Column Name=""Day""><Value Column=""Day"" Condition=""&lt;"" Value=""31/12/2020""/></Column>" &
                    "<Column Name=""Iso"" Format=""yyyy-MM-dd""><Value Column=""Iso"" Condition=""&gt;="" Value=""2020-01-01""/></Column>" &
                    "<Column Name=""Eq""><Value Column=""Eq"" Condition=""="" Value=""29/02/2024""/></Column>" &
                    "<Column Name=""In""><Value Column=""In"" Condition=""IN"" Value=""31/01/2024,29/02/2024""/></Column>" &
                    "<Column Name=""One""><Value Column=""One"" Condition=""IN"" Value=""29/02/2024""/></Column>" &
                    "<Column Name=""Ne"" Format=""yyyy-MM-dd""><Value Column=""Ne"" Condition=""!="" Value=""2024-02-29""/></Column>" &
                    "<Column Name=""Bt"" Format=""yyyy-MM-dd""><Value Column=""Bt"" Condition=""BETWEEN"" Value=""2024-01-31,2024-03-01""/></Column>" &
                    "<Column Name=""Nul"" Format=""yyyy-MM-dd""><Value Column=""Nul"" Condition=""IS NULL""/></Column>")))
                work.AssertErrors("3|D.Day = 01/01/2021", "3|D.Iso = 2019-06-15", "4|D.Iso = 2022-02-30",
                                  "3|D.Eq = 28/02/2024", "4|D.Eq = 01/03/2024", "3|D.In = 01/02/2024", "3|D.One = 01/03/2024", "2|D.Ne = 2024-02-29",
                                  "3|D.Bt = 2024-03-01", "4|D.Bt = 2024-01-31", "3|D.Nul = 2024-01-31")
            End Using
        Finally
            Environment.SetEnvironmentVariable("TZ", zone)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    <Fact>
    Public Sub AColumnMayHoldManyRules()
        Using work As New Workspace()
            work.Write("data.csv", "Qty", "5", "150")
            ' Adds seventeen rules, Qty < 101 through Qty < 117. The value 5 passes all of them,
            ' and 150 fails all of them, yet only one line is expected for row 3.
            Assert.True(work.Validate(Delimited("<Column Name=""Qty"">" &
                String.Concat(Enumerable.Range(101, 17).Select(Function(limit) "<Value Column=""Qty"" Condition=""&lt;"" Value=""" & limit & """/>")) & "</Column>")))
            work.AssertErrors("3|D.Qty = 150")
        End Using
    End Sub

    <Fact>
    Public Sub LengthComparesTheValuesLength()
        Using work As New Workspace()
            work.Write("data.csv", "Code", "AB", "ABCD")
            ' "AB" has length 2 and passes <= 3. "ABCD" has length 4 and fails, and the log shows
            ' the cell itself, not its length.
            Assert.True(work.Validate(Delimited("<Column Name=""Code""><Length Column=""Code"" Condition=""&lt;="" Value=""3""/></Column>")))
            work.AssertErrors("3|D.Code = ABCD")
        End Using
    End Sub

    <Fact>
    Public Sub CompareWithColumnAttributeAndWithTwoColumnChildren()
        Using work As New Workspace()
            work.Write("data.csv", "Id,Lo,Hi", "1,1,2", "2,3,2")
            ' With two Column children, Compare tests Lo < Hi. In row 3, Lo 3 < Hi 2 fails and is
            ' logged under Id with Lo's value 3, not Id's 2. Hi >= Lo also fails there, since 2 <
            ' 3, and is logged as Hi = 2.
            Assert.True(work.Validate(Delimited(
                "<Column Name=""Id""><Compare Condition=""&lt;""><Column Name=""Lo""/><Column Name=""Hi""/></Compare></Column>" &
                "<Column Name=""Hi""><Compare Column=""Lo"" Condition=""&gt;=""/></Column><Column Name=""Lo""/>")))
            work.AssertErrors("3|D.Id = 3", "3|D.Hi = 2")
        End Using
    End Sub

    <Fact>
    Public Sub UniqueOnOneColumnAndOnSeveral()
        Using work As New Workspace()
            ' Id 1 repeats in row 3; its first use in row 2 passes and only the later one is
            ' logged. Kind alone repeats in every row, but only the pair (a,N) repeats, in rows 2
            ' and 4, so only row 4 fails.
            work.Write("data.csv", "Id,Kind,Region", "1,a,N", "1,a,S", "2,a,N")
            Assert.True(work.Validate(Delimited(
                "<Column Name=""Id""><Unique/></Column>" &
                "<Column Name=""Kind""><Unique><Column Name=""Kind""/><Column Name=""Region"" Index=""Hash""/></Unique></Column><Column Name=""Region""/>")))
            work.AssertErrors("3|D.Id = 1", "4|D.Kind = a")
        End Using
    End Sub

    <Fact>
    Public Sub AndOrNotGroups()
        Using work As New Workspace()
            ' And fails when any child fails: the blank A in row 3 fails Required, and Bob in row
            ' 4 fails != Bob. Or passes when any child passes, so only B = 5 fails. Not inverts =
            ' 1, so rows 2 and 4 fail.
            work.Write("data.csv", "A,B,C", "x,,1", ",5,2", "Bob,30,1")
            Assert.True(work.Validate(Delimited(
                "<Column Name=""A""><And><Required/><Value Column=""A"" Condition=""!="" Value=""Bob""/></And></Column>" &
                "<Column Name=""B""><Or><Value Column=""B"" Condition=""IS NULL""/><Value Column=""B"" Condition=""&gt;="" Value=""20""/></Or></Column>" &
                "<Column Name=""C""><Not><Value Column=""C"" Condition=""="" Value=""1""/></Not></Column>")))
            work.AssertErrors("3|D.A = ", "4|D.A = Bob", "3|D.B = 5", "2|D.C = 1", "4|D.C = 1")
        End Using
    End Sub

    <Fact>
    Public Sub WhereLimitsTheRowsARuleChecks()
        Using work As New Workspace()
            ' Where narrows each rule to Kind a or Kind b. End > 4 fails row 2 (Kind a), and End
            ' >= Lo, 1 >= 5, fails row 3 (Kind b). Both land under End. Unique sees only Kind a
            ' rows, so the Id 1 repeated in row 3 is never compared.
            work.Write("data.csv", "Kind,End,Lo,Id", "a,1,5,1", "b,1,5,1")
            Assert.True(work.Validate(Delimited(
                "<Column Name=""End""><Value Column=""End"" Condition=""&gt;"" Value=""4""><Where><Value Column=""Kind"" Condition=""="" Value=""a""/></Where></Value>" &
                "<Compare Column=""Lo"" Condition=""&gt;=""><Where><Value Column=""Kind"" Condition=""="" Value=""b""/></Where></Compare></Column>" &
                "<Column Name=""Id""><Unique><Where><Value Column=""Kind"" Condition=""="" Value=""a""/></Where></Unique></Column>")))
            work.AssertErrors("2|D.End = 1", "3|D.End = 1")
        End Using
    End Sub

    <Fact>
    Public Sub BlankValuesPassUnlessTheColumnIsRequired()
        Using work As New Workspace()
            ' Both cells are blank. Opt's > 0 is not applied to the blank, while Required="True"
            ' on Req makes its blank fail.
            work.Write("data.csv", "Opt,Req", ",")
            Assert.True(work.Validate(Delimited(
                "<Column Name=""Opt""><Value Column=""Opt"" Condition=""&gt;"" Value=""0""/></Column>" &
                "<Column Name=""Req"" Required=""True""><Value Column=""Req"" Condition=""&gt;"" Value=""0""/></Column>")))
            work.AssertErrors("2|D.Req = ")
        End Using
    End Sub

    <Fact>
    Public Sub ColumnMissingFromTheHeaderStopsTheRun()
        Using work As New Workspace()
            work.Write("data.csv", "Id", "1")
            ' The rule names a column absent from the header, so Validate gives False and the
            ' reason goes to the execution log, not the data errors log.
            Assert.False(work.Validate(Delimited("<Column Name=""Id""><Value Column=""Missing"" Condition=""="" Value=""1""/></Column>")))
            Assert.Contains("Column D.Missing was not found", work.ExecutionLog())
        End Using
    End Sub
End Class
