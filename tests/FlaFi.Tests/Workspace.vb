Imports System.IO
Imports System.Threading
Imports FlatFileLibrary

' The library keeps one execution logger for the whole process, so tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A temporary folder holding a schema and its data files, validated through FlatFileSchema as
''' FlaFi does, or by the built program itself.
''' </summary>
Public Class Workspace
    Implements IDisposable

    Public Const Header As String = "<?xml version=""1.0""?><?xml-stylesheet type='text/xsl' href='file-set.xslt'?>"

    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("flafi").FullName

    ''' <summary>
    ''' Writes a file under the folder (lines joined by new lines) and returns its path.
    ''' </summary>
    Public Function Write(ByVal name As String, ByVal ParamArray lines() As String) As String
        Dim path As String = IO.Path.Combine(Folder, name)
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        File.WriteAllText(path, String.Join(vbLf, lines) & vbLf)
        Return path
    End Function

    ''' <summary>
    ''' Writes schema.xml with the data errors log errors.txt and the execution log execution.txt.
    ''' </summary>
    Public Function WriteSchema(ByVal body As String) As String
        Return Write("schema.xml", Header & "<Files ErrorLog=""errors.txt"" ExecutionLog=""execution.txt"">" & body & "</Files>")
    End Function

    Public Function Lines(ByVal name As String) As String()
        Return File.ReadAllLines(IO.Path.Combine(Folder, name))
    End Function

    ''' <summary>
    ''' Loads the schema and runs its checks as FlaFi does; gives the schema's result.
    ''' </summary>
    Public Function Validate(ByVal body As String) As Boolean
        Return Validate(New FlatFileSchema(WriteSchema(body)))
    End Function

    Public Shared Function Validate(ByVal schema As FlatFileSchema) As Boolean
        Dim done As New ManualResetEventSlim()
        Dim result As Boolean
        AddHandler schema.Validated, Sub(sender, e)
                                         result = e.Result
                                         done.Set()
                                     End Sub
        schema.RunChecks()
        If Not done.Wait(TimeSpan.FromSeconds(60)) Then Throw New TimeoutException("Validation did not end.")
        Return result
    End Function

    ''' <summary>
    ''' The data errors log, one entry a line: "row&lt;TAB&gt;Alias.Column = value".
    ''' </summary>
    Public Function Errors() As String()
        Return Lines("errors.txt")
    End Function

    ''' <summary>
    ''' Asserts the data errors log holds exactly these lines, in any order ("row|Alias.Column =
    ''' value", with | for the tab).
    ''' </summary>
    Public Sub AssertErrors(ByVal ParamArray expected() As String)
        Dim actual As String() = Errors()
        Array.Sort(actual)
        expected = expected.Select(Function(line) line.Replace("|", vbTab)).ToArray()
        Array.Sort(expected)
        Xunit.Assert.Equal(expected, actual)
    End Sub

    Public Function ExecutionLog() As String
        Return File.ReadAllText(IO.Path.Combine(Folder, "execution.txt"))
    End Function

    ''' <summary>
    ''' Runs the built FlaFi in the folder, its output captured, with no console input.
    ''' </summary>
    Public Function Run(ByRef output As String, ByVal ParamArray args() As String) As Integer
        Dim start As New ProcessStartInfo("dotnet", {Program}.Concat(args))
        start.WorkingDirectory = Folder
        start.RedirectStandardInput = True
        start.RedirectStandardOutput = True
        Using process As Process = Process.Start(start)
            process.StandardInput.Close()
            output = process.StandardOutput.ReadToEnd()
            If Not process.WaitForExit(60000) Then Throw New TimeoutException("FlaFi did not end.")
            Return process.ExitCode
        End Using
    End Function

    ''' <summary>
    ''' Runs the built FlaFi in a terminal (tmux), as a user at a console does: each time the
    ''' screen shows the text of the next pair, its key is typed. Gives the exit code and the
    ''' screen.
    ''' </summary>
    Public Function RunInTerminal(ByRef screen As String, ByVal keys As (WaitFor As String, Key As String)(), ByVal ParamArray args() As String) As Integer
        Dim session As String = IO.Path.GetFileName(Folder)
        Dim exitFile As String = IO.Path.Combine(Folder, "exit-code")
        Tmux("new-session", "-d", "-s", session, "-c", Folder, "-x", "200", "-y", "50",
             "dotnet " & Program & " " & String.Join(" ", args) & "; echo $? > " & exitFile)
        Try
            Dim waited As Stopwatch = Stopwatch.StartNew()
            Dim nextKey As Integer = 0
            Do Until File.Exists(exitFile) AndAlso File.ReadAllText(exitFile).EndsWith(vbLf)
                If waited.Elapsed > TimeSpan.FromSeconds(60) Then Throw New TimeoutException("FlaFi did not end.")
                screen = Tmux("capture-pane", "-p", "-J", "-t", session)
                If nextKey < keys.Length AndAlso screen.Contains(keys(nextKey).WaitFor) Then
                    Tmux("send-keys", "-t", session, keys(nextKey).Key)
                    nextKey += 1
                End If
                Thread.Sleep(100)
            Loop
            Return CInt(File.ReadAllText(exitFile))
        Finally
            Tmux("kill-session", "-t", session)
        End Try
    End Function

    Private Shared ReadOnly Property Program() As String
        Get
            Return Path.Combine(AppContext.BaseDirectory, "FlaFi.dll")
        End Get
    End Property

    Private Function Tmux(ByVal ParamArray args() As String) As String
        Dim start As New ProcessStartInfo("tmux", args)
        start.WorkingDirectory = Folder
        Return Output(start)
    End Function

    ''' <summary>
    ''' Runs a helper program to its end and gives what it printed.
    ''' </summary>
    Public Shared Function Output(ByVal start As ProcessStartInfo) As String
        start.RedirectStandardOutput = True
        Using process As Process = Process.Start(start)
            Dim text As String = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            Return text
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class
