Partial Public MustInherit Class Table

    ''' <summary>
    ''' The rules of all columns in the order RunChecks runs them.
    ''' </summary>
    Protected _sorted_checks As List(Of GeneralChecker)

    ''' <summary>
    ''' Gives the line of row rewritten by the row's actions.
    ''' </summary>
    Friend MustOverride Function ReplaceLine(ByVal line As String, ByVal row As Integer) As String

    ''' <summary>
    ''' Makes column one of the table's columns.
    ''' </summary>
    Public Sub AddColumn(ByVal column As TableColumn)
        _columns.Add(column)
    End Sub

End Class
