Imports System.Xml
Imports System.Xml.XPath
Imports System.IO

''' <summary>
''' Writes matching rows to a separate file. The stream overload writes nothing back, so the rows
''' leave the source.
''' </summary>
Public Class MoveRow
    Inherits RowAction
    Implements IDisposable

    Private _path As String
    Private _curr_path As String
    Private _stream_writer As IO.StreamWriter
    Private _output_initiated As Boolean
    Private _column As DataColumn

    Public Sub New(ByVal check As IDataRule)
        Me.Check = check
        Me.Column = check.Column
    End Sub

    Public Sub New(ByVal toPath As String, ByVal check As IDataRule)
        Me.New(check)
        Me._path = toPath
    End Sub

    Public Sub New(ByVal definition As System.Xml.XPath.IXPathNavigable, ByVal check As IDataRule)
        Me.New(check)
        Dim xml_element As System.Xml.XPath.XPathNavigator = definition.CreateNavigator
        Me._path = xml_element.GetAttribute("Path", "")
        ' The Path attribute is required. A missing or empty one throws XmlException.
        If String.IsNullOrEmpty((Me._path)) Then
            Throw New XmlException("Path attribute is missing in the Move element")
        End If
    End Sub

    Friend Overrides Function GetNode(ByVal document As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim output As XmlNode
        output = MyBase.GetNode(document)
        CustomGeneralFunctions.XmlNodeAppendAttribute(output.FirstChild, "Path", Me._path)
        Return output
    End Function
    Public ReadOnly Property CurrentPath() As String
        Get
            Return Me._curr_path
        End Get
    End Property

    Friend Property Column() As DataColumn
        Get
            Return Me._column
        End Get
        Set(ByVal value As DataColumn)
            Me._column = value
        End Set
    End Property

    ''' <summary>
    ''' Only a path to an existing file is accepted. Any other path sets Path to Nothing and logs an
    ''' error instead of throwing.
    ''' </summary>
    Public Property FilePath() As String
        Get
            Return Me._path
        End Get
        Set(ByVal value As String)
            'check path exists
            If File.Exists(value) Then
                Me._path = value
            Else
                Me._path = Nothing
                GlobalErr.logger.LogError("File name is wrong: " & value, "MoveRow.FilePath")
            End If
        End Set
    End Property

    Public Overrides Function Type() As EnumActionType
        Return EnumActionType.Move
    End Function

    Friend Overrides Sub Write(ByVal fileStream As System.IO.StreamWriter, ByVal line As String, Optional ByVal row As Integer = 0)
        'For now do nothing with this! But should be some kind of warning...
    End Sub

    ''' <summary>
    ''' Deletes the target file so that output from earlier runs does not remain. It then creates
    ''' the folder if needed and writes the header, where the file has one.
    ''' </summary>
    Public Sub InitiateOutput()
        'In the case of the moverow we leave the original table as it is. So
        'we do not call write generally on this class but on some special classes that 
        'Instead Of saving to the datasource Row by row delete the rows and then at the end save the table
        If Me._stream_writer Is Nothing Then
            'select the filename
            Me._curr_path = CType(Me.Column, FileColumn).GetFullPath(Me._path)
            Dim _dir As String
            _dir = Path.GetDirectoryName(Me._curr_path) & Path.DirectorySeparatorChar
            If File.Exists(Me._curr_path) Then File.Delete(Me._curr_path)
            If Not Directory.Exists(_dir) Then
                Directory.CreateDirectory(_dir)
            End If
            Me._stream_writer = New StreamWriter(Me._curr_path, append:=True)
            'Save the HEADER!!!
        End If
        Try
            CType(Column.Datasource, FlatFile).WriteHeader(Me._stream_writer)
        Finally
            ' The writer is closed even when writing the header fails. _output_initiated then
            ' stays False, so the next Write starts over by deleting the file.
            Me.Close()
        End Try
        Me._output_initiated = True
    End Sub

    Friend Overrides Function Write(ByVal line As String) As Boolean
        If Not Me._output_initiated Then
            Me.InitiateOutput()
        End If
        ' The file is reopened in append mode and closed again for every line. No handle is held
        ' between rows, and each line is on disk once Write returns.
        Try
            If Me._stream_writer Is Nothing Then
                Me._stream_writer = New StreamWriter(Me._curr_path, append:=True)
            End If
            Me._stream_writer.Write(line & vbCrLf)
            Return True
        Catch exc As IO.IOException
            Throw
        Finally
            Me.Close()
        End Try
    End Function

    Public Sub Close()
        If Not Me._stream_writer Is Nothing Then
            Me._stream_writer.Close()
        End If
        Me._stream_writer = Nothing
    End Sub

    Public Overrides ReadOnly Property TargetText() As String
        Get
            Return Me.FilePath
            'MyBase.Target must not be used with the move action.
        End Get
    End Property

    Public Overrides Function Clone() As Object
        ' Passes the raw path rather than going through FilePath, so no existence check runs.
        Return New MoveRow(Me._path, Me.Check)
    End Function

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Not Me._stream_writer Is Nothing Then
                    Me._stream_writer.Dispose()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
