Partial Public Class UniqueChecker

    Private _hash_index As Hashtable
    ''' <summary>
    ''' A MergeRows groups duplicate rows under their master row and writes only the master rows.
    ''' </summary>
    Private _merge As MergeRows

End Class

Partial Public Class MultipleUniqueChecker

    Private _unique_columns As List(Of ColumnOrName)
    Private _hash_column As ColumnOrName

End Class
