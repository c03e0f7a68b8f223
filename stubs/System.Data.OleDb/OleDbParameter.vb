' Stand-in for System.Data.OleDb.OleDbParameter, OleDbParameterCollection and OleDbType (Windows
' only). A parameter's value is converted to its OleDbType before it is handed to SQLite, as OLE DB
' converts it for the provider.

Imports System.Globalization

Public Class OleDbParameter
    Public Property Size() As Integer
    Public Property OleDbType() As OleDbType = OleDbType.VarWChar
    Public Property Value() As Object

    Friend Function ToSqliteValue() As Object
        If Value Is Nothing OrElse TypeOf Value Is DBNull Then Return DBNull.Value
        Select Case OleDbType
            Case OleDbType.TinyInt, OleDbType.SmallInt, OleDbType.Integer, OleDbType.BigInt,
                 OleDbType.UnsignedTinyInt, OleDbType.UnsignedSmallInt, OleDbType.UnsignedInt, OleDbType.UnsignedBigInt
                Return Convert.ToInt64(Value, CultureInfo.InvariantCulture)
            Case OleDbType.Single, OleDbType.Double, OleDbType.Currency, OleDbType.Decimal, OleDbType.Numeric, OleDbType.VarNumeric
                Return Convert.ToDouble(Value, CultureInfo.InvariantCulture)
            Case OleDbType.Boolean
                Return Convert.ToBoolean(Value, CultureInfo.InvariantCulture)
            Case OleDbType.Date, OleDbType.DBDate, OleDbType.DBTimeStamp, OleDbType.Filetime
                Return Convert.ToDateTime(Value, CultureInfo.InvariantCulture)
            Case Else
                Return Value
        End Select
    End Function
End Class

''' <summary>
''' The parameters of a command, in the order they were added.
''' </summary>
Public Class OleDbParameterCollection
    Implements IEnumerable(Of OleDbParameter)

    Private ReadOnly _parameters As New List(Of OleDbParameter)

    Public Function Add(ByVal value As OleDbParameter) As OleDbParameter
        _parameters.Add(value)
        Return value
    End Function

    Public Function GetEnumerator() As IEnumerator(Of OleDbParameter) Implements IEnumerable(Of OleDbParameter).GetEnumerator
        Return _parameters.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _parameters.GetEnumerator()
    End Function
End Class

''' <summary>
''' The OLE DB data types, under their OLE DB names; schemas name them in Type="...".
''' </summary>
Public Enum OleDbType
    Empty = 0
    SmallInt = 2
    [Integer] = 3
    [Single] = 4
    [Double] = 5
    Currency = 6
    [Date] = 7
    BSTR = 8
    IDispatch = 9
    [Error] = 10
    [Boolean] = 11
    [Variant] = 12
    IUnknown = 13
    [Decimal] = 14
    TinyInt = 16
    UnsignedTinyInt = 17
    UnsignedSmallInt = 18
    UnsignedInt = 19
    BigInt = 20
    UnsignedBigInt = 21
    Filetime = 64
    Guid = 72
    Binary = 128
    [Char] = 129
    WChar = 130
    Numeric = 131
    DBDate = 133
    DBTime = 134
    DBTimeStamp = 135
    PropVariant = 138
    VarNumeric = 139
    VarChar = 200
    LongVarChar = 201
    VarWChar = 202
    LongVarWChar = 203
    VarBinary = 204
    LongVarBinary = 205
End Enum
