' Builds a flat-file column either from an XML Column element or from a file with an index or a
' name, and defines when two columns are equal. The XML path reads the Name, Index, Required and
' Format attributes, and resolves a dotted name against another file among the datasources. It
' then turns each child element other than Comment into a validation rule. Equality compares the
' owning file first, then the full names ignoring case, then the positions.
Imports System.Xml
Imports System.Xml.XPath
Public Class FileColumn : Inherits DataColumn
    Dim _file As FlatFile

    Public Sub New(ByVal xmlDefinition As IXPathNavigable, ByVal file As FlatFile)
        ' The base starts at index -1, meaning no position, and a null definition leaves the
        ' column in that bare state.
        MyBase.New(file, -1)
        If xmlDefinition Is Nothing Then Exit Sub
        Dim vls As XPathNavigator = xmlDefinition.CreateNavigator()

        If Not String.IsNullOrEmpty(vls.GetAttribute("Name", "")) Then
            Name = vls.GetAttribute("Name", "")
        End If
        If Not String.IsNullOrEmpty(vls.GetAttribute("Index", "")) Then
            IndexInFile = Convert.ToInt32(vls.GetAttribute("Index", ""), Globalization.CultureInfo.InvariantCulture)
        End If
        If Not String.IsNullOrEmpty(Name) Then
            If Not Name Like "*.*" Then
                Me.File = file
            Else
                ' For a dotted name such as "Other.Col", the alias from FlatFile.GetFileAlias
                ' selects the owning file from file.Datasources, and GetColumnName keeps the
                ' column part.
                Me.File = file.Datasources.File(FlatFile.GetFileAlias(Name))
                Name = GetColumnName(Name)
            End If
        Else
            Me.File = file
        End If

        ' At least one of Name or Index must have been set by this point, otherwise the definition
        ' is rejected.
        If Name Is Nothing AndAlso IndexInFile = -1 Then Throw New XmlException("Either Name or Index attribute should be provided in Column Node")
        Dim vl As String = vls.GetAttribute("Required", "")
        If Not String.IsNullOrEmpty(vl) Then
            ' Boolean.TryParse accepts only True or False, in any letter case, and any other text
            ' raises an XmlException.
            If Not Boolean.TryParse(vl, Required) Then Throw New XmlException("Required attribute in Column element must have value of either False are True.")
        End If
        ' GetAttribute returns an empty string when the attribute is missing, so Format is empty
        ' rather than Nothing.
        Format = vls.GetAttribute("Format", "")

        ' The navigator walks from the first child across its siblings and is left positioned on a
        ' child element.
        If vls.MoveToFirstChild Then
            Do
                Select Case vls.Name
                    Case Is = "Comment"
                        Comment = vls.InnerXml
                    Case Else
                        Try
                            ' A checker-creation XmlException is wrapped in a new one that names
                            ' the column definition and keeps the original as its inner exception.
                            AddRule(GeneralChecker.Create(vls, Checks, Me))
                        Catch ex As XmlException
                            Throw New XmlException("Failed to process xml node with column definition", ex)
                        End Try
                End Select
            Loop Until Not vls.MoveToNext()
        End If
    End Sub

    Public Sub New(ByVal file As FlatFile, ByVal index As Integer)
        MyBase.New(file, index)
        Me.File = file
        IndexInFile = index
    End Sub

    Public Shared Operator <>(ByVal col1 As FileColumn, ByVal col2 As FileColumn) As Boolean
        Return Not col1 = col2
    End Operator

    ''' <summary>
    ''' Equals defers to the = operator, so two distinct objects with the same file and name or
    ''' index count as equal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj IsNot Nothing AndAlso TypeOf obj Is FileColumn Then
            Return CType(obj, FileColumn) = Me
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return MyBase.GetHashCode()
    End Function

    ''' <summary>
    ''' For example, two columns of the same file named "id" and "ID" are equal, because their
    ''' uppercased FullNames match. If either name is empty, the positions are compared when both
    ''' are non-negative, and otherwise the result is False.
    ''' </summary>
    Public Shared Operator =(ByVal col1 As FileColumn, ByVal col2 As FileColumn) As Boolean
        If col1.File = col2.File Then
            If Not String.IsNullOrEmpty(col1.Name) AndAlso Not String.IsNullOrEmpty(col2.Name) Then
                Return UCase(col1.FullName) = UCase(col2.FullName)
            ElseIf col1.IndexInFile >= 0 AndAlso col2.IndexInFile >= 0 Then
                Return col1.IndexInFile = col2.IndexInFile
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Operator

    ''' <summary>
    ''' Only this constructor creates an AndChecksCollection and sets Table to the file.
    ''' </summary>
    Public Sub New(ByVal file As FlatFile, ByVal name As String)
        MyBase.New(file, -1)
        Me.File = file
        Checks = New AndChecksCollection(Me)
        Me.Table = file
        Me.Name = name
    End Sub

    Public Property File() As FlatFile
        Get
            Return _file
        End Get
        Set(ByVal value As FlatFile)
            _file = value
            ' Assigning File also points Datasource at the same file, which keeps the two in step.
            Datasource = File
        End Set
    End Property

    ''' <summary>
    ''' Bracketed expressions in the path are evaluated with this column as the environment, and the
    ''' result is resolved through the file's GetFullPath.
    ''' </summary>
    Public Function GetFullPath(ByVal pathExpression As String) As String
        Dim cx As New EvaluateActionExpression(Me)
        Return _file.GetFullPath(ReplaceExpression.Evaluate(pathExpression, cx))
    End Function

End Class
