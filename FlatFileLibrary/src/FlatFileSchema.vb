' Holds a set of flat-file definitions read from an XML definition file and runs their checks on a
' thread-pool worker. LoadDefinition reads the root element's attributes and its File, Link,
' Connection and Template children, attaches each link to its file, then initiates every file;
' GetNode rebuilds an XmlDocument from the same state so that Save can write it back. RunChecks
' queues a worker that checks each file in turn and stops at the first failure. The worker then
' writes the collected data errors through SaveLog, closes connections and raises Validated. The
' AutoResetEvent handed back to the caller is shared with the files' checks and with SaveLog as a
' stop signal, and relative paths from the definition are resolved against the definition file's
' folder.
Imports System.Threading
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports System.ComponentModel

Imports FlatFileLibrary.ReplaceExpression

<System.Xml.Serialization.XmlRootAttribute("Files", IsNullable:=False)> _
Public Class FlatFileSchema
    Implements IHasXmlNode

    'Runs a "validation" check 
    Private _document As XmlDocument
    ''' <summary>
    ''' Stop signal for the current run: assigned by RunChecks(wait), passed to each file's
    ''' RunChecks and polled by SaveLog; Nothing until the first run.
    ''' </summary>
    Private _stopProcess As AutoResetEvent

    Private _file_links As List(Of FileLink)
    Private _xml_file_name As String
    ''' <summary>
    ''' Cleared by RunChecks() as soon as a run is queued, not when the run ends.
    ''' </summary>
    Private _first_execution As Boolean = True
    Private _exec_start As DateTime
    Private _exec_end As DateTime
    ''' <summary>
    ''' True only when the loaded definition had a Path attribute; GetNode writes Path back only
    ''' then, so a folder filled in by default is not saved into the file.
    ''' </summary>
    Private _has_path As Boolean
    Private _schema_name As String
    Private _execution_log_text As String
    Public Event FileValidating As EventHandler
    Public Event FileValidated As EventHandler(Of FileValidatedEventArgs)
    Public Event FileLoading As EventHandler
    Public Event FileLoaded As EventHandler
    Public Event ColumnValidating As EventHandler
    Public Event Validated As EventHandler(Of SchemaValidatedEventArgs)
    Public Event ColumnValidated As EventHandler(Of ColumnValidatedEventArgs)
    Public Event RuleEvaluated As EventHandler(Of EvaluatedEventArgs)
    Private _path As String
    Private _error_log_path As String
    Private _execution_log_path As String

    ''' <summary>
    ''' Matched exactly by the TransformationLocation setter to pick the Online location.
    ''' </summary>
    Private _xsl_transform_online_folder As String = "http://www.schemas.example/schema/file-set.xslt"
    Private _xsl_transform_custom_folder As String

    Private _xsl_transform_location As XsltLocation

    Private _external_connections As ConnectionCollection
    Private _query_templates As TemplateCollection

    Private _files As List(Of FlatFile)

    Public Property Path() As String
        Get
            Return _path
        End Get
        Set(ByVal value As String)
            _path = value
        End Set
    End Property

    Public Property ExecutionLog() As String
        Get
            Return _execution_log_path
        End Get
        Set(ByVal value As String)
            _execution_log_path = value
        End Set
    End Property

    Public ReadOnly Property Templates() As TemplateCollection
        Get
            Return _query_templates
        End Get
    End Property

    ''' <summary>
    ''' Position in load or AddFile order; an out-of-range index throws from the list.
    ''' </summary>
    Default Public ReadOnly Property File(ByVal index As Integer) As FlatFile
        Get
            Return _files(index)
        End Get
    End Property

    Default Public ReadOnly Property File(ByVal aliasName As String) As FlatFile
        Get
            ' Linear search that returns the first file whose alias matches, so a later file with
            ' the same alias is never reached; no match gives Nothing.
            For Each item As FlatFile In _files
                If item.AliasName = aliasName Then
                    Return item
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public Property DataErrorsLog() As String
        Get
            Return _error_log_path
        End Get
        Set(ByVal value As String)
            _error_log_path = value
        End Set
    End Property

    Public Property FirstExecution() As Boolean
        Get
            Return _first_execution
        End Get
        Set(ByVal value As Boolean)
            _first_execution = value
        End Set
    End Property

    Public ReadOnly Property ExecutionErrorText() As String
        Get
            Return _execution_log_text
        End Get
    End Property

    Public ReadOnly Property Links() As ICollection(Of FileLink)
        Get
            Return _file_links
        End Get
    End Property

    ''' <summary>
    ''' Every collection starts empty and the stylesheet location defaults to Home, so a new
    ''' schema's GetNode points at the copy under the application folder.
    ''' </summary>
    Public Sub New()
        ConditionDateFormat.Initiate()
        _document = New XmlDocument()
        _files = New List(Of FlatFile)
        _file_links = New List(Of FileLink)
        _external_connections = New ConnectionCollection(Me)
        _query_templates = New TemplateCollection(Me)
        _xsl_transform_location = XsltLocation.Home
    End Sub

    Public Sub New(ByVal xmlFilePath As String)
        Me.New()
        ' The whole load runs in the constructor, so any load or initiate error throws from New.
        LoadDefinition(xmlFilePath)
    End Sub

    Public ReadOnly Property Files() As IEnumerable(Of FlatFile)
        <DebuggerStepThrough()> _
        Get
            Return _files
        End Get
    End Property

    ''' <summary>
    ''' The getter adds a suffix, so setting "Orders" reads back as "Orders - Flat File Schema";
    ''' with no name it falls back to the definition file path, then to "New Schema".
    ''' </summary>
    Public Property SchemaName() As String
        <DebuggerStepThrough()> _
        Get
            If Not String.IsNullOrEmpty(_schema_name) Then
                Return _schema_name & " - Flat File Schema"
            ElseIf Not String.IsNullOrEmpty(_xml_file_name) Then
                Return _xml_file_name & " - Flat File Schema"
            Else
                Return "New Schema"
            End If
        End Get
        Set(ByVal value As String)
            _schema_name = value
        End Set
    End Property

    Public ReadOnly Property Start() As DateTime
        <DebuggerStepThrough()> _
        Get
            Return _exec_start
        End Get
    End Property

    ''' <summary>
    ''' Before any run both times are DateTime defaults, so this returns a zero TimeSpan (Nothing
    ''' for a structure). _exec_end is set only when a run completes without failure.
    ''' </summary>
    Public ReadOnly Property ExecutionTime() As TimeSpan
        <DebuggerStepThrough()> _
        Get
            If _exec_end = _exec_start Then
                Return Nothing
            Else
                Return _exec_end - _exec_start
            End If
        End Get
    End Property

    ''' <summary>
    ''' Set True by each DefinitionIsValid call; only ValidationCallBack changes it, always to False.
    ''' </summary>
    Private m_success As Boolean = True
    ' Display any warnings or errors.
    Private Sub ValidationCallBack(ByVal sender As Object, ByVal args As System.Xml.Schema.ValidationEventArgs)
        m_success = False
        ' A message box is shown for every warning or error, and the read blocks until it is
        ' dismissed.
        MsgBox("Validation error: " & args.Message)
    End Sub

    ''' <summary>
    ''' Reads the whole file through a schema-validating reader. Because ReportValidationWarnings is
    ''' set, warnings reach the callback and make the result False just as errors do. Malformed XML
    ''' throws from Read instead of returning False; the Finally block still closes both readers.
    ''' </summary>
    Public Function DefinitionIsValid(ByVal xmlFile As String) As Boolean
        m_success = True
        Dim txtreader As XmlTextReader = New XmlTextReader(xmlFile)
        ' Disables external resource resolution, so DTDs and external entities are not fetched.
        txtreader.XmlResolver = Nothing
        Dim settings As XmlReaderSettings = New XmlReaderSettings()
        With settings
            ' Set the validation event handler
            .ValidationType = ValidationType.Schema
            .ValidationFlags = (XmlSchemaValidationFlags.ReportValidationWarnings _
                                Or XmlSchemaValidationFlags.AllowXmlAttributes)
            AddHandler .ValidationEventHandler, AddressOf ValidationCallBack
        End With
        settings.ValidationType = ValidationType.Schema
        ' Create the XmlReader object.
        Dim xmlDoc As XmlReader = XmlReader.Create(txtreader, settings)
        ' Parse the file.
        Try
            Do While xmlDoc.Read()
            Loop
        Finally
            xmlDoc.Close()
            txtreader.Close()
        End Try
        Return m_success
    End Function

    Public ReadOnly Property HasSchemaPath() As Boolean
        <DebuggerStepThrough()> _
        Get
            Return Not String.IsNullOrEmpty(_xml_file_name)
        End Get
    End Property

    ''' <summary>
    ''' Resolves paths against the schema file's folder. "data\a.txt" becomes "&lt;schema
    ''' folder&gt;\data\a.txt", and "a.txt" becomes "&lt;schema folder&gt;\a.txt". A path with a
    ''' drive ("C:\x\a.txt") or starting with "\\" is returned unchanged, and so is one starting
    ''' with "/" but for its backslashes, which become "/". A resolved path takes the system's
    ''' separator. Null or empty input gives Nothing.
    ''' </summary>
    Public Function UnrootPath(ByVal path As String) As String
        If String.IsNullOrEmpty(path) Then Return Nothing
        If Left(path, 1) = "/" Then Return path.Replace("\"c, "/"c)
        ' A relative path that contains a backslash and no drive, such as "data\a.txt", gets a
        ' leading "\" here, so the next test treats it like a folder-relative path.
        If path Like "*\*" And Not Left(path, 1) = "\" AndAlso Not path Like "*:\*" Then path = "\" & path
        ' In VB And binds tighter than OrElse, so this reads as (one leading backslash and not
        ' UNC) OrElse (a bare file name). A path such as "\x\a.txt" is therefore put under the
        ' schema folder rather than the drive root.
        If Left(path, 1) = "\" And Not Left(path, 2) = "\\" OrElse
            IO.Path.GetFileName(path) = path Then
            If Not Left(path, 1) = "\" Then path = "\" & path
            ' Uses SchemaPath, so it relies on a definition having been loaded or saved; the
            ' folder keeps no trailing separator, which is why a leading "\" is ensured first.
            path = (IO.Path.GetDirectoryName(SchemaPath) & path).Replace("\"c, IO.Path.DirectorySeparatorChar)
        End If
        Return path
    End Function

    Public Function GetFullPath(ByVal path As String) As String
        ' Expressions in the path are replaced first, with this schema as context, and the result
        ' is then resolved against the schema folder. RunChecks uses it for both log paths.
        Return UnrootPath(ReplaceExpression.Evaluate(path, New EvaluateFileSetExpression(Me)))
    End Function

    Public ReadOnly Property SchemaPath() As String
        <DebuggerStepThrough()> _
        Get
            Return _xml_file_name
        End Get
    End Property

    ''' <summary>
    ''' Returns False without writing when the schema has no file path. Otherwise GetNode rebuilds
    ''' Document from the current state before saving, so edits made after loading are written. XML
    ''' and IO failures are rethrown wrapped with the original as inner exception.
    ''' </summary>
    Public Function Save() As Boolean
        Try
            If Not HasSchemaPath Then Return False
            GetNode()
            Document.Save(_xml_file_name)
        Catch xmlex As XmlException
            Throw New XmlException("Could not save schema due to errors in schema.", xmlex)
        Catch ioex As IO.IOException
            Throw New IO.IOException("Failed to save schema due to IO error.", ioex)
        End Try
        Return True
    End Function

    Public Function Save(ByVal saveAs As String) As Boolean
        ' The new path is kept even if the save fails, so later relative paths resolve against the
        ' new folder.
        _xml_file_name = saveAs
        Return Save()
    End Function

    Public Sub LoadDefinition(ByVal filePath As String)
        ' Made absolute, so that paths resolved against the schema folder do not depend on the
        ' working folder.
        filePath = IO.Path.GetFullPath(filePath)
        _xml_file_name = filePath
        Dim xmlDoc As New XmlDocument
        ' No external resolution while loading, as in DefinitionIsValid.
        xmlDoc.XmlResolver = Nothing
        Try
            xmlDoc.Load(filePath)
        Catch xmlex As XmlException
            ' The error is logged and the original exception rethrown; _xml_file_name has already
            ' been set to the new path at this point.
            logger.LogError("Failed to load definition due to XML error.", xmlex)
            Throw
        Catch ioex As IO.IOException
            logger.LogError("Failed to load definition due to IO error.", ioex)
            Throw
        End Try

        ' The definition must carry an xml-stylesheet processing instruction; its href picks the
        ' stylesheet location.
        Dim xmlInstruction As XmlProcessingInstruction = _
            DirectCast( _
            xmlDoc.SelectSingleNode("/processing-instruction(""xml-stylesheet"")"), _
            XmlProcessingInstruction _
            )

        ' InStr is 1-based, and +6 skips "href='" to the first character of the value. For
        ' "type='text/xsl' href='a.xslt'", "href" is at 17, so the start is 23, the closing quote
        ' is at 29 and the length 6 gives "a.xslt". The value must be in single quotes, the form
        ' GetNode writes.
        Dim hrefStartIndex As Integer = InStr(xmlInstruction.Value, "href") + 6
        Dim hrefEndIndex As Integer = InStr(hrefStartIndex, xmlInstruction.Value, "'")
        Dim hrefValueLength As Integer = hrefEndIndex - hrefStartIndex
        TransformationLocation = Mid(xmlInstruction.Value, hrefStartIndex, hrefValueLength)

        Dim defNode As XmlNode = xmlDoc.DocumentElement
        If defNode.Attributes("Path") IsNot Nothing Then
            _path = defNode.Attributes("Path").Value
            _has_path = True
        Else
            ' Without a Path attribute the folder of the definition file is used, with a trailing
            ' backslash.
            _path = IO.Path.GetDirectoryName(filePath) & "\"
            _has_path = False
        End If
        If defNode.Attributes("Name") IsNot Nothing Then
            _schema_name = defNode.Attributes("Name").Value
        End If
        ' A missing log attribute clears the value, so nothing from an earlier definition survives
        ' a reload.
        If defNode.Attributes("ErrorLog") IsNot Nothing Then
            _error_log_path = defNode.Attributes("ErrorLog").Value
        Else
            _error_log_path = Nothing
        End If
        If defNode.Attributes("ExecutionLog") IsNot Nothing Then
            _execution_log_path = defNode.Attributes("ExecutionLog").Value
        Else
            _execution_log_path = Nothing
        End If

        ' A definition loaded again replaces the one held.
        _files.Clear()
        _file_links.Clear()
        _external_connections = New ConnectionCollection(Me)
        _query_templates = New TemplateCollection(Me)
        ' Children are handled in document order. AddLink only attaches a link to files already
        ' added, so a Link element attaches only to a File that comes before it; GetNode writes
        ' links after files, which keeps a saved schema in that order.
        For Each element As XmlNode In defNode
            Select Case element.LocalName
                Case "File"
                    Dim newFile As FlatFile = FlatFile.Create(element, Me)
                    AddFile(newFile)
                Case "Link"
                    AddLink(New FileLink(element, Me))
                Case "Connection"
                    _external_connections.Add(element)
                Case "Template"
                    _query_templates.Add(New Template(element))
            End Select
        Next

        ' Initiate runs only after every file, link, connection and template is in place, so a
        ' file can refer to others defined after it. The first failure throws and leaves the later
        ' files uninitiated.
        For Each xmlFile As FlatFile In Files
            If Not xmlFile.Initiate() Then
                Throw New XmlException("Failed to load initiate objects for Xml Schema.")
            End If
        Next
    End Sub


    Public ReadOnly Property Connections() As ConnectionCollection
        Get
            Return _external_connections
        End Get
    End Property

#Region " Event routers and evaluators "
    ''' <summary>
    ''' These Friend routers re-raise file-level events from the schema. AddFile wires the four file
    ''' events; the column and rule routers are raised by whatever code calls them.
    ''' </summary>
    Friend Sub onFileLoading(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent FileLoading(sender, e)
    End Sub

    Friend Sub onFileLoaded(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent FileLoaded(sender, e)
    End Sub

    Friend Sub onFileValidating(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent FileValidating(sender, e)
    End Sub

    Friend Sub onFileValidated(ByVal sender As Object, ByVal e As FileValidatedEventArgs)
        RaiseEvent FileValidated(sender, e)
    End Sub

    Friend Sub OnRuleEvaluated(ByVal sender As Object, ByVal e As EvaluatedEventArgs)
        RaiseEvent RuleEvaluated(sender, e)
    End Sub
    Friend Sub OnColumnValidating(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent ColumnValidating(sender, e)
    End Sub
    Friend Sub OnColumnValidated(ByVal sender As Object, ByVal e As ColumnValidatedEventArgs)
        RaiseEvent ColumnValidated(sender, e)
    End Sub

#End Region

    ''' <summary>
    ''' The link is always added to the schema's list, and also to every file whose alias equals the
    ''' link's FileName. No file matches when the alias is absent, so the link then lives only in
    ''' the schema list.
    ''' </summary>
    Public Function AddLink(ByVal link As FileLink) As Boolean
        If _file_links Is Nothing Then
            _file_links = New List(Of FileLink)
        End If
        _file_links.Add(link)
        For Each file As FlatFile In _files
            If file.AliasName = link.FileName Then
                file.AddLink(link)
            End If
        Next
    End Function

    Public Property TransformationLocationType As XsltLocation
        Get
            Return _xsl_transform_location
        End Get
        Set(ByVal value As XsltLocation)
            _xsl_transform_location = value
        End Set
    End Property

    ''' <summary>
    ''' The getter turns the stored location type back into a path: the online address, the Styles
    ''' folder under the application folder, or the custom value.
    ''' </summary>
    Public Property TransformationLocation() As String
        Get
            Select Case _xsl_transform_location
                Case XsltLocation.Online
                    Return _xsl_transform_online_folder
                Case XsltLocation.Home
                    Return My.Application.Info.DirectoryPath & "\Styles\file-set.xslt"
                Case XsltLocation.Custom
                    Return _xsl_transform_custom_folder
                Case Else
                    Return Nothing
            End Select
        End Get
        Set(ByVal value As String)
            ' The custom value is cleared first, so it stays set only when the value matches
            ' neither the online address nor the Home path.
            _xsl_transform_custom_folder = Nothing
            Select Case value
                Case _xsl_transform_online_folder
                    _xsl_transform_location = XsltLocation.Online
                Case My.Application.Info.DirectoryPath & "\Styles\file-set.xslt"
                    _xsl_transform_location = XsltLocation.Home
                Case Else
                    _xsl_transform_location = XsltLocation.Custom
                    _xsl_transform_custom_folder = value
            End Select
        End Set
    End Property

    Friend Property Document As XmlDocument
        Get
            Return _document
        End Get
        Set(ByVal value As XmlDocument)
            _document = value
        End Set
    End Property

    Public Function GetNode() As XmlNode Implements IHasXmlNode.GetNode
        ' Each call replaces Document with a fresh one, so earlier output is discarded and Save
        ' writes only the current state.
        Document = New XmlDocument()

        Dim docNode As XmlNode = Document.CreateXmlDeclaration("1.0", "ISO-8859-1", Nothing)
        Document.AppendChild(docNode)
        ' Single quotes around href match the form that LoadDefinition parses when the file is
        ' read back.
        Dim xmlInstruction As XmlProcessingInstruction = Document.CreateProcessingInstruction("xml-stylesheet", "type='text/xsl' href='" &
                                                       TransformationLocation & "'")
        Document.AppendChild(xmlInstruction)
        Dim xmlSchemaNode As XmlNode = Document.CreateElement("Files")
        Document.AppendChild(xmlSchemaNode)
        If _has_path Then
            Dim pathNode As XmlAttribute = Document.CreateAttribute("Path")
            pathNode.Value = _path
            xmlSchemaNode.Attributes.Append(pathNode)
        End If
        ' Empty log paths are left out, so they load back as Nothing.
        If _error_log_path IsNot Nothing AndAlso _error_log_path <> "" Then
            Dim errorLogNode As XmlAttribute = Document.CreateAttribute("ErrorLog")
            errorLogNode.Value = _error_log_path
            xmlSchemaNode.Attributes.Append(errorLogNode)
        End If
        If _execution_log_path IsNot Nothing AndAlso _execution_log_path <> "" Then
            Dim execLogNode As XmlAttribute = Document.CreateAttribute("ExecutionLog")
            execLogNode.Value = _execution_log_path
            xmlSchemaNode.Attributes.Append(execLogNode)
        End If

        ' Connections and templates are written before files, and files before links, which
        ' matches the order LoadDefinition needs to attach links.
        If _external_connections IsNot Nothing Then
            For Each externalConnection As Connection In Connections
                xmlSchemaNode.AppendChild(externalConnection.GetNode)
            Next
        End If

        If _query_templates IsNot Nothing Then
            For Each template As Template In Templates
                xmlSchemaNode.AppendChild(template.GetNode)
            Next
        End If

        If _files IsNot Nothing Then
            For Each file As FlatFile In _files
                xmlSchemaNode.AppendChild(file.GetNode)
            Next
        End If
        If _file_links IsNot Nothing Then
            For Each link As FileLink In _file_links
                xmlSchemaNode.AppendChild(link.GetNode)
            Next
        End If

        Return Document.DocumentElement
    End Function

    ''' <summary>
    ''' Queues the Sub overload below on the thread pool and returns at once with the unsignalled
    ''' event it passes to the worker. The caller can Set the event to ask the run to stop. The
    ''' worker does not Set it when finished; completion is reported through the Validated event.
    ''' </summary>
    Public Function RunChecks() As AutoResetEvent
        Dim runCheck As New WaitCallback(AddressOf Me.RunChecks)
        Dim waitForTask As New AutoResetEvent(False)

        ThreadPool.QueueUserWorkItem( _
            runCheck, _
            waitForTask)
        _first_execution = False

        Return waitForTask
    End Function

    ''' <summary>
    ''' Runs on a pool thread. Each file is checked with the shared stop event, then the data errors
    ''' log is written; the Finally block runs on every path, including both Exit Sub statements.
    ''' </summary>
    Public Sub RunChecks(ByVal wait As Object)
        Dim success As Boolean = True

        _stopProcess = wait
        _exec_start = Now
        logger.StartLogging(SchemaName)
        Try
            'run the check for each defined file and stop at first problem
            For Each file As FlatFile In _files
                ' The first failing file ends the run, and later files are not checked.
                If Not file.RunChecks(_stopProcess) Then
                    success = False
                    'error event occurred
                    _execution_log_text = Nothing
                    ' Rebuilt as one tab-indented line per logged error; the Finally block then
                    ' sets it again from logger.ErrorText.
                    For Each errx As ExecutionErrorDetails In logger.Errors
                        _execution_log_text &= vbTab & errx.Message & vbCrLf
                    Next
                    ' Leaving here still runs Finally, so connections are closed, the execution
                    ' log is saved and Validated is raised with success False; _exec_end is not
                    ' updated.
                    Exit Sub
                End If
            Next

            'all mandator files passed or does not exist

            'save all logged errors
            If Not SaveLog(GetFullPath(_error_log_path)) Then
                success = False
                Exit Sub
            End If
            _exec_end = Now

        Catch ioex As IO.IOException
            logger.LogError(ioex.Message, ioex)
            success = False

        Catch ex As Exception

            logger.LogError("Failed to validate data set due to execution error.", ex)
            success = False
        Finally
            ' Connections are closed whatever the outcome, so a later run starts with them closed.
            For Each connex As Connection In Connections
                If connex IsNot Nothing Then connex.Close()
            Next
            _execution_log_text = logger.ErrorText
            ' Written after the error log, so errors raised while saving it are also included.
            logger.SaveLog(GetFullPath(_execution_log_path))

            RaiseEvent Validated(Me, New SchemaValidatedEventArgs(success))
        End Try
    End Sub

    ''' <summary>
    ''' An empty or missing file name returns True, so a schema without an ErrorLog attribute is not
    ''' treated as a failure.
    ''' </summary>
    Public Function SaveLog(ByVal fileName As String) As Boolean
        If fileName Is Nothing OrElse fileName = "" Then Return True
        ' Creates the target folder if needed; a folder that cannot be created makes the method
        ' return False after logging.
        Dim folder As String = IO.Path.GetDirectoryName(fileName)
        If Not IO.Directory.Exists(folder) Then
            Try
                IO.Directory.CreateDirectory(folder)
            Catch ioex As IO.IOException
                logger.LogError("Failed to create directory: " & folder, ioex)
                Return False
            End Try
        End If
        Dim sw As IO.StreamWriter = Nothing
        Try
            ' Opening the writer overwrites any existing file at that path.
            sw = New IO.StreamWriter(fileName)
        Catch ioex As IO.IOException
            logger.LogError("Failed to save data errors log to the file: " & fileName, ioex)
            Return False
        Catch argx As ArgumentException
            logger.LogError("Failed to save data errors log. File name is wrong: " & fileName, argx)
            Return False
        End Try
        Try
            If Not _files Is Nothing Then
                For Each file As FlatFile In _files
                    If Not file.Errors Is Nothing Then
                        For Each vError As DataError In file.Errors
                            ' One line per data error, row first: row 12 of file "Orders" with
                            ' column "Qty" holding "x" is written as "12", a tab, then "Orders.Qty
                            ' = x".
                            sw.WriteLine(vError.Row & vbTab & file.AliasName & "." & vError.Column.Name & " = " & vError.Value)
                            ' Polls the stop signal without blocking. WaitOne on an
                            ' AutoResetEvent also resets it when it returns True. _stopProcess
                            ' is only assigned by RunChecks, so before a run there is none.
                            If _stopProcess IsNot Nothing AndAlso _stopProcess.WaitOne(0, False) Then
                                logger.LogError("Error logging was stoped on the file [" _
                                                & file.AliasName & "]", "SaveLog")
                                Return False
                            End If
                        Next
                    End If
                Next
            End If
        Catch ioex As IO.IOException
            logger.LogError("Failed to save data errors log due to IO error: " & fileName, ioex)
            Return False
        Finally
            ' The writer is closed on every exit, including the stop and IO error returns.
            If sw IsNot Nothing Then
                sw.Close()
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Removes the link from the schema list and from every file's Links, so no file keeps a
    ''' reference to it.
    ''' </summary>
    Public Sub RemoveLink(ByVal link As FileLink)
        _file_links.Remove(link)
        For Each file As FlatFile In Files
            file.Links.Remove(link)
        Next
    End Sub

    ''' <summary>
    ''' Nothing is rejected, and so is the same instance added twice; the check compares references,
    ''' not aliases. The added file's events are routed to this schema's events, and the file is
    ''' told that this schema now holds it.
    ''' </summary>
    Public Sub AddFile(ByVal item As FlatFile)
        If item Is Nothing Then Throw New ArgumentException("Can not add empty reference file to the file set", "item")
        For Each file As FlatFile In _files
            If file Is item Then Throw New TableExistsException("File with this alias name already exists in schema: " & item.AliasName, item)
        Next
        _files.Add(item)
        AddHandler item.Validated, AddressOf onFileValidated
        AddHandler item.Validating, AddressOf onFileValidating
        AddHandler item.Loading, AddressOf onFileLoading
        AddHandler item.Loaded, AddressOf onFileLoaded
        item.ChangeDatasourceSet(Me)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return _files.Count()
        End Get
    End Property

    ''' <summary>
    ''' Returns False and changes nothing while any other file has a link whose LookupName equals
    ''' this file's alias. Otherwise the file's own links leave the schema list and the file is
    ''' removed; the result is False when the file was not in the list.
    ''' </summary>
    Public Function Remove(ByVal item As FlatFile) As Boolean
        For Each file As FlatFile In _files
            If file IsNot item Then
                If file.Links IsNot Nothing Then
                    For Each link As FileLink In file.Links
                        If link.LookupName = item.AliasName Then
                            Return False
                        End If
                    Next
                End If
            End If
        Next
        If item.Links IsNot Nothing Then
            For Each link As FileLink In item.Links
                _file_links.Remove(link)
            Next
        End If
        Return _files.Remove(item)
    End Function

End Class
