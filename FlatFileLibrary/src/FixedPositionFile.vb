''' <summary>
''' Defines a fixed position file.
''' </summary>
''' <remarks></remarks>
Public Class FixedPositionFile
    Inherits FlatFile

    Public Sub New(ByVal fileName As String, ByVal fileAlias As String, ByVal files As FlatFileSchema)
        MyBase.New(fileName, files)
    End Sub

    ''' <summary>
    ''' Splits the row from the read text file
    ''' </summary>
    ''' <param name="line">The string to split</param>
    ''' <returns>The array with the values.</returns>
    ''' <remarks></remarks>
    Public Overrides Function SplitLine(ByVal line As String) As String()
        ' Returns Nothing when no columns are defined. Every column IndexInFile must lie from 0 to
        ' Columns.Count - 1, otherwise a FileFormatException is thrown.
        If Not Columns Is Nothing Then
            Dim result(Columns.Count - 1) As String
            Dim col As FixedPositionFileColumn
            For Each col In Me.Columns
                If col.IndexInFile > -1 AndAlso col.IndexInFile < result.Length Then
                    ' Mid is 1-based. A line shorter than the column gives a shorter or empty
                    ' value instead of failing.
                    result(col.IndexInFile) = Mid(line, col.StartAt, col.Length)
                Else
                    Throw New FileFormatException("Could not split the line as column:" & col.FullName & " index is out of range")

                End If


            Next
            Return result

        End If
        Return Nothing
    End Function

    ''' <summary>
    '''  Creates a line
    ''' </summary>
    ''' <param name="valuesArray"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function JoinLine(ByVal valuesArray As System.Collections.Generic.ICollection(Of System.String)) As String
        'Get the file result from the row

        'the line
        Dim line As String = ""
        ' Columns are handled in Columns order, and each value is appended once the line length
        ' reaches StartAt - 1, since StartAt is 1-based as in SplitLine. Example: StartAt 3 and 8
        ' with "ab" and "cd" give "  ab   cd".
        Dim pos As Integer
        'the column being analyzed
        Dim col As FixedPositionFileColumn

        'Loop through all analyzed columns
        For Each col In Me.Columns
            'if the column is also in the row

            If col.IndexInFile > -1 AndAlso col.IndexInFile < valuesArray.Count Then
                ' The value is found by walking the collection to position col.IndexInFile, since
                ' ICollection has no indexer.
                pos = 0
                'loop through all values
                For Each field As String In valuesArray
                    'when the value reaches the position of the column
                    If pos = col.IndexInFile Then
                        'if the line has the appropriate length, add the value
                        '.e.g if col1 has start at 1 and col2  on 5 then
                        'if the length of the result is blank add Col#1 "    " then Col#2
                        If line.Length = col.StartAt - 1 Then
                            ' Values are neither padded nor cut to Length. If an earlier value
                            ' already ran past StartAt, this value is dropped.
                            line += field
                        ElseIf line.Length < col.StartAt - 1 Then
                            'if the length is less than the current value, pad it before adding the value
                            While line.Length < col.StartAt - 1
                                line += " "
                            End While
                            line += field

                        End If
                    End If
                    pos += 1
                Next

            Else
                ' valuesArray needs more entries than the highest column Index.
                Throw New FileFormatException("Can not join the the line of the file becouse column index is out of range")

            End If
        Next


        Return line

    End Function
    Public Sub New(ByVal filePath As String, ByVal files As FlatFileSchema)
        MyBase.New(filePath, files)
    End Sub

    Public Sub New(ByVal definition As Xml.XPath.IXPathNavigable, ByVal files As FlatFileSchema)
        MyBase.New(definition, files)

    End Sub


    Public Overrides Function GetNode() As Xml.XmlNode
        Dim node As Xml.XmlNode = MyBase.GetNode()
        CustomGeneralFunctions.XmlNodeAppendAttribute(node, "Type", "Fixed")
        ' The base writes one Column element per column, in column order.
        Dim columnNodes As Xml.XmlNodeList = node.SelectNodes("Columns/*")
        Dim index As Integer = 0
        For Each col As FixedPositionFileColumn In Columns
            CustomGeneralFunctions.XmlNodeAppendAttribute(columnNodes(index), "StartAt", CStr(col.StartAt))
            CustomGeneralFunctions.XmlNodeAppendAttribute(columnNodes(index), "Length", CStr(col.Length))
            index += 1
        Next
        Return node
    End Function

    Public Overrides ReadOnly Property FileType() As FileType
        Get
            Return FileType.Fixed
        End Get
    End Property
End Class

''' <summary>
''' Added a start at to its parent column definition, and also length
''' </summary>
''' <remarks></remarks>
Public Class FixedPositionFileColumn
    Inherits FileColumn
    Private _position As Integer
    ' <xsd:attribute name="StartAt" type="xsd:positiveInteger" use="required"/>
    '<xsd:attribute name="Length" type="xsd:positiveInteger" use="required"/>
    <Xml.Serialization.XmlAttribute("Length")> _
    Private _length As Integer
    ''' <summary>
    ''' StartAt and Length are both required and must parse as Integer, otherwise an XmlException is
    ''' thrown.
    ''' </summary>
    Sub New(ByVal definition As System.Xml.XPath.IXPathNavigable, ByVal file As FlatFile)
        MyBase.New(definition, file)
        ' Without an Index attribute the column's value is at its place among the file's columns.
        If IndexInFile < 0 Then IndexInFile = file.Columns.Count
        Dim definitionNav As System.Xml.XPath.XPathNavigator = definition.CreateNavigator

        Dim res As Boolean
        'get the position of the column in the fixed position file
        Dim startAtString As String = definitionNav.GetAttribute("StartAt", "")
        If String.IsNullOrEmpty(startAtString) Then
            Throw New Xml.XmlException("StartAt attribute in Column element is required for fixed position files.")
        End If

        ' TryParse writes straight into the backing field.
        res = Integer.TryParse(startAtString, _position)
        If res = False Then
            Throw New Xml.XmlException("StartAt attribute in Column element should be numeric.")

        End If

        'get the length of the column in the fixed position file
        Dim lengthString As String = definitionNav.GetAttribute("Length", "")
        If String.IsNullOrEmpty(lengthString) Then
            Throw New Xml.XmlException("Length attribute in Column element is required for fixed position file.")
        End If

        res = Integer.TryParse(lengthString, _length)

        If res = False Then
            Throw New Xml.XmlException("Length attribute in Column element should be numeric.")

        End If
    End Sub


    Public Property Length() As Integer

        Get
            Return _length
        End Get
        Set(ByVal Value As Integer)
            _length = Value
        End Set
    End Property

    Public Property StartAt() As Integer
        Get
            Return _position
        End Get
        Set(ByVal Value As Integer)
            _position = Value
        End Set
    End Property

End Class
