' Wraps one named OLE DB connection that belongs to a ConnectionCollection. It is built either
' from a name and connection string or from an XML element's Name and ConnectionString attributes.
' The underlying OleDbConnection is created but not opened. Open and Close check its state first,
' and GetNode writes the definition back out as a Connection element.
Imports System.Xml.XPath

Public Class Connection
    Implements IDisposable
    Private _connection_string As String
    Private _name As String
    Private _owner As ConnectionCollection
    ' at this point we support only OLEDB connections
    Private _connection As OleDb.OleDbConnection
    Sub New(ByVal name As String, ByVal connectionString As String, ByVal owner As ConnectionCollection)
        _name = name
        _owner = owner
        _connection_string = connectionString
        ' The connection is only constructed here, so Open must be called before it can be used.
        _connection = New OleDb.OleDbConnection(_connection_string)
    End Sub
    Public Overrides Function ToString() As String
        Return _name
    End Function
    ''' <summary>
    ''' Attributes are read from the navigator's current node, and a missing attribute gives an
    ''' empty string rather than an error.
    ''' </summary>
    Sub New(ByVal definition As IXPathNavigable, ByVal owner As ConnectionCollection)
        Dim nav As XPathNavigator = definition.CreateNavigator
        _owner = owner
        _name = nav.GetAttribute("Name", "")
        _connection_string = nav.GetAttribute("ConnectionString", "")
        _connection = New OleDb.OleDbConnection(_connection_string)
    End Sub
    ReadOnly Property ConnectionString() As String
        Get
            Return _connection_string
        End Get
    End Property
    ReadOnly Property Connection() As OleDb.OleDbConnection
        Get
            Return _connection
        End Get
    End Property
    Public Sub Open()
        ' Calling Open again on a connection that is already open does nothing.
        If _connection.State <> ConnectionState.Open Then
            _connection.Open()
        End If
    End Sub
    Public Sub Close()
        ' Close only acts on an open connection, so calling it on a connection that was never
        ' opened is harmless.
        If _connection.State = ConnectionState.Open Then
            _connection.Close()
        End If
    End Sub
    ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property
    Friend ReadOnly Property GetNode() As Xml.XmlNode
        Get
            ' The element is created in the owning schema's document so it can be appended there,
            ' which means _owner and its Schema must be set.
            Dim nod As Xml.XmlNode = _owner.Schema.Document.CreateElement("Connection")
            CustomGeneralFunctions.XmlNodeAppendAttribute(nod, "Name", Name)
            CustomGeneralFunctions.XmlNodeAppendAttribute(nod, "ConnectionString", ConnectionString)
            Return nod
        End Get
    End Property

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Together with the flag set below, this makes a second Dispose call skip disposing the
        ' connection.
        If Not Me.disposedValue Then
            If disposing Then
                Me._connection.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Visual Basic added this code to implement IDisposable correctly.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
