Imports System.IO
Imports System.Threading
Imports System.Xml
Imports FlatFileLibrary

Public Delegate Sub NotifyUserSub(ByVal message As String)

Module Main
    Private _validation_complete As Boolean
    Private silent As Boolean
    Public NotifyUser As NotifyUserSub
    Private Const LineSeparator As String = "--------------------------------------------"
    Const pSilent As String = "-silent"
    'Used to notify process that checks should be cancelled.
    Private cancel_checks As AutoResetEvent
    Private waiting_for_key As Boolean
    ''' <summary>
    ''' WithEvents is what wires files_Validated to the schema's Validated event, including for the
    ''' instance assigned in Main.
    ''' </summary>
    Private WithEvents files As FlatFileSchema
    Private Enum ErrorLevel As Integer
        'ErrorLevel gives feedback about the success or otherwise of a run, 
        'allowing for integration with batch files.
        Success = 0 'Every thing is good.
        DataError = 1 'At least one file contains at least one record that does not match the schema.
        ExecutionError = 2 'An unexpected error occurred during execution.
        SchemaError = 3 'An error occurred while loading the schema.
        Cancelled = 4 'The Checks have been cancelled
        Timeout = 5 'A time out has occured.
    End Enum
    Private _error_level As Integer = ErrorLevel.Success

    Function Main(ByVal CmdArgs() As String) As Integer
        'Main Sub, called at application starup.
        Dim schema_path As String = Nothing
        'NotifyUser is the method called to provide feedback, but it needs a method to call.
        NotifyUser = AddressOf Console.WriteLine
        'Check all command line args
        If CmdArgs Is Nothing OrElse CmdArgs.Length = 0 Then
            NotifyUser("Please provide path to the Flat File Schema as an argument")
        Else
            ' Any argument that is neither -silent nor an existing .xml file ends the run with
            ' SchemaError, even after a valid schema was seen.
            For Each argument As String In CmdArgs
                'argument is 3 things, Check for "-silent".
                If argument = pSilent Then
                    'The application must not write to the console.
                    silent = True
                    'Set method to call as do nothing method NoOutput.
                    NotifyUser = AddressOf NoOutput
                ElseIf (File.Exists(argument) And UCase(Path.GetExtension(argument)) = ".XML") Then
                    'Check if argument is a XML file on the system.
                    schema_path = argument
                Else
                    'if all else fails, report an error.
                    NotifyUser("File not found. Please check that file path is correct: " & argument & ".")
                    SetErrorLevel(ErrorLevel.SchemaError)
                    GoTo halt
                End If
            Next
            If String.IsNullOrEmpty(schema_path) Then
                schema_path = GetSchemaPath()
            End If
        End If
        ' In Visual Basic, comparing a String to Nothing is also true for an empty string.
        If schema_path = Nothing Then
            NotifyUser("Please provide Flat File Schema path as a parameter or put Schema file into the directory with EXE file")
            SetErrorLevel(ErrorLevel.SchemaError)
            GoTo halt
        Else
            'Load schema and initate checks
            NotifyUser("Starting processing of:" & schema_path)
            NotifyUser(LineSeparator)
            Try

                'Load the XML, this must be done before adding handlers because 
                'it is when the tables are instanced.
                files = New FlatFileSchema(schema_path)
                For Each flat_file As FlatFile In files.Files
                    'Add the eventhandlers.
                    AddHandler flat_file.Validated, AddressOf CheckComplete
                Next
            Catch ex As XmlException
                NotifyUser("Error in xml file:" & ex.Message)
                SetErrorLevel(ErrorLevel.SchemaError)
                GoTo halt
            Catch ex As Exception
                NotifyUser("Error during execution:" & ex.Message)
                SetErrorLevel(ErrorLevel.ExecutionError)
                GoTo halt
            End Try
            Try
                'Run the validation.
                cancel_checks = files.RunChecks()
                If cancel_checks IsNot Nothing Then
                    NotifyUser("Validation Started: " & Now)
                    NotifyUser("Press [c] to cancel validation.")
                    NotifyUser(LineSeparator)
                Else
                    SetErrorLevel(ErrorLevel.SchemaError)
                    NotifyUser("Validation Start Failed.")
                    GoTo halt
                End If
            Catch ex As Exception
                SetErrorLevel(ErrorLevel.SchemaError)
                NotifyUser("Validation Failed.")
                GoTo halt
            End Try

        End If
        'Validation has started asynchronously
        'Setup Checking if console output is required.
        waiting_for_key = False
        Dim checking_timer As New Timers.Timer(1000)
        If Not silent Then
            'Check if anything is happening every second
            'First deal with console outputs:
            AddHandler checking_timer.Elapsed, AddressOf ProcessingFile
            AddHandler checking_timer.Elapsed, AddressOf CheckCancellation
        End If
        ' When silent, no handlers are attached, so the ticks do nothing.
        checking_timer.Enabled = True
        'Wait for validaton to complete.
        Do Until Volatile.Read(_validation_complete)
        Loop
        ' Set before the closing output so later ticks no longer start a key read.
        waiting_for_key = True
        ConsoleCleanLine()
        'Write closing notes to user
        NotifyUser(LineSeparator)
        NotifyUser("Validation complete: " & Now)
        checking_timer.Enabled = False
        ConsoleCleanLine()
        NotifyUser("Press any Key to Exit")
