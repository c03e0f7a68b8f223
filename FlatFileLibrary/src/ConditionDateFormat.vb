''' <summary>
''' Builds two parallel arrays of five date layouts each: regular-expression patterns and the
''' matching .NET format strings. Both come from one template, filled either with regex pieces or
''' with dd, MM and yyyy, so index i in each array is the same layout. Initiate must run before
''' either array is read.
''' </summary>
Module ConditionDateFormat
    Public RegExpDateFormats() As String
    Public DateFormats() As String

    Public Sub Initiate()
        RegExpDateFormats = CompileRegExpDateFormats()
        DateFormats = CompileDateFormats()
    End Sub

    Public Function CompileDateFormats() As String()
        ' Removing the brackets turns "dd[/]MM[/]yyyy" into "dd/MM/yyyy"; in the patterns the
        ' brackets keep each separator literal.
        Return Array.ConvertAll(CompileDateFormats("dd", "MM", "yyyy"), Function(format) format.Replace("[", "").Replace("]", ""))
    End Function

    Public Function CompileRegExpDateFormats() As String()
        Dim day As String = "(0[1-9]|[12][0-9]|3[01])"
        Dim month As String = "(0[1-9]|1[012])"
        ' Matches years 1900 through 2199 only.
        Dim year As String = "(19|20|21)\d\d"

        Return CompileDateFormats(day, month, year)
    End Function

    Public Function CompileDateFormats(ByVal day As String, ByVal month As String, ByVal year As String) As String()
        Dim values(4) As String
        values(0) = day & "[/]" & month & "[/]" & year
        values(1) = day & "[\\]" & month & "[\\]" & year
        values(2) = day & "[-]" & month & "[-]" & year
        values(3) = year & "[-]" & month & "[-]" & day
        values(4) = year & "[\\]" & month & "[\\]" & day
        Return values
    End Function
End Module
