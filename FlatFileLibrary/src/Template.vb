' Describes named XML templates stored at file paths, and a schema-owned collection of them. A
' Template keeps its name and path and loads its XML document only on the first CreateNavigator,
' resolving the path through the owning collection's schema. It therefore needs an owner, which
' TemplateCollection.Add sets. Names are compared case-insensitively by upper-casing, both by the
' template operators and by the collection's lookups. GetNode writes, in the owner schema's
' document, the Name and Path attributes that the XML constructor reads.
Imports System.Xml
Imports System.Xml.XPath
Imports System.IO

Public Class Template
    Implements IXPathNavigable
    Private _name As String
    Private _path As String
    Private _owner As TemplateCollection
    ''' <summary>
    ''' Set by Load; later navigators reuse the loaded document without reading the file again.
    ''' </summary>
    Private _loaded As Boolean
    Private _template_doc As XmlDocument
    Public Sub New(ByVal xmlDefinition As IXPathNavigable)
        Me.New()
        Dim template_navigator As XPathNavigator = xmlDefinition.CreateNavigator
        'Get the name and the path of the template file from the attributes 
        Me._name = template_navigator.GetAttribute("Name", "")
        Me._path = template_navigator.GetAttribute("Path", "")
    End Sub
    Public Sub New(ByVal name As String, ByVal path As String)
        Me.New()
        Me._name = name
        Me._path = path
    End Sub
    Public Sub New()
        Me._template_doc = New XmlDocument
    End Sub
    Property Owner() As TemplateCollection
        Get
            Return Me._owner
        End Get
        Set(ByVal value As TemplateCollection)
            Me._owner = value
        End Set
    End Property
    ''' <summary>
    ''' Member access on a Nothing Owner throws, since the path is resolved through Owner.Schema.
    ''' Calling Load again reads the file again.
    ''' </summary>
    Public Sub Load()
        Me._template_doc.Load(Me._owner.Schema.UnrootPath(Me._path))
        Me._loaded = True
    End Sub
    Public Function CreateNavigator() As System.Xml.XPath.XPathNavigator Implements System.Xml.XPath.IXPathNavigable.CreateNavigator
        If Not Me._loaded Then
            Me.Load()
        End If
        Return Me._template_doc.CreateNavigator
    End Function

    Public Property Path() As String
        Get
            Return Me._path
        End Get
        Set(ByVal value As String)
            Me._path = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return Me._name
        End Get
        Set(ByVal value As String)
            Me._name = value
        End Set
    End Property

    ''' <summary>
    ''' Example: templates named "Orders" and "ORDERS" compare equal.
    ''' </summary>
    Public Overloads Shared Operator =(ByVal template1 As Template, ByVal template2 As Template) As Boolean
        Return template1.Name.ToUpper = template2.Name.ToUpper
    End Operator

    Public Overloads Shared Operator <>(ByVal template1 As Template, ByVal template2 As Template) As Boolean
        Return Not (template1 = template2)
    End Operator

    Public Overrides Function ToString() As String
        Return Me.Name
    End Function

    Public Function GetNode() As XmlNode
        Dim new_template As XmlNode = Me._owner.Schema.Document.CreateElement("Template")

        Dim new_attr As XmlAttribute
        new_attr = Me._owner.Schema.Document.CreateAttribute("Name")
        new_attr.Value = Me.Name
        new_template.Attributes.Append(new_attr)

        new_attr = Me._owner.Schema.Document.CreateAttribute("Path")
        new_attr.Value = Me.Path
        new_template.Attributes.Append(new_attr)

        Return new_template
    End Function
End Class

Public Class TemplateCollection
    Implements IEnumerable(Of Template)
    Private _templates As List(Of Template)
    Private _owner As FlatFileSchema
    Public ReadOnly Property Schema() As FlatFileSchema
        Get
            Return Me._owner
        End Get
    End Property

    Public Sub New(ByVal owner As FlatFileSchema)
        Me._owner = owner
        Me._templates = New List(Of Template)
    End Sub
    Sub Add(ByVal template As Template)
        Me._templates.Add(template)
        template.Owner = Me
    End Sub
    Sub Remove(ByVal template As Template)
        ' List.Remove uses Equals, which Template does not override, so only this exact instance
        ' is removed, not another template with an equal name.
        Me._templates.Remove(template)
    End Sub
    Sub Remove(ByVal templateName As String)
        Dim temp As Template
        For Each temp In Me
            If temp.Name.ToUpper(Globalization.CultureInfo.CurrentCulture) = templateName.ToUpper(Globalization.CultureInfo.CurrentCulture) Then
                ' Exit For stops the loop right after the removal, because moving on with the
                ' list's enumerator after changing the list throws. Only the first matching name
                ' is removed.
                Me.Remove(temp)
                Exit For
            End If
        Next
    End Sub
    Default ReadOnly Property Template(ByVal name As String) As Template
        Get
            Dim item As Template
            For Each item In Me._templates
                If item.Name.ToUpper = name.ToUpper Then
                    Return item
                End If
            Next
            ' An unknown name throws rather than returning Nothing.
            Throw New XmlException("Template with name:" & name & " was not found.")
        End Get
    End Property
    Function Count() As Integer
        Return Me._templates.Count
    End Function
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Template) Implements System.Collections.Generic.IEnumerable(Of Template).GetEnumerator
        Return Me._templates.GetEnumerator
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Me._templates.GetEnumerator
    End Function
End Class
