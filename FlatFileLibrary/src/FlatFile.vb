Imports System.IO
Imports System.Threading
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.XPath
Imports System.Reflection
Imports System.ComponentModel.TypeDescriptor


''' <summary>
''' Describes flat files - encapsulates file specific properties and methods
''' </summary>
''' <remarks>This is an abstract class from which file formats implement it's particular features.</remarks>
<XmlRoot("File")> Public MustInherit Class FlatFile : Inherits DataTable : Implements IHasXmlNode, IDisposable
    <XmlAttribute("Name")> Private _name As String 'File name including extension
    <XmlAttribute("Path")> Private _path As String 'File path (aka File folder)
    <XmlAttribute("SaveTo")> Private _save_to As String 'Path for saving all valid records
    <XmlElement("Comment")> Private _comment As String 'Xml schema comment
    ''' <summary>
    ''' Set by Load and polled by Interrupted during loading and saving.
    ''' </summary>
    Private _stopProcess As AutoResetEvent 'Flag for stoping process from user interface
    Private _valid_stream As StreamWriter 'Stream to save valid records
    <XmlAttribute("Lookup")> Private _is_lookup As Boolean
    'Dispose
    Private disposedValue As Boolean = False        ' To detect redundant calls

#Region " Properties "

    Public MustOverride ReadOnly Property FileType() As FileType

#End Region

#Region " Abstract Methods "

    ''' <summary>
    ''' ReplaceLine and SaveValid rely on JoinLine rebuilding a line from SplitLine's output,
    ''' with each value kept at its IndexInFile position.
    ''' </summary>
    Public MustOverride Function SplitLine(ByVal line As String) As String()
    Public MustOverride Function JoinLine(ByVal valuesArray As ICollection(Of String)) As String

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Creates new file from Xml definition
    ''' </summary>
    Public Overloads Shared Function Create(ByVal xmlDefinition As IXPathNavigable, _
                                  ByVal files As FlatFileSchema) As FlatFile
        'Read the File Type. Delimited is default.
        Dim x As XPathNavigator = xmlDefinition.CreateNavigator()
        Dim fileTypeSTR As String = Nothing
        Dim [fileType] As FileType
        ' Only the exact value "Fixed" selects a fixed-width file. Any other non-empty value,
        ' or a missing attribute, gives Delimited.
        If (Not String.IsNullOrEmpty(x.GetAttribute("Type", ""))) Then
            fileTypeSTR = x.GetAttribute("Type", "")
            If fileTypeSTR <> "Fixed" Then
                [fileType] = FileType.Delimited
            Else
                [fileType] = FileType.Fixed
            End If
        Else
            [fileType] = FileType.Delimited
        End If

        Select Case [fileType]
            Case fileType.Delimited
                Return New DelimitedFile(xmlDefinition, files)
            Case fileType.Fixed
                Return New FixedPositionFile(xmlDefinition, files)
            Case Else
                Throw New NotSupportedException()
        End Select

    End Function

    ''' <summary>
    ''' Every column must pass Initiate before any column's rules are set up. The first failure
    ''' stops the process, and only rule failures are logged here.
    ''' </summary>
    Public Function Initiate() As Boolean
        Dim fc As FileColumn
        For Each fc In Columns
            If Not fc.Initiate Then Return False
        Next
        For Each fc In Columns
            If Not fc.InitiateInRules() Then
                logger.LogError("Failed to initialise rules for column:" & fc.FullName, "FlatFile.Initiate")
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Shares its field with Lookup, so setting either one sets both.
    ''' </summary>
    Public Property IsLookup() As Boolean
        Get
            Return _is_lookup
        End Get
        Set(ByVal Value As Boolean)
            _is_lookup = Value
        End Set
    End Property

    Protected Function IfHasHeader(ByVal hasHeaderAttributeValue As String) As Boolean
        If Not hasHeaderAttributeValue Is Nothing Then
            'If not null then find out if true or false
            If hasHeaderAttributeValue = "True" Then
                MyBase.HasHeader = True
            Else
                MyBase.HasHeader = False
            End If
            Return MyBase.HasHeader
        Else
            'If null (not specified in old version of the schema), give a default to false.
            Return False
        End If
    End Function

    ''' <summary>
    ''' Initiates a new file not connected with the XmlSchema
    ''' </summary>
    ''' <param name="path">Full path contains file name</param>
    ''' <param name="fileAlias">If empty, defaults to file name (without path info).</param>
    ''' <remarks>If you need a file with header record please use Create(ByVal path As String, ByVal type As FileType,ByVal file As FlatFileSchema ) function.</remarks>
    Public Overloads Shared Function Create(ByVal path As String, _
                                            ByVal type As FileType, _
                                            ByVal fileAlias As String) As FlatFile
        ' Defaults to a comma delimiter, a double-quote qualifier and no schema.
        Return Create(path, type, fileAlias, ",", """", Nothing)
    End Function

    ''' <summary>
    ''' Creates a file with a specific file type
    ''' </summary>
    ''' <param name="filePath">Full path contains file name</param>
    ''' <param name="fileAlias">If empty, defaults to file name (without path info)</param>
    Public Overloads Shared Function Create(ByVal filePath As String, _
                                            ByVal fileType As FlatFileLibrary.FileType, _
                                            ByVal fileAlias As String, _
                                            ByVal delimiter As String, _
                                            ByVal qualifier As String, _
                                            ByVal files As FlatFileSchema) As FlatFile
        Select Case fileType
            Case FileType.Delimited
                Return New DelimitedFile(filePath, fileAlias, delimiter, qualifier, files)
            Case FileType.Fixed
                Return New FixedPositionFile(filePath, fileAlias, files)
            Case Else
                ' Any other file type yields Nothing.
                Return Nothing
        End Select
    End Function

    ''' <param name="filePath">Full path contains file name</param>
    ''' <param name="fileAlias">Null or empty for name without path. If null or empty defaults to Use File Name</param>
    ''' <param name="getColumNames">Indicates if the columns should be retrieved from the file's header.</param>
    Public Overloads Shared Function Create(ByVal filePath As String, _
                                  ByVal fileAlias As String, _
                                  ByVal delimiter As String, _
                                  ByVal qualifier As String, _
                                  ByVal fileType As FileType, _
                                  ByVal files As FlatFileSchema, _
                                  ByVal getColumNames As Boolean) As FlatFile

        Dim file = Create(filePath, fileType, fileAlias, delimiter, qualifier, files)
        ' HasHeader is forced True even when getColumNames is False. In that case no header is
        ' read, so Header may stay Nothing and the file is returned without columns.
        file.HasHeader = True
        If getColumNames AndAlso System.IO.File.Exists(filePath) Then
            Using sr = New StreamReader(filePath)
                If Not file.LoadHeader(sr) Then Throw New FileFormatException("Failed to load file header.")
            End Using
        End If

        If file.Header Is Nothing Then Return file

        '######### checks needed:
        'header values not empty
        'no duplicate header/column values.  
        Dim columnNumber As Integer = 1
        For Each header As String In file.Header
            'A little validation here needed. If a column name is an empty sting
            'it doesn't contain any parsable value. Return an error for the user here.
            If Replace(header, " ", "") = "" Then
                Throw New FileFormatException("Header of the column(" & columnNumber & ") in the sample file [" & fileAlias & "] is empty.")
            End If
            'If the same column occurs more than once for the same file, make sure we don't add it.
            If file.ColumnExists(header) Then Throw New FileFormatException("Column name [" & header & "] is duplicated in the file [" & file.AliasName & "].")
            file.Columns.Add(New FileColumn(file, header))
            columnNumber += 1
        Next

        Return file
    End Function

#End Region

#Region " Constructors "

    Protected Sub New(ByVal filePath As String, ByVal files As FlatFileSchema)
        ' Passes no alias, so the alias defaults to the file name.
        Me.New(filePath, files, Nothing)
    End Sub

    ''' <summary>
    ''' Create File from Xml definition
    ''' </summary>
    ''' <param name="definition">Xml Definition of the file</param>
    ''' <param name="files">Reference to the FlatFileSchema which uses the file</param>
    ''' <remarks>Property File corectly initiates only if the file is added to the files collection</remarks>
    Protected Sub New(ByVal definition As IXPathNavigable, ByVal files As FlatFileSchema)
        ' Sets the file's Flat File Schema to the parent.  All initial values check
        ' the parent if a default value is not found for a file.
        Datasources = files
        Dim x As XPathNavigator = definition.CreateNavigator()
        ' Non-nullable attributes should fail creation if they are not present.

        If Not String.IsNullOrEmpty(x.GetAttribute("Name", "")) Then
            Name = x.GetAttribute("Name", "")
            ' An empty or missing Path leaves _path Nothing through the setter, so the file
            ' uses the schema path.
            Path = x.GetAttribute("Path", "")
            AliasName = x.GetAttribute("Alias", "")
            ' Only the exact string "True" counts. A missing attribute or "true" gives False.
            ' GetNode writes Boolean.ToString, which gives "True" or "False", so the value
            ' round-trips.
            HasHeader = (x.GetAttribute("HasHeader", "") = "True")
            IsLookup = (x.GetAttribute("Lookup", "") = "True")
            ' No default value for Save To.
            SaveValidTo = x.GetAttribute("SaveTo", "")

            If x.MoveToFirstChild() Then
                Dim node As XPathNavigator
                ' Current column being processed.
                Dim column As FileColumn

                Do
                    Select Case x.Name
                        Case "Columns"
                            Dim columns As XPathNodeIterator = x.SelectChildren("Column", "")
                            For Each node In columns
                                Try
                                    ' FileType is called here from the base constructor, which
                                    ' runs the derived class's override before that class's
                                    ' own constructor body. The override must not depend on
                                    ' fields that the derived constructor sets.
                                    Select Case FileType
                                        Case FileType.Delimited
                                            column = New FileColumn(node, Me)
                                        Case FileType.Fixed
                                            column = New FixedPositionFileColumn(node, Me)
                                        Case Else
                                            column = Nothing
                                    End Select
                                Catch exists As ColumnExistsException
                                    Throw New System.Xml.XmlException("Column name duplication in Xml definition.", exists)
                                End Try
                                AddColumn(column)
                            Next
                        Case "Comment"
                            ' InnerXml keeps any markup inside the comment as part of the
                            ' string.
                            Comment = x.InnerXml
                    End Select
                Loop While x.MoveToNext()
            End If
        Else
            Throw New System.Xml.XmlException("Name attribute is missing in File node of Flat File Schema")
        End If
    End Sub

    ''' <summary>
    ''' Create a FlatFile from filename and path. This is the primary method for creating a file to write new Xml Schema definition.
    ''' </summary>
    ''' <param name="filePath">Full path contains file name.</param>
    ''' <param name="fileAlias">Null or empty for name without path. If null or empty defaults to Use File Name</param>
    Protected Sub New(ByVal filePath As String, _
                      ByVal files As FlatFileSchema, _
                      ByVal fileAlias As String)
        'define the general properties of a file.
        _name = System.IO.Path.GetFileName(filePath)
        ' The alias defaults to the file name including its extension.
        If String.IsNullOrEmpty(fileAlias) Then fileAlias = _name
        'Boolean property - here you better specify this yourself.
        AliasName = fileAlias
        Datasources = files
        ' GetDirectoryName returns no trailing separator. The Path setter adds one, so Path &
        ' Name forms a full path.
        Path = System.IO.Path.GetDirectoryName(filePath)
    End Sub

