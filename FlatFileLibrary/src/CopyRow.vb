' Copies matching rows. It keeps MoveRow's target-file handling and constructors, but its stream
' Write puts each line on the stream it is given, where MoveRow's stream Write does nothing.
' Clones keep the same target path and check.
Imports System.Xml.XPath

Public Class CopyRow
    Inherits MoveRow

    Public Sub New(ByVal xmlDefinition As IXPathNavigable, ByVal check As IDataRule)
        MyBase.New(xmlDefinition, check)
    End Sub

    Public Sub New(ByVal check As GeneralChecker)
        MyBase.New(check)
    End Sub

    Public Sub New(ByVal toPath As String, ByVal check As IDataRule)
        MyBase.New(toPath, check)
    End Sub

    Public Overrides Function Type() As EnumActionType
        Return EnumActionType.Copy
    End Function

    Friend Overrides Sub Write(ByVal stream As IO.StreamWriter, ByVal line As String, Optional ByVal row As Integer = 0)
        If Not stream Is Nothing Then
            stream.WriteLine(line)
        Else
            ' Without a stream the line cannot be kept, so this throws rather than dropping the
            ' row.
            Throw New ArgumentException("Stream should be set for action to be able to save the line", "stream")
        End If
    End Sub

    Public Overrides Function Clone() As Object
        Return New CopyRow(Me.FilePath, Me.Check)
    End Function
End Class