halt:
        ' Silent runs skip the key wait so batch jobs are not held up.
        If Not silent Then
            Console.ReadKey()
        End If
        ' Main returns Integer, so this value becomes the process exit code.
        Return _error_level
    End Function
    Function GetSchemaPath() As String
        Dim schemas As Collections.ObjectModel.ReadOnlyCollection(Of String)
        schemas = My.Computer.FileSystem.GetFiles(My.Computer.FileSystem.CurrentDirectory, FileIO.SearchOption.SearchTopLevelOnly, "*.xml")
        ' Searches only the top level of the current working directory. Zero or several XML files
        ' both give Nothing.
        Select Case schemas.Count
            Case 0
                NotifyUser("Please provide Flat File Schema path as a parameter or put schema into the execution folder")
                Return Nothing
            Case 1
                Return schemas(0)
            Case Else
                NotifyUser("Please provide Flat File Schema path as a parameter or put only one schema into the execution folder")
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Only ever raises the level, so the most severe outcome wins. For example, DataError (1) then
    ''' SchemaError (3) leaves 3, and a later DataError cannot lower it.
    ''' </summary>
    Private Sub SetErrorLevel(ByVal level As ErrorLevel)
        If level > _error_level Then
            _error_level = level
        End If
    End Sub
    Public Sub AllChecksComplete(ByVal sender As Object, ByVal result As SchemaValidatedEventArgs)
        'Handles Error Level because the validation is completed
        _validation_complete = True
    End Sub
    Public Sub CheckComplete(ByVal sender As Object, ByVal e As FileValidatedEventArgs)
        'Handle per file completion
        If e.Result Then
            'Odd hack to make sure output is good.
            ConsoleCleanLine()
            ' The cast holds because CheckComplete is only attached to FlatFile.Validated.
            NotifyUser(DirectCast(sender, FlatFile).Name & " validated")
            If Not e.Result Then
                SetErrorLevel(ErrorLevel.DataError)
            End If
        Else
            SetErrorLevel(ErrorLevel.ExecutionError)
            NotifyUser("Errors during execution of file " & DirectCast(sender, FlatFile).Name & ":")
            ' The run stops at the first failing file. Main's wait loop ends when the schema
            ' reports, once the execution log is written.
        End If
    End Sub
    Public Sub ProcessingFile(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)

        ' Adds one dot per tick until the cursor passes column 4. At most five dots show before
        ' the line is cleared and the cycle restarts.
        If Console.CursorLeft > 4 Then
            'reset line
            ConsoleCleanLine()
        Else
            ConsoleAddDot()
        End If
    End Sub
    Public Sub CheckCancellation(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)
        Dim key As New ConsoleKeyInfo 'Assigned to avoid the warning on the next line.
        ' Timer ticks run on pool threads every second, so this flag stops a second ReadKey from
        ' starting while one is still blocked.
        If Not waiting_for_key Then
            waiting_for_key = True
            ' A zero timeout polls without blocking. On an AutoResetEvent a successful wait also
            ' resets the event.
            If cancel_checks IsNot Nothing AndAlso cancel_checks.WaitOne(0, False) Then
                waiting_for_key = False
            End If
            key = Console.ReadKey(False)
            If UCase(key.KeyChar) = "C" Then
                cancel_checks.Set()
            Else
                ' Any other key is read past, so a later c still cancels.
                waiting_for_key = False
            End If
        End If
    End Sub
    Public Sub ConsoleCleanLine()
        If silent Then Exit Sub
        Dim x As Integer = 0
        Console.CursorLeft = 0
        ' Blanks columns 0 to 20 (21 spaces). Text reaching further right stays on screen.
        For x = 0 To 20
            Console.Write(" ")
        Next
        Console.CursorLeft = 0
    End Sub
    Public Sub ConsoleAddDot()
        ' Dots stop at column 70.
        If Console.CursorLeft < 70 Then
            Console.Write(".")
        End If
    End Sub
    Public Sub NoOutput(ByVal message As String)
    End Sub
    Private Sub files_Validated(ByVal sender As Object, ByVal e As SchemaValidatedEventArgs) Handles files.Validated
        If Not e.Result Then SetErrorLevel(ErrorLevel.ExecutionError)
        _validation_complete = True
    End Sub
End Module
