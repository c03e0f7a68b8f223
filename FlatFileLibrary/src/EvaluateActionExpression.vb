' Reads facts about one wrapped column: its data source alias, that alias without folder and
' extension (for example "in\orders.csv" gives "orders"), the column's name and index, and the
' data source's validation start time.
Imports System.IO

Public Class EvaluateActionExpression
    Dim _col As DataColumn
    Public Sub New(ByVal col As DataColumn)
        Me._col = col
    End Sub

    Public Function FileAlias() As String
        Return _col.Datasource.AliasName
    End Function

    Public Function FileName() As String
        Return Path.GetFileNameWithoutExtension(_col.Datasource.AliasName)
    End Function

    Public Function ColumnName() As String
        Return Me._col.Name
    End Function

    Public Function ColumnIndex() As Integer
        Return Me._col.Index
    End Function

    Public Function Start() As Date
        Return Me._col.Datasource.ValidationStart
    End Function
End Class
