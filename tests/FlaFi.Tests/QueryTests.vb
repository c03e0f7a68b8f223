Imports System.IO
Imports FlatFileLibrary
Imports Microsoft.Data.Sqlite
Imports Xunit

''' <summary>
''' Query rules against a SQLite database through the OLE DB stand-in.
''' </summary>
Public Class QueryTests

    ''' <summary>
    ''' Writes orders.csv, ref.db (Products and a one-row DUAL) and a schema whose Code column holds
    ''' the rule given; validates it. The blank code of row 6 passes every query, as the column
    ''' allows blanks.
    ''' </summary>
    Private Shared Function Validate(ByVal work As Workspace, ByVal rule As String, Optional ByVal database As String = "ref.db") As Boolean
        work.Write("orders.csv", "Id,Code", "1,A1", "2,ZZ", "3,C3", "4,B2", "5,")
        ' The database is made only once per workspace, so a second Validate in the same test
        ' reuses it.
        If Not File.Exists(Path.Combine(work.Folder, "ref.db")) Then CreateDatabase(Path.Combine(work.Folder, "ref.db"))
        ' MapField Code takes each row's value. Kind and Active are ValueFields whose values come
        ' from attributes of the element that uses the template.
        work.Write("templates.xml", "<Templates><Template Name=""ProductCheck""><Source><From>Products</From><WhereFields>",
                   "<MapField Name=""Code"" Type=""VarChar""/><ValueField Name=""Kind"" Type=""VarChar"" Attribute=""Kind"" Condition=""=""/>",
                   "<ValueField Name=""Active"" Type=""Integer"" Attribute=""Active""/></WhereFields></Source>",
                   "<Messages><Exists>Product must exist</Exists><NotExists>Product must not exist</NotExists><Cardinality>Products</Cardinality></Messages>",
                   "</Template></Templates>")
        Return work.Validate("<Connection Name=""ref"" ConnectionString=""Data Source=" & Path.Combine(work.Folder, database) & """/>" &
            "<Template Name=""tpl"" Path=""templates.xml""/>" &
            "<File Name=""orders.csv"" Alias=""O"" Delimiter="","" HasHeader=""True""><Columns><Column Name=""Code"">" & rule & "</Column></Columns></File>")
    End Function

    Friend Shared Sub CreateDatabase(ByVal path As String)
        Using connection As New SqliteConnection("Data Source=" & path)
            connection.Open()
            Using command As SqliteCommand = connection.CreateCommand()
                ' DUAL holds one row. Products holds A1 (tool, active), B2 (tool, inactive) and C3
                ' twice (food, active).
                command.CommandText = "CREATE TABLE DUAL(DUMMY TEXT); INSERT INTO DUAL VALUES('X');" &
                    "CREATE TABLE Products(Code VARCHAR(10), Kind VARCHAR(10), Active INTEGER);" &
                    "INSERT INTO Products VALUES('A1','tool',1),('B2','tool',0),('C3','food',1),('C3','food',1);"
                command.ExecuteNonQuery()
            End Using
        End Using
        ' Clearing the pools leaves no pooled connection to the new file open once this method
        ' returns.
        SqliteConnection.ClearAllPools()
    End Sub

    <Fact>
    Public Sub ExistsReportsValuesWithoutMatchingRowsAndNotExistsThoseWithThem()
        Using work As New Workspace()
            Assert.True(Validate(work, "<Query Connection=""ref"" Exists=""True""><From>Products</From><WhereFields><MapField Name=""Code"" Type=""VarChar""/></WhereFields></Query>"))
            ' With Exists="True", only ZZ has no matching row. With Exists="False", A1, C3 and B2
            ' fail because rows exist for them.
            work.AssertErrors("3|O.Code = ZZ")
            Assert.True(Validate(work, "<Query Connection=""ref"" Exists=""False""><From>Products</From><WhereFields><MapField Name=""Code"" Type=""VarChar""/></WhereFields></Query>"))
            work.AssertErrors("2|O.Code = A1", "4|O.Code = C3", "5|O.Code = B2")
        End Using
    End Sub

    <Fact>
    Public Sub RowCountReportsValuesWhoseCountBreaksTheCondition()
        Using work As New Workspace()
            Assert.True(Validate(work, "<Query Connection=""ref"" RowCount=""1"" Condition=""=""><From>Products</From><WhereFields>" &
                "<ValueField Name=""Active"" Type=""Integer"" Condition=""="" Value=""1""/><MapField Name=""Code"" Type=""VarChar""/></WhereFields></Query>"))
            work.AssertErrors("3|O.Code = ZZ", "4|O.Code = C3", "5|O.Code = B2")
            ' A count that a caller sets takes the place of the schema's.
            Dim files As New FlatFileSchema(Path.Combine(work.Folder, "schema.xml"))
            ' With RowsCount 2, C3's two rows pass, while A1 (1), ZZ (0) and B2 (0) fail.
            CType(files("O").Column("Code").Checks(0), CardinalityQueryChecker).RowsCount = 2
            Assert.True(Workspace.Validate(files))
            work.AssertErrors("2|O.Code = A1", "3|O.Code = ZZ", "5|O.Code = B2")
        End Using
    End Sub

    <Fact>
    Public Sub TheRowsValueGoesToTheMapFieldWhateverTheValueFieldsBind()
        Using work As New Workspace()
            Assert.True(Validate(work, "<Query Connection=""ref"" Exists=""True""><From>Products</From><WhereFields>" &
                "<ValueField Name=""Active"" Type=""Integer"" Condition=""BETWEEN"" Value=""1,2""/><MapField Name=""Code"" Type=""VarChar""/>" &
                "<ValueField Name=""Kind"" Type=""VarChar"" Condition=""IN"" Value=""tool,gear""/></WhereFields></Query>"))
            work.AssertErrors("3|O.Code = ZZ", "4|O.Code = C3", "5|O.Code = B2")
        End Using
    End Sub

    <Fact>
    Public Sub TemplateQueryTakesItsValuesFromTheUsageElement()
        Using work As New Workspace()
            ' Kind="tool" and the Active Parameter fill the template's ValueFields, so the result
            ' is the same as for the query written out in full.
            Assert.True(Validate(work, "<Query Connection=""ref"" Template=""tpl"" Exists=""True""><ProductCheck Kind=""tool""><Parameter Name=""Active"" Value=""1"" Condition=""=""/></ProductCheck></Query>"))
            work.AssertErrors("3|O.Code = ZZ", "4|O.Code = C3", "5|O.Code = B2")
        End Using
    End Sub

    <Fact>
    Public Sub MissingDatabaseStopsTheRun()
        Using work As New Workspace()
            ' The database file is missing. The run returns False with SQLite's message in the
            ' log, and ReadWrite mode leaves no file behind.
            Assert.False(Validate(work, "<Query Connection=""ref"" Exists=""True""><From>Products</From><WhereFields><MapField Name=""Code"" Type=""VarChar""/></WhereFields></Query>", "missing.db"))
            Assert.Contains("unable to open database file", work.ExecutionLog())
            Assert.False(File.Exists(Path.Combine(work.Folder, "missing.db")))
        End Using
    End Sub
End Class
