Imports System.Xml
Imports System.Xml.XPath
Imports System.Text
Imports System.IO
<System.Xml.Serialization.XmlRoot("File")> _
Public Class DelimitedFile : Inherits FlatFile
    Dim _delimiter As String
    Dim _string_qualifier As String

    Public Sub New(ByVal filePath As String, ByVal fileAlias As String, ByVal delimiter As String, ByVal qualifier As String, ByVal files As FlatFileSchema)
        MyBase.New(filePath, files, fileAlias)
        _delimiter = delimiter
        _string_qualifier = qualifier
    End Sub

    Public Sub New(ByVal definition As IXPathNavigable, ByVal files As FlatFileSchema)
        MyBase.New(definition, files)
        Dim vls As XPathNavigator = definition.CreateNavigator()
        _delimiter = vls.GetAttribute("Delimiter", "")
        ' Must be at most one character, because SplitLine compares each single character against
        ' it. Empty is allowed.
        If (Not String.IsNullOrEmpty(_delimiter)) AndAlso _delimiter.Length > 1 Then Throw New XmlException("Delimiter length should not be greater then one.")
        _string_qualifier = vls.GetAttribute("StringQualifier", "")
        If (Not String.IsNullOrEmpty(_string_qualifier)) AndAlso _string_qualifier.Length > 1 Then Throw New XmlException("String qualifier length should not be greater then one.")
    End Sub

    Property Delimiter() As String
        Get
            Return _delimiter
        End Get
        Set(ByVal value As String)
            _delimiter = value
        End Set
    End Property

    Property Qualifier() As String
        Get
            Return _string_qualifier
        End Get
        Set(ByVal value As String)
            _string_qualifier = value
        End Set
    End Property

    Public Overrides Function GetNode() As System.Xml.XmlNode
        Dim nd As XmlNode = MyBase.GetNode
        ' Empty attributes are not written, so an empty value and a missing one round-trip the
        ' same.
        If _string_qualifier <> "" Then
            Dim atr As XmlAttribute = Document.CreateAttribute("", "StringQualifier", "")
            atr.Value = _string_qualifier
            nd.Attributes.Append(atr)
        End If
        If _delimiter <> "" Then
            Dim atrd As XmlAttribute = Document.CreateAttribute("", "Delimiter", "")
            atrd.Value = _delimiter
            nd.Attributes.Append(atrd)
        End If
        Return nd
    End Function

    ''' <summary>
    ''' Qualifier characters toggle quoting and are dropped. Delimiters inside quotes stay in the
    ''' value. Example with "," and a double quote: "a,b",c gives {a,b | c}.
    ''' </summary>
    Public Overrides Function SplitLine(ByVal line As String) As String()
        Dim items As New List(Of String)
        Dim symbol As String
        Dim symbols As Integer

        'Bool variable, which is TRUE, if we do not meet the 
        'first edge string qualifier char.
        Dim flag As Boolean = True
        'Number of column which is processed now.
        Dim index As Integer = 0

        'Save current symbol value.
        Dim current_symbol As String = Nothing

        For symbols = 0 To Len(line) - 1
            symbol = line.Chars(symbols)
            Select Case symbol
                ' Checked before the delimiter, so if both are the same character it acts as a
                ' qualifier. An empty qualifier never matches a single character.
                Case _string_qualifier
                    'Negate the flag value.
                    flag = Not flag
                Case _delimiter
                    'Delimiter found.

                    If Not flag Then
                        'If we are processing string constant
                        'surrounded with string qualifier chars,
                        'simply add it to resulting string.
                        current_symbol += symbol
                    Else
                        'If we are not processing string constnat,
                        'save processing string value, erase it 'and start processing new column value.

                        'Step to next column.
                        items.Add(current_symbol)
                        ' An empty field stays Nothing rather than "", so a,,b gives {a | Nothing
                        ' | b}, and an empty line gives one Nothing.
                        current_symbol = Nothing
                        index += 1
                    End If
                Case Else
                    current_symbol += symbol
            End Select
        Next
        ' If the line ends inside an open qualifier, the last value is not added: a,"b gives {a}.
        If flag Then items.Add(current_symbol)

        Return items.ToArray()
    End Function

    Public Overrides Function JoinLine(ByVal valuesArray As System.Collections.Generic.ICollection(Of String)) As String
        Dim value As String = ""
        Dim first_value As Boolean = True
        ' These lines overwrite the stored fields, so a Nothing delimiter or qualifier becomes ""
        ' from here on.
        If _delimiter Is Nothing Then _delimiter = ""
        If _string_qualifier Is Nothing Then _string_qualifier = ""
        Dim sb As New StringBuilder
        For Each value In valuesArray
            If Not first_value Then sb.Append(_delimiter)
            ' With a qualifier, every value is wrapped and a qualifier inside it doubled, so quoting
            ' toggles back. {a, b} with "," and a double quote gives "a","b". An empty collection
            ' gives "".
            If Not String.IsNullOrEmpty(_string_qualifier) Then
                sb.Append(_string_qualifier & Replace(value, _string_qualifier, _string_qualifier & _string_qualifier) & _string_qualifier)
            Else
                sb.Append(value)
            End If
            first_value = False
        Next
        Return sb.ToString()
    End Function

    Public Overrides Sub WriteLine(ByVal stream As System.IO.StreamReader, ByVal line As String)

    End Sub

    Public Overrides ReadOnly Property FileType() As FileType
        Get
            Return FlatFileLibrary.FileType.Delimited
        End Get
    End Property
End Class
