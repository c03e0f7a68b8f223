' Keeps the Connection objects of one FlatFileSchema in insertion order. Connections can be added
' from an XML definition, from a name and connection string, or as ready-made objects, and
' duplicate names are not rejected. Name lookups scan the list and stop at the first match. Close
' goes through every connection in turn.
Imports System.IO
Imports System.Collections.Generic
Imports System.Xml.XPath

Public Class ConnectionCollection
    Implements IEnumerable(Of Connection)
    Private _connections As List(Of Connection)
    Private _owner As FlatFileSchema
    Sub New(ByVal owner As FlatFileSchema)
        _connections = New List(Of Connection)
        _owner = owner
    End Sub
    ReadOnly Property Schema() As FlatFileSchema
        Get
            Return _owner
        End Get
    End Property
    ReadOnly Property Count() As Integer
        Get
            Return _connections.Count
        End Get
    End Property
    Sub Add(ByVal xmlDefinition As IXPathNavigable)
        Dim nav As XPathNavigator = xmlDefinition.CreateNavigator
        ' Reads the same two attributes as the XML constructor of Connection, so missing
        ' attributes produce empty strings.
        Add(nav.GetAttribute("Name", ""), nav.GetAttribute("ConnectionString", ""))
    End Sub
    Sub Add(ByVal name As String, ByVal connectionString As String)
        Dim c As New Connection(name, connectionString, Me)
        _connections.Add(c)
    End Sub
    ''' <summary>
    ''' The connection is added unchanged and keeps whatever owner it was created with.
    ''' </summary>
    Sub Add(ByVal connection As Connection)
        _connections.Add(connection)
    End Sub
    ''' <summary>
    ''' A null or empty name, or a name that is not found, throws ArgumentException, while Exists
    ''' returns False in the same cases, so check Exists first when a miss is expected.
    ''' </summary>
    Default ReadOnly Property Connection(ByVal name As String) As Connection
        Get
            If String.IsNullOrEmpty(name) Then
                Throw New ArgumentException("Connection name should not be empty")
            End If
            For Each c As Connection In _connections
                ' If two connections share a name, the earlier one added is returned.
                If c.Name = name Then Return c
            Next
            Throw New ArgumentException("Connection with name = " & name & _
                                        " was not found in the Flat File Schema")
        End Get
    End Property
    Function Exists(ByVal name As String) As Boolean
        If String.IsNullOrEmpty(name) Then Return False
        For Each c As Connection In _connections
            If c.Name = name Then Return True
        Next
        Return False
    End Function
    Sub Close()
        ' The loop only closes connections and leaves the list unchanged, so enumerating it while
        ' closing is fine.
        For Each c As Connection In Me
            c.Close()
        Next
    End Sub
    Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Connection) Implements System.Collections.Generic.IEnumerable(Of Connection).GetEnumerator
        Return _connections.GetEnumerator
    End Function
    Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return _connections.GetEnumerator
    End Function
End Class