#End Region

#Region "Xml Defintion Node"

    Public Overridable Function GetNode() As Xml.XmlNode Implements IHasXmlNode.GetNode
        'Create the file node.
        Dim fileNode As Xml.XmlNode = Document.CreateElement("File")
        'Create the columns node
        Dim columnsNode As Xml.XmlNode = Document.CreateElement("Columns")
        'check if the comment is not null or not empty
        If _comment IsNot Nothing AndAlso _comment <> Nothing Then
            Dim commentNode As Xml.XmlNode = Document.CreateElement("Comment")
            fileNode.AppendChild(commentNode)
            commentNode.InnerText = _comment
        End If
        fileNode.AppendChild(columnsNode)

        ' Write the file Alias name
        CustomGeneralFunctions.XmlNodeAppendAttribute(fileNode, "Alias", AliasName)
        ' Write File Name
        If Not String.IsNullOrEmpty(_name) Then CustomGeneralFunctions.XmlNodeAppendAttribute(fileNode, "Name", _name)
        ' Write the Save To path if there is one.
        If Not String.IsNullOrEmpty(_save_to) Then CustomGeneralFunctions.XmlNodeAppendAttribute(fileNode, "SaveTo", _save_to)
        'Write the file's HasHeader property
        CustomGeneralFunctions.XmlNodeAppendAttribute(fileNode, "HasHeader", HasHeader.ToString)
        'write the Lookup property if true
        If _is_lookup Then CustomGeneralFunctions.XmlNodeAppendAttribute(fileNode, "Lookup", "True")
        ' Write the Path attribute if there is one.
        If _path IsNot Nothing Then CustomGeneralFunctions.XmlNodeAppendAttribute(fileNode, "Path", _path)
        ' Write all column attributes with the node tag of column
        Dim column As DataColumn
        For Each column In Columns
            columnsNode.AppendChild(column.GetNode)
        Next
        Return fileNode
    End Function

