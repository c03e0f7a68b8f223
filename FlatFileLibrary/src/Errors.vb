' ExecutionErrorDetails is a value type that holds one error's message, source, parameter list,
' code line and optional exception. ErrorLogger collects these records in a list. The list is
' created on first use by StartLogging or LogError, so errors can be logged before any run is
' started. StartLogging and StopLogging stamp the run's times. SaveLog writes every record to a
' text file, and ErrorText returns the first messages as one string. The text LogError overloads
' chain down to the four-argument form, which builds a record and hands it to the record overload.
Imports System.IO
''' <summary>
''' Logs individual execution error. 
''' </summary>
Public Structure ExecutionErrorDetails
    Private _message As String
    Private _source As String
    Private _parameters As String
    Private _error_line As Integer
    Private _exception As Exception
    Private _stack_trace As String

    ''' <summary>
    ''' ex must not be Nothing, as its stack trace is read at once. A Nothing message leaves the
    ''' stored message Nothing.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal ex As Exception)
        _exception = ex
        _stack_trace = ex.StackTrace
        If message IsNot Nothing Then
            _message = message
        End If
    End Sub

    ''' <summary>
    ''' Gets execution stack trace
    ''' </summary>
    Public ReadOnly Property StackTrace() As String
        Get
            Return _stack_trace
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets error message 
    ''' </summary>
    Public Property Message() As String
        Get
            ' The stored message is joined with every exception message down the InnerException
            ' chain. For example, "Load failed" with an exception "Outer" whose inner exception is
            ' "Inner" gives "Load failed", "Outer" and "Inner" on separate lines. The setter
            ' replaces only the stored part.
            Dim ex As Exception = _exception
            Dim str As String = _message
            While ex IsNot Nothing
                str &= vbCrLf & ex.Message
                ex = ex.InnerException
            End While
            Return str
        End Get
        Set(ByVal value As String)
            _message = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets line number of the code where error occured
    ''' </summary>
    Public Property ErrorLine() As Integer
        Get
            Return _error_line
        End Get
        Set(ByVal value As Integer)
            _error_line = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets code section where error occured
    ''' </summary>
    Public Property Source() As String
        Get
            Return _source
        End Get
        Set(ByVal value As String)
            _source = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets comma-delimited list of the parameters used when error occured
    ''' </summary>
    Public Property Parameters() As String
        Get
            Return _parameters
        End Get
        Set(ByVal value As String)
            _parameters = value
        End Set
    End Property
End Structure
''' <summary>
''' Streamlines logging of the executions errors.
''' </summary>
Public Class ErrorLogger

    Private _start As Date
    Private _end As Date
    Private _process_name As String
    Private _errors As List(Of ExecutionErrorDetails)

    Public ReadOnly Property Count() As Integer
        Get
            ' Before anything is logged the list does not exist, so the count is 0.
            If Errors Is Nothing Then
                Return 0
            End If
            Return Errors.Count
        End Get
    End Property
    ''' <summary>
    ''' Gets end time of the process
    ''' </summary>
    Public ReadOnly Property EndTime() As Object
        Get
            ' This is the default Date value, boxed, until StopLogging runs.
            Return _end
        End Get
    End Property
    ''' <summary>
    ''' Gets start time of the process
    ''' </summary>
    Public ReadOnly Property StartTime() As Object
        Get
            Return _start
        End Get
    End Property
    ''' <summary>
    ''' Starts logging process 
    ''' </summary>
    Public Sub StartLogging(ByVal name As String)
        ' The name is written as the process name in SaveLog.
        _process_name = name
        If Errors Is Nothing Then
            _errors = New List(Of ExecutionErrorDetails)
        Else
            ' Starting a new run discards errors logged earlier.
            _errors.Clear()
        End If
        ' Now is local time.
        _start = Now
    End Sub
    ''' <summary>
    ''' Stops logging 
    ''' </summary>
    Public Sub StopLogging()
        _end = Now
    End Sub
    ''' <summary>
    ''' Clears log records
    ''' </summary>
    Public Sub Clear()
        If Errors Is Nothing Then Exit Sub
        Errors.Clear()
    End Sub
    ''' <summary>
    ''' Reports exception
    ''' </summary>
    Public Function LogError(ByVal errorRecord As String, ByVal ex As Exception) As Boolean
        ' The list is created here too, so logging works without StartLogging.
        If Errors Is Nothing Then
            _errors = New List(Of ExecutionErrorDetails)
        End If
        Errors.Add(New ExecutionErrorDetails(errorRecord, ex))
        Return True
    End Function
    ''' <summary>
    ''' Logs error 
    ''' </summary>
    Public Function LogError(ByVal errorRecord As ExecutionErrorDetails) As Boolean
        If Errors Is Nothing Then
            _errors = New List(Of ExecutionErrorDetails)
        End If
        Errors.Add(errorRecord)
        Return True
    End Function
    ''' <summary>
    ''' Logs error as text
    ''' </summary>
    Public Function LogError(ByVal description As String, ByVal source As String) As Boolean
        Return LogError(description, source, "")
    End Function
    ''' <summary>
    ''' Logs error as text
    ''' </summary>
    Public Function LogError(ByVal description As String, ByVal source As String, ByVal parameters As String) As Boolean
        Return LogError(description, source, parameters, 0)
    End Function
    ''' <summary>
    ''' Logs error as text
    ''' </summary>
    Public Function LogError(ByVal description As String, ByVal source As String, ByVal parameters As String, ByVal errorLine As Integer) As Boolean
        ' This is a structure built with its default constructor, so it carries no exception and
        ' no stack trace. It is copied into the list by value, so later changes to err would not
        ' reach the stored record.
        Dim err As New ExecutionErrorDetails
        err.Message = description
        err.Source = source
        err.ErrorLine = errorLine
        err.Parameters = parameters
        Return LogError(err)
    End Function
    ''' <summary>
    ''' Saves execution log into text file
    ''' </summary>
    Public Function SaveLog(ByVal fileName As String) As Boolean
        ' Having no file name or no errors counts as success, and no file is written.
        If fileName Is Nothing OrElse fileName = "" Then Return True
        If Errors Is Nothing OrElse Errors.Count = 0 Then Return True

        Dim path As String = System.IO.Path.GetDirectoryName(fileName)
        ' A bare file name has no folder to create.
        If path <> "" AndAlso Not System.IO.Directory.Exists(path) Then
            Try
                ' A failure here is reported to GlobalErr.logger and the save returns False
                ' without writing.
                System.IO.Directory.CreateDirectory(path)
            Catch ioerr As IOException
                GlobalErr.logger.LogError("Failed to create directory: " & path, ioerr)
                Return False
            End Try
        End If

        Dim str As StreamWriter = Nothing
        Try
            ' An existing file at this name is overwritten.
            str = New StreamWriter(fileName)
            For Each err As ExecutionErrorDetails In Errors
                str.WriteLine("---------------------------------------------------------")
                str.WriteLine("Process Name: " & _process_name)
                str.WriteLine("Error Message: " & err.Message & vbTab & err.Source & vbTab & _
                                                   err.Parameters & vbTab & err.ErrorLine)
                str.WriteLine("Stack Trace: " & err.StackTrace)
                ' This is the time of saving, not of the error, so all entries in one save show
                ' nearly the same time.
                str.WriteLine("Date/Time: " & DateTime.Now.ToString(System.Globalization.CultureInfo.CurrentCulture))
                str.WriteLine("---------------------------------------------------------")
            Next
        Catch e As ArgumentException
            ' Save failures are added to this logger's own list, so a later successful SaveLog
            ' includes them.
            LogError("Failed to save log as name of the execution log file is wrong: " & fileName & ".", e)
            Return False
        Catch ioerr As IOException
            LogError("Failed to save log due to IO error", ioerr)
            Return False
        Catch oerr As ObjectDisposedException
            LogError("Failed to save log because file stream was not open.", oerr)
            Return False
        Finally
            ' The writer is closed on success and on failure, which flushes any lines already
            ' written.
            If Not str Is Nothing Then str.Close()
        End Try
        Return True
    End Function
    Public ReadOnly Property ErrorText() As String
        Get
            If Errors Is Nothing OrElse Errors.Count = 0 Then Return Nothing
            Dim s As String = ""
            Dim i As Integer = 0
            For Each ex As ExecutionErrorDetails In _errors
                s &= ex.Message & vbCrLf
                i += 1
                ' i is counted after each message is appended, so the loop returns after the
                ' eleventh message, and the text holds at most 11 messages.
                If i > 10 Then
                    Return s
                End If
            Next
            Return s
        End Get
    End Property
    Public ReadOnly Property Errors() As ICollection(Of ExecutionErrorDetails)
        Get
            ' The list itself is returned, so callers can add or clear entries directly. It is
            ' Nothing before anything is logged.
            Return _errors
        End Get
    End Property
End Class
