Imports System.IO
Imports FlatFileLibrary
Imports Xunit

''' <summary>
''' Row actions and the valid-records output (SaveTo), validated through FlatFileSchema.
''' </summary>
Public Class ActionTests
    Private Shared ReadOnly Data As String() = {"Id,Name,Qty,Group,Tag", "1,""Ann"",5,g1,a", "2,""Bob"",-1,g2,b", "3,""Cy"",0,g1,c"}

    ''' <summary>
    ''' Validates data.csv with the columns given, saving its valid rows to out\valid.csv.
    ''' </summary>
    Private Shared Function Validate(ByVal work As Workspace, ByVal columns As String) As Boolean
        ' The data file is written again before each run, so every validation starts from the rows
        ' in Data.
        work.Write("data.csv", Data)
        Return work.Validate(DataFile(columns))
    End Function

    Private Shared Function DataFile(ByVal columns As String) As String
        ' Id is always the first column, with the caller's columns after it. The tests read the
        ' SaveTo file back as out/valid.csv, so they expect the backslash in "out\valid.csv" to
        ' give a folder named out.
        Return "<File Name=""data.csv"" Alias=""D"" Delimiter="","" StringQualifier=""&quot;"" HasHeader=""True"" SaveTo=""out\valid.csv""><Columns><Column Name=""Id""/>" & columns & "</Columns></File>"
    End Function

    Private Shared Function QtyRule(ByVal action As String) As String
        ' "&gt;" is the XML escape for ">". The action given runs on the rows whose Qty is not
        ' above 0, which are Bob's and Cy's.
        Return "<Column Name=""Qty""><Value Column=""Qty"" Condition=""&gt;"" Value=""0""><Action>" & action & "</Action></Value></Column>"
    End Function

    <Fact>
    Public Sub WithoutActionsTheFileIsCopiedAsItIs()
        Using work As New Workspace()
            ' Qty < 100 holds for every row, so nothing fails and the output must equal the input
            ' byte for byte, quoting included.
            Assert.True(Validate(work, "<Column Name=""Qty""><Value Column=""Qty"" Condition=""&lt;"" Value=""100""/></Column>"))
            Assert.Equal(File.ReadAllBytes(Path.Combine(work.Folder, "data.csv")), File.ReadAllBytes(Path.Combine(work.Folder, "out", "valid.csv")))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteDropsTheFailingRows()
        Using work As New Workspace()
            Assert.True(Validate(work, QtyRule("<Delete/>")))
            ' Only the header and Ann are left, and both lines are exactly as they were read.
            Assert.Equal({Data(0), Data(1)}, work.Lines("out/valid.csv"))
        End Using
    End Sub

    <Fact>
    Public Sub MoveWritesTheFailingRowsToItsPathInstead()
        Using work As New Workspace()
            ' [ColumnName] in the path becomes the column that holds the rule, so the rejects go
            ' to moved/Qty_rejects.csv.
            Assert.True(Validate(work, QtyRule("<Move Path=""moved\[ColumnName]_rejects.csv""/>")))
            Assert.Equal({Data(0), Data(1)}, work.Lines("out/valid.csv"))
            ' The moved file starts with a header with every name quoted, and the failing rows
            ' follow as they were read.
            Assert.Equal({"""Id"",""Name"",""Qty"",""Group"",""Tag""", Data(2), Data(3)}, work.Lines("moved/Qty_rejects.csv"))
        End Using
    End Sub

    <Fact>
    Public Sub MoveOnAFileWithoutAHeaderWritesNoHeaderLine()
        Using work As New Workspace()
            ' Qty takes positions 14 to 19: 000120, -00045, 000009 and -00007. The second and
            ' fourth rows are not above 0, so they are moved.
            Dim rows As String() = {"K001Alpha    000120", "K002Be       -00045", "K003Gamma-Ray000009", "K004Delta    -00007"}
            work.Write("fixed.dat", rows)
            Assert.True(work.Validate("<File Name=""fixed.dat"" Alias=""Fix"" Type=""Fixed"" SaveTo=""out\fixed.dat""><Columns><Column Name=""Code"" StartAt=""1"" Length=""4""/>" &
                "<Column Name=""Qty"" StartAt=""14"" Length=""6""><Value Column=""Qty"" Condition=""&gt;"" Value=""0""><Action><Move Path=""side\fixed.dat""/></Action></Value></Column></Columns></File>"))
            ' The file has no header, so neither output starts with a header line.
            Assert.Equal({rows(0), rows(2)}, work.Lines("out/fixed.dat"))
            Assert.Equal({rows(1), rows(3)}, work.Lines("side/fixed.dat"))
        End Using
    End Sub

    <Fact>
    Public Sub CopyWritesTheFailingRowsToItsPathAndKeepsThem()
        Using work As New Workspace()
            Assert.True(Validate(work, QtyRule("<Copy Path=""copied\rows.csv""/>")))
            ' Copy leaves every row in the valid output and also writes the failing ones to its
            ' path.
            Assert.Equal(Data, work.Lines("out/valid.csv"))
            Assert.Equal({"""Id"",""Name"",""Qty"",""Group"",""Tag""", Data(2), Data(3)}, work.Lines("copied/rows.csv"))
        End Using
    End Sub

    <Fact>
    Public Sub ReplaceWritesItsValueInPlaceOfTheFailingValue()
        Using work As New Workspace()
            Assert.True(Validate(work, QtyRule("<Replace Value=""0""/>")))
            ' Both failing rows come out with every field quoted and Qty set to 0. Cy's Qty was
            ' already 0, but that row is still written in the quoted form, while Ann's row is kept
            ' as read.
            Assert.Equal({Data(0), Data(1), """2"",""Bob"",""0"",""g2"",""b""", """3"",""Cy"",""0"",""g1"",""c"""}, work.Lines("out/valid.csv"))
        End Using
    End Sub

    <Fact>
    Public Sub MergeKeepsTheMasterRowWithTheConcatenatedDuplicates()
        Using work As New Workspace()
            ' Ann is the master of g1 and Cy is its duplicate. Tag joins a and c with "+" between
            ' StartWith "(" and EndWith ")". Name joins Ann and Cy with "/".
            Assert.True(Validate(work, "<Column Name=""Tag""/><Column Name=""Name""/><Column Name=""Group""><Unique><Action><Merge><Concatenate Column=""Tag"">" &
                "<StartWith>(</StartWith><EndWith>)</EndWith><JoinWith>+</JoinWith><SourceColumn Name=""Tag""/></Concatenate>" &
                "<Concatenate Column=""Name""><SourceColumn Name=""Name""/><JoinWith>/</JoinWith></Concatenate></Merge></Action></Unique></Column>"))
            ' Cy's row is gone after the merge, and Bob's row (g2, no duplicate) is kept as read.
            Assert.Equal({Data(0), """1"",""Ann/Cy"",""5"",""g1"",""(a+c )""", Data(2)}, work.Lines("out/valid.csv"))
        End Using
    End Sub

    <Fact>
    Public Sub MergeProcessorsAndActionsThatACallerSetsApply()
        Using work As New Workspace()
            work.Write("data.csv", Data)
            Dim files As New FlatFileSchema(work.WriteSchema(DataFile("<Column Name=""Name""/><Column Name=""Tag""/><Column Name=""Group""><Unique><Action><Merge>" &
                "<Concatenate Column=""Tag""><JoinWith>+</JoinWith><SourceColumn Name=""Tag""/></Concatenate></Merge></Action></Unique></Column>")))
            ' Checks(0) is the Unique checker on Group, and its Action is the Merge read from the
            ' schema.
            Dim unique As GeneralChecker = files("D").Column("Group").Checks(0)
            Dim merge As MergeRows = unique.Action
            ' Another action in place of the merge acts on the duplicates alone.
            unique.Action = RowAction.Create(EnumActionType.Delete, unique, Nothing)
            ' With Delete in place of the merge, Cy's duplicate row is dropped and Ann's row is
            ' left unmerged.
            Assert.True(Workspace.Validate(files))
            Assert.Equal({Data(0), Data(1), Data(2)}, work.Lines("out/valid.csv"))
            unique.Action = merge
            ' The added processor joins Name with "/" next to the schema's Tag processor. That
            ' processor has no StartWith or EndWith, so Tag becomes a+c.
            merge.AddProcessor(New MergeProcessor(files("D").Column("Name"), files("D").Column("Name"), Nothing, Nothing, "/", merge))
            ' The earlier output is deleted first, because an output file that already exists is
            ' left as it was.
            File.Delete(Path.Combine(work.Folder, "out", "valid.csv"))
            Assert.True(Workspace.Validate(files))
            Assert.Equal({Data(0), """1"",""Ann/Cy"",""5"",""g1"",""a+c""", Data(2)}, work.Lines("out/valid.csv"))
        End Using
    End Sub

    <Fact>
    Public Sub AnExistingOutputFileIsLeftAsItWas()
        Using work As New Workspace()
            work.Write("out/valid.csv", "old")
            Assert.True(Validate(work, QtyRule("<Delete/>")))
            Assert.Equal({"old"}, work.Lines("out/valid.csv"))
            ' The run still reports success, and the existing file is only noted in the execution
            ' log.
            Assert.Contains("File alredy exists", work.ExecutionLog())
        End Using
    End Sub
End Class