#End Region

#Region " Read File "

    ''' <summary>
    ''' Without a header this returns True and reads nothing. With a header, a Nothing reader
    ''' gives False, and an empty stream falls through to the function's default result, False.
    ''' </summary>
    Public Function LoadHeader(ByVal streamReader As StreamReader) As Boolean
        If HasHeader Then
            If streamReader Is Nothing Then Return False
            If HasHeader AndAlso Not streamReader.EndOfStream Then
                Dim column As DataColumn
                Dim header As String = streamReader.ReadLine
                SetHeader(SplitLine(header))
                For index As Integer = 0 To MyBase.Header.Count - 1
                    MyBase.Header(index) = Trim(MyBase.Header(index))
                Next
                If Not Header Is Nothing Then
                    For Each column In ColumnsToLoad
                        Try
                            'Bi-Directional reference. Adds column index to all BaseColumns refering to a base file.
                            If Not column.SetIndexes() Then Return False
                        Catch exists As FileFormatException
                            logger.LogError("Column " & column.FullName & " was not found", "LoadHeader")
                            Return False
                        End Try
                    Next
                    Return True
                End If
                Return False
            End If
        Else
            Return True
        End If
    End Function

    Private Function GetFullPath() As String
        ' A path set on the file always ends in "\" through the Path getter, so "C:\in\" &
        ' "a.csv" gives "C:\in\a.csv".
        Return GetFullPath(Path & _name)
    End Function

    Public Shared Function GetFileAlias(ByVal fullColumnName As String) As String
        ' Like "*.*" requires a dot. The text before the first dot is returned without
        ' brackets: "[Sales].[Amount]" and "Sales.Amount" both give "Sales", and "Amount"
        ' gives Nothing.
        If fullColumnName Like "*.*" Then Return Left(fullColumnName, InStr(fullColumnName, ".") - 1).Replace("[", "").Replace("]", "")
        Return Nothing
    End Function

    Public Function GetFullPath(ByVal pathExpression As String) As String
        ' The expression is evaluated against this file before Datasources resolves the
        ' result.
        Return Datasources.UnrootPath(ReplaceExpression.Evaluate(pathExpression, New EvaluateFlatFileExpression(Me)))
    End Function

