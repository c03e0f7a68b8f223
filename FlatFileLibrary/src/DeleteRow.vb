Imports System.Xml.XPath

Public Class DeleteRow
    Inherits RowAction

    Public Sub New(check As IDataRule)
        Me.Check = check
    End Sub
    ''' <summary>
    ''' Reports success without writing anywhere.
    ''' </summary>
    Friend Overrides Function Write(ByVal line As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Writing nothing here is what drops the matching row.
    ''' </summary>
    Friend Overrides Sub Write(ByVal fileStream As System.IO.StreamWriter, ByVal line As String, Optional ByVal row As Integer = 0)
        'Fall through since this action deletes rows not adds them.
    End Sub

    Public Overrides Function Type() As EnumActionType
        Return EnumActionType.Delete
    End Function

    Public Overrides Function Clone() As Object
        Return New DeleteRow(Me.Check)
    End Function

    ''' <summary>
    ''' There is no target text for a delete, so this is Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property TargetText() As String
        Get
            'The delete action is very different from others. This is the reason why we don`t subclass row anymore.
            Return Nothing
        End Get
    End Property
End Class
