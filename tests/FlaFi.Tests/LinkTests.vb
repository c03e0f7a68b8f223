Imports System.IO
Imports FlatFileLibrary
Imports Xunit

''' <summary>
''' Orders linked to a Products lookup file by ProductCode.
''' </summary>
Public Class LinkTests
    ''' <summary>
    ''' Products is the lookup file. Its SaveTo output is never written (see the check after the
    ''' first test).
    ''' </summary>
    Private Const Products As String = "<File Name=""Products.csv"" Alias=""Products"" Delimiter="","" HasHeader=""True"" Lookup=""True"" SaveTo=""products_out.csv""><Columns><Column Name=""Code""/><Column Name=""Price""/><Column Name=""MaxQty""/></Columns></File>"

    Private Shared Function Orders(ByVal columns As String) As String
        Return "<File Name=""Orders.csv"" Alias=""Orders"" Delimiter="","" HasHeader=""True"" SaveTo=""orders_out.csv""><Columns>" & columns & "</Columns></File>"
    End Function

    Private Shared Sub WriteData(ByVal work As Workspace)
        ' The Orders keys are abc (lower case), a blank, DEF and XYZ (no product). ABC has price
        ' 10 and MaxQty 3, and DEF has price 0 and MaxQty 4.
        work.Write("Orders.csv", "Id,ProductCode,Qty", "1,abc,2", "2,,1", "3,DEF,5", "4,XYZ,1")
        work.Write("Products.csv", "Code,Price,MaxQty", "ABC,10,3", "DEF,0,4")
    End Sub

    <Fact>
    Public Sub RulesReadColumnsOfTheLinkedFile()
        Using work As New Workspace()
            WriteData(work)
            Assert.True(work.Validate(
                Orders("<Column Name=""ProductCode""><Value Column=""Products.Price"" Condition=""&gt;"" Value=""0""/></Column>" &
                       "<Column Name=""Qty""><Compare Column=""Products.MaxQty"" Condition=""&lt;=""/></Column>" &
                       "<Column Name=""Id""><Compare Condition=""&gt;=""><Column Name=""Products.MaxQty""/><Column Name=""Qty""/></Compare></Column>") & Products &
                "<Link DataFile=""Orders"" ForeignKey=""ProductCode"" Lookup=""Products"" PrimaryKey=""Code""/>"))
            ' "abc" does not match "ABC" here: the link is case-sensitive unless it says otherwise.
            ' DEF's price is read though an empty key comes before it. A key without a match gives
            ' a blank linked value on either side of a Compare.
            work.AssertErrors("4|Orders.ProductCode = 0", "2|Orders.Qty = 2", "3|Orders.Qty = 1", "4|Orders.Qty = 5", "5|Orders.Qty = 1",
                              "2|Orders.Id = ", "3|Orders.Id = ", "4|Orders.Id = 4", "5|Orders.Id = ")
            ' A Lookup file's SaveTo output is not created.
            Assert.False(File.Exists(Path.Combine(work.Folder, "products_out.csv")))
        End Using
    End Sub

    <Fact>
    Public Sub EnforceReportsUnmatchedKeysInItsWhereAndAppliesItsAction()
        Using work As New Workspace()
            WriteData(work)
            ' CaseSensitive="False" lets abc match ABC. The Where leaves out Id 2, whose key is
            ' blank, so only XYZ is reported and deleted.
            Assert.True(work.Validate(Orders("<Column Name=""Id""/><Column Name=""ProductCode""/>") & Products &
                "<Link DataFile=""Orders"" ForeignKey=""ProductCode"" Lookup=""Products"" PrimaryKey=""Code"" CaseSensitive=""False"">" &
                "<Enforce><Where><Value Column=""Id"" Condition=""!="" Value=""2""/></Where><Action><Delete/></Action></Enforce></Link>"))
            work.AssertErrors("5|Orders.ProductCode = XYZ")
            ' The kept rows are written as they were read, the blank-key row included.
            Assert.Equal({"Id,ProductCode,Qty", "1,abc,2", "2,,1", "3,DEF,5"}, work.Lines("orders_out.csv"))
        End Using
    End Sub

    <Fact>
    Public Sub ALinkRunAsARuleReportsTheRowsWithoutAMatch()
        Using work As New Workspace()
            WriteData(work)
            Dim files As New FlatFileSchema(work.WriteSchema(Orders("<Column Name=""ProductCode""/>") & Products &
                "<Link DataFile=""Orders"" ForeignKey=""ProductCode"" Lookup=""Products"" PrimaryKey=""Code"" CaseSensitive=""False""/>"))
            Dim link As FileLink = files.Links.Single()
            Dim wait As New Threading.AutoResetEvent(False)
            ' Before the files are read there is nothing to index, and without a key column neither.
            Assert.False(link.RunChecks(wait))
            Assert.False(New FileLink(Nothing, link.PrimaryKey, files, True).PopulateIndex())
            ' The Orders rows must be loaded before link.Load can index them. RunChecks returns
            ' False because some keys have no match.
            Assert.True(files("Orders").Load(wait))
            Assert.True(link.Load(wait))
            Assert.False(link.RunChecks(wait))
            Assert.Equal({"3 ", "5 XYZ"}, files("Orders").Errors.Select(Function(e) e.Row & " " & e.Value))
        End Using
    End Sub

    <Fact>
    Public Sub LinkToAColumnThatDoesNotExistIsASchemaError()
        Using work As New Workspace()
            WriteData(work)
            ' A ForeignKey that names no column throws XmlException from Validate rather than
            ' making it return False.
            Assert.Throws(Of Xml.XmlException)(Function() work.Validate(Orders("<Column Name=""ProductCode""/>") & Products &
                "<Link DataFile=""Orders"" ForeignKey=""Nope"" Lookup=""Products"" PrimaryKey=""Code""/>"))
        End Using
    End Sub
End Class