#Region " Load Methods "

    Public Overrides Function Load(ByVal wait As AutoResetEvent) As Boolean
        _stopProcess = wait
        OnLoading(New System.EventArgs)
        Dim column As DataColumn
        Dim line As String
        Dim filePath As String = GetFullPath()

        If Not File.Exists(filePath) Then
            logger.LogError("File not found for the load: ", filePath, "FlatFile.Load")
            Return False
        End If

        Dim streamReader As System.IO.StreamReader = Nothing
        Try
            streamReader = New System.IO.StreamReader(filePath)
            If Not LoadHeader(streamReader) Then
                streamReader.Close()
                logger.LogError("Could not load the header of the file: " & AliasName & ".", "FlatFile.Load")
                Return False
            End If
            ' Every column to load must have a position in the file once the header is read. A
            ' negative index stops the load before any rows are read.
            For Each column In ColumnsToLoad
                If column.IndexInFile < 0 Then
                    streamReader.Close()
                    Throw New ColumnNameException("Column index is not defined in file. Please check column names in the XML Schema definition.", column)
                End If
            Next
            ' Reset runs after LoadHeader has consumed the header line, so the loop below
            ' reads only data lines into an empty table.
            Reset()
            ColumnsToLoadSort()
            Do Until streamReader.EndOfStream
                line = streamReader.ReadLine
                AddLine(line)
                ' Checked after each line. A stop request throws InterruptedException, and
                ' Finally still closes the reader.
                Interrupted()
            Loop
        Finally
            If streamReader IsNot Nothing Then
                streamReader.Close()
            End If
        End Try
        Dim columnIndex As Integer = 0
        ' Column.Index is renumbered 0, 1, 2 in ColumnsToLoad order after the sort. This is
        ' the value's position in the rows built by AddLine, which walks the same list.
        ' IndexInFile stays the position in the raw line. For example, a column at file
        ' position 5 that is loaded second gets Index 1.
        For Each column In ColumnsToLoad
            column.Index = columnIndex
            columnIndex += 1
        Next
        OnLoaded(New System.EventArgs)
        Return True
    End Function

    Friend Overrides Function ReplaceLine(ByVal line As String, ByVal row As Integer) As String
        Dim action As RowAction
        Dim lineValues As String() = SplitLine(line)

        ' Replacements go to each value's position in the file, not its loaded index. JoinLine
        ' therefore rebuilds the line in the original layout with only the targeted values
        ' changed.
        For Each action In Actions(row)
            If action.Type = EnumActionType.Replace Then
                'When we replace only one value, we only have one column in the Column collection, at index zero. 
                lineValues(DirectCast(action.Column, FileColumn).IndexInFile) = DirectCast(action, ReplaceRow).Replacement
            ElseIf action.Type = EnumActionType.Merge Then
                Dim myMergeAction As MergeRows = DirectCast(action, MergeRows)
                Dim replacementRow As DuplicateRecordsCollection = myMergeAction(row)
                Dim replacementValue As Replacement
                For Each replacementValue In replacementRow.Replacements
                    lineValues(DirectCast(replacementValue.Column, FileColumn).IndexInFile) = replacementValue.Value
                Next
            End If
        Next
        Return JoinLine(lineValues)
    End Function

    Private Sub WriteValidLine(ByVal line As String)
        ' Writes nothing when no output stream is open.
        If _valid_stream IsNot Nothing Then _valid_stream.WriteLine(line)
    End Sub

    ''' <summary>
    ''' If you don't need to run any cheks on the file, you can copy it to SaveTo location
    ''' </summary>
    Public Function CopyOriginalFile() As Boolean
        Dim destinationPath As String = GetFullPath(_save_to)
        ' An empty destination means there is nothing to copy, and this counts as success. The
        ' copy overwrites an existing target. Only IOException is caught.
        If String.IsNullOrEmpty(destinationPath) Then Return True
        Try
            File.Copy(GetFullPath(), destinationPath, True)
        Catch e As IOException
            logger.LogError("Failed to copy file: """ & Path & _name & """ to: """ & destinationPath & """", "CopyOriginalFile")
            Return False
        End Try
        Return True
    End Function

    Public Function SaveValid() As Boolean
        ' Lookup files supply values to other files and never produce an output file.
        If _is_lookup Then Return True 'Don't save valid for lookup files.

        'Make sure we can write to the output file.
        Dim valid_path As String = GetFullPath(_save_to)
        If String.IsNullOrEmpty(valid_path) Then Return True
        ' An existing output file is never overwritten here. The check happens before the
        ' fallback to CopyOriginalFile, which would overwrite.
        If File.Exists(valid_path) Then
            logger.LogError("File alredy exists: " & valid_path, "SaveValid")
            Return False
        Else
            Dim save_to_path As String = System.IO.Path.GetDirectoryName(valid_path)
            If Not String.IsNullOrEmpty(save_to_path) Then
                If Not Directory.Exists(save_to_path) Then
                    Try
                        Directory.CreateDirectory(save_to_path)
                    Catch e As IOException
                        logger.LogError("Could not create folder: " & save_to_path, "FlatFile.SaveValid")
                        Return False
                    End Try
                End If
            End If
        End If
        ' With no recorded actions every line is valid, so the source file is copied byte for
        ' byte instead of being rewritten line by line.
        If Not HasActions Then Return CopyOriginalFile()
        Dim current_row As Integer = 0
        Dim streamReader As StreamReader
        Dim line As String
        Try
            _valid_stream = New StreamWriter(valid_path)
            streamReader = New StreamReader(GetFullPath())
        Catch e As IOException
            If _valid_stream IsNot Nothing Then _valid_stream.Close()
            logger.LogError("Failed to save valide records.", e)
            Return False
        End Try
        Try
            ' The header line is copied unchanged and is not counted in current_row, so row 0
            ' is the first data line.
            If HasHeader AndAlso Not streamReader.EndOfStream Then
                line = streamReader.ReadLine()
                WriteValidLine(line)
            End If
            ' current_row is zero-based and counts data lines after the header. Lines are
            ' written only while Actions holds an entry for that row index.
            Do While Not streamReader.EndOfStream AndAlso Actions.Count > current_row
                line = streamReader.ReadLine
                SaveLine(line, current_row)
                current_row += 1
                Interrupted()
            Loop
            Return True
        Finally
            If _valid_stream IsNot Nothing Then _valid_stream.Close()
            If streamReader IsNot Nothing Then streamReader.Close()
            ' Runs even when Interrupted throws, so actions from this run never carry over
            ' into the next RunChecks.
            If HasActions Then ClearActions()
        End Try
    End Function

    Public Sub WriteHeader(ByVal stream As StreamWriter)
        If Not HasHeader Then Return
        Dim line As String = JoinLine(Header)
        If stream IsNot Nothing Then stream.WriteLine(line)
    End Sub

    ''' <summary>
    ''' Replace or Remove a value.
    ''' </summary>
    ''' <remarks>The row parameter is zero based.</remarks>
    Private Function SaveLine(ByVal line As String, ByVal row As Integer) As Boolean
        Dim lineWritten As Boolean
        ' row is zero-based and matches the index used by Actions.
        If MyBase.HasActions(row) Then
            SortActions(row)
            Dim action As RowAction
            Dim lastAction As RowAction = Nothing
            For Each action In Actions(row)
                ' A Nothing action ends the row: the original line is written once and the
                ' remaining actions for that row are ignored.
                If action Is Nothing Then
                    'DuplicateValue does not remove a column. It just returns null. In this case we just write the original line.
                    WriteValidLine(line)
                    Return True
                Else
                    ' Skips the same action instance when it appears twice in a row after
                    ' SortActions. Only the first distinct action is given the output stream.
                    ' Later actions receive only the line.
                    If lastAction IsNot action Then
                        If Not lineWritten Then
                            action.Write(_valid_stream, line, row)
                            lineWritten = True
                        End If
                        action.Write(line)
                    End If
                    lastAction = action
                End If
            Next
            Return True
        Else
            WriteValidLine(line)
            Return True
        End If
    End Function

#End Region

    Protected Sub Interrupted()
        ' WaitOne(0) polls without blocking. Because the event is an AutoResetEvent, a
        ' successful poll also resets it, so one stop signal is consumed by the first check
        ' that sees it. _stopProcess is set only by Load, so this must not run before Load.
        If _stopProcess.WaitOne(0, False) Then Throw New InterruptedException("Process was interupted during validation of file: " & Name & ".")
    End Sub

#End Region

    Public Property Lookup() As Boolean
        Get
            Return _is_lookup
        End Get
        Set(ByVal value As Boolean)
            _is_lookup = value
        End Set
    End Property

    Public Property SaveValidTo() As String
        Get
            Return _save_to
        End Get
        Set(ByVal value As String)
            _save_to = value
        End Set
    End Property

#Region " Load Links "

    Private Function LoadLinkColumns(ByVal wait As AutoResetEvent) As Boolean
        'create a link object for each file that must be linked
        'for a collection of files that must be linked you must create a RelatedFiles object
        '    ### links the File using a related file as primary link type   ###
        'Load the collection of files that should be linked to the current file
        'call link.load() for each related file
        'after load all related files linked 
        If Links Is Nothing Then Return True 'If links is empty, return true.
        Dim link As FileLink
        For Each link In Links
            ' Every link is loaded with the same stop event. The first failure ends loading
            ' and is logged with both aliases.
            If Not link.Load(wait) Then
                logger.LogError("Link was not loaded for files: " & link.File.AliasName & "<->" & link.Lookup.AliasName, "LoadLinkColumns")
                Return False
            End If
        Next
        Return True
    End Function

    Public Function AddLink(ByVal link As FileLink) As Boolean
        ' Only a link whose FileName equals this file's alias is added. Any other link returns
        ' False without error.
        If link.FileName = AliasName Then
            If Links Is Nothing Then Throw New ArgumentException("Link object should not be nothing.", "link")
            Links.Add(link)
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region " Read and validate "

#Region " Read File "


    Private Function AddLine(ByVal line As String) As Boolean
        'Adds every line that has been read to the table
        Dim column As DataColumn
        Dim lineValues As String() = SplitLine(line)
        Dim row As New List(Of String)
        Dim lineValue As String
        For Each column In ColumnsToLoad
            Try
                'The column index is the index in the file.
                lineValue = lineValues(column.IndexInFile)
            Catch e As IndexOutOfRangeException
                ' A line with fewer values than a loaded column's IndexInFile is reported
                ' against the row being added, one past the rows already in the table.
                Throw New FileFormatException("Column index is out of range: " & column.FullName & ".", Me, RowInFile(Me.Rows + 1), e)
            End Try
            row.Add(lineValue)
        Next
        AddRow(row)
        Return True
    End Function

#End Region


    Public ReadOnly Property Exists() As Boolean
        Get
            Return File.Exists(GetFullPath())
        End Get
    End Property
    ''' <summary>
    ''' Searches for a column in a collection of columns. We find it by index.
    ''' </summary>
    Public Shared Function FindColumn(ByVal column As ICollection(Of DataColumn), ByVal index As Integer) As DataColumn
        ' Matches on the loaded-row Index, not IndexInFile. The first match wins, and a
        ' Nothing collection gives Nothing.
        If column Is Nothing Then Return Nothing
        Dim col As DataColumn
        For Each col In column
            If col.Index = index Then Return col
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Validated is raised with False when the file's checks fail.
    ''' </summary>
    Public Function RunChecks(ByVal wait As AutoResetEvent) As Boolean
        RunChecks = CheckFile(wait)
        If Not RunChecks Then OnValidated(New FileValidatedEventArgs(False))
    End Function

    Private Function CheckFile(ByVal wait As AutoResetEvent) As Boolean
        'Ensure that settings whether to do not run checks for the file 
        'and to export valid records are not conflicting.
        If _is_lookup Then Return True
        ClearErrors()

        'If file contains actions from a previous check delete them
        If Actions IsNot Nothing Then ClearActions()

        'Load columns in the file one by one and create a new collection.
        Try
            ' OrElse skips loading links when the file itself failed to load.
            If Not Load(wait) OrElse Not LoadLinkColumns(wait) Then
                logger.LogError("File [" & AliasName & "] was not loaded. See previous message for details", "RunChecks")
                Return False
            End If
        Catch e As FileFormatException
            logger.LogError("Failed to load the file due to wrong line format.", e)
            Return False
        Catch e As IOException
            logger.LogError("Failed to load the file due to IO error.", e)
            Return False
        Catch e As Exception
            logger.LogError("Failed to load the file due to execution error.", e)
            Return False
        End Try

        _sorted_checks = New List(Of GeneralChecker)
        OnValidating(New EventArgs)

        Dim c As DataColumn
        Dim r As GeneralChecker
        For Each c In Columns
            For Each r In c.Checks
                _sorted_checks.Add(r)
            Next
        Next

        ' Checks from all columns run in the order given by GeneralChecker's comparison, not
        ' in column order.
        _sorted_checks.Sort()

        For Each r In _sorted_checks
            Try
                r.RunChecks(_stopProcess)
            Catch e As InterruptedException
                logger.LogError("Data validation has been stoped by user.", e)
                Return False
            Catch e As IOException
                logger.LogError("Data validation stopped on column: [" & r.Column.FullName & "] due to IO error", "RunChecks")
                Return False
            Catch e As XmlException
                logger.LogError("Data validation stopped on column: " & r.Column.FullName & "] due to error in XML Schema processing", "RunChecks")
                Return False
            Catch e As Exception
                logger.LogError("Data validation stopped on column: " & r.Column.FullName, e)
                Return False
            End Try
        Next

        For Each r In _sorted_checks
            ' Unique checkers finish only after every check has run. CType requires both
            ' unique rule types to be UniqueChecker, otherwise an InvalidCastException is
            ' thrown.
            If (r.Type = DataRuleType.Unique) OrElse (r.Type = DataRuleType.MultipleColumnUnique) Then
                Dim unique As UniqueChecker = CType(r, UniqueChecker)
                unique.AfterProcess()
            End If
        Next

        ' Flush ends by closing the valid-record stream. SaveValid then opens a new one for
        ' the output file.
        Flush()

        ' A failed save is logged but RunChecks still returns True. OnValidated is not raised
        ' in that case.
        If Not SaveValid() Then
            logger.LogError("File [" & AliasName & "] was not saved. See previous message for details", "RunChecks")
            Return True
        End If

        ' Raise the file validated event when processing finished.
        OnValidated(New FileValidatedEventArgs(True))
        Return True
    End Function

    Public Overrides Sub Flush()
        MyBase.Flush()
        ' Flush links follows.
        Dim link As FileLink
        For Each link In Links
            link.Flush()
        Next
        Close()
    End Sub

    Public Sub Close()
        If _valid_stream IsNot Nothing Then _valid_stream.Close()
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' File Name - with Extension
    ''' </summary>
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    ''' <summary>
    ''' File Path - uses Base File Path if Nothing.
    ''' </summary>
    Public Property Path() As String
        Get
            ' An unset path falls back to the schema path, or to Nothing when there is no
            ' schema.
            If String.IsNullOrEmpty(_path) Then
                If Not Me.Datasources Is Nothing Then
                    Return Datasources.Path
                Else
                    Return Nothing
                End If
            Else
                ' The getter adds the trailing "\" to the stored field itself.
                If Microsoft.VisualBasic.Right(_path, 1) <> "\" Then
                    _path += "\"
                End If
                Return _path
            End If
        End Get
        Set(ByVal Value As String)
            ' Nothing or "" clears the file's own path, so the schema path is used.
            If String.IsNullOrEmpty(Value) Then
                'Specify the path only if different from the schema base path.
                _path = Nothing
                Exit Property
            Else
                ' "C:\in" is stored as "C:\in\".
                If Microsoft.VisualBasic.Right(Value, 1) <> "\" Then Value += "\"
            End If
            If _path <> "" Then
                If _path = "\" Then
                    _path = Value
                ElseIf Not _path Is Nothing Then
                    If Not Datasources Is Nothing Then
                        If Value = Datasources.Path Then
                            _path = Nothing
                        Else
                            _path = Value
                        End If
                    Else
                        _path = Value
                    End If
                End If
            Else
                _path = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' User Comments for the file from Xml Schema
    ''' </summary>
    Public Property Comment() As String
        Get
            Return _comment
        End Get
        Set(ByVal Value As String)
            _comment = Value
        End Set
    End Property

    Default Public Shadows ReadOnly Property Column(ByVal name As String) As FileColumn
        Get
            Dim col As FileColumn
            For Each col In Columns
                ' The lookup ignores case through UCase. It returns the first match, or
                ' Nothing when there is none.
                If UCase(col.Name) = UCase(name) Then Return col
            Next
            Return Nothing
        End Get
    End Property

    'use only in for each i = 1 to i<colleciton.count statement
    'otherwise use for each statetement in for each statement
    Default Public Shadows ReadOnly Property Column(ByVal index As Integer) As DataColumn
        Get
            Return MyBase.Column(index)
        End Get
    End Property

#End Region

#Region " Methods "

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return TypeOf obj Is FlatFile AndAlso Me = CType(obj, FlatFile)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return MyBase.GetHashCode
    End Function

#End Region

#Region " IDisposable Support "
    ' This code added by Visual Studio to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only _valid_stream is released, and only on an explicit Dispose. disposedValue is
        ' set on every call, so a second call does nothing.
        If Not Me.disposedValue Then
            If disposing Then
                If Not _valid_stream Is Nothing Then
                    _valid_stream.Dispose()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
