' Stand-in for the Eval3 expression evaluator that ReplaceExpression uses for the "[...]" parts of
' paths and rule values. Eval3 is not to be had here; this hands the parsing and evaluation on to
' DynamicExpresso.Core. Only the members ReplaceExpression calls are here.

Imports System.Reflection
Imports System.Text.RegularExpressions
Imports DynamicExpresso

''' <summary>
''' The expression syntax: .NET (C#-style) expressions.
''' </summary>
Public Enum eParserSyntax
    dotnet
End Enum

Namespace eval3lib

    ''' <summary>
    ''' Evaluates expressions in which the public functions of the environment objects are callable
    ''' by name; a function without arguments may be written without parentheses.
    ''' </summary>
    Public Class Evaluator
        Private ReadOnly _environments As New List(Of Object)
        Private ReadOnly _case_sensitive As Boolean

        Public Sub New(ByVal syntax As eParserSyntax, ByVal caseSensitive As Boolean)
            _case_sensitive = caseSensitive
        End Sub

        Public Sub AddEnvironmentFunctions(ByVal environment As Object)
            _environments.Add(environment)
        End Sub

        ''' <summary>
        ''' Binds each name the expression uses to the function of that name in the environment
        ''' added last that has one. Throws when the expression does not parse.
        ''' </summary>
        Public Function Parse(ByVal expression As String) As opCode
            Dim options As InterpreterOptions = InterpreterOptions.Default
            If Not _case_sensitive Then options = options Or InterpreterOptions.CaseInsensitive
            Dim interpreter As New Interpreter(options)
            Dim comparison As StringComparison = If(_case_sensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            For Each name As String In interpreter.DetectIdentifiers(expression).UnknownIdentifiers
                For index As Integer = _environments.Count - 1 To 0 Step -1
                    Dim target As Object = _environments(index)
                    Dim methods As MethodInfo() = target.GetType().GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static).Where(
                        Function(m) String.Equals(m.Name, name, comparison) AndAlso Not m.IsSpecialName AndAlso m.DeclaringType IsNot GetType(Object)).ToArray()
                    If methods.Length = 0 Then Continue For
                    Dim called As Boolean = Regex.IsMatch(expression, "\b" & Regex.Escape(name) & "\s*\(", If(_case_sensitive, RegexOptions.None, RegexOptions.IgnoreCase))
                    For Each method As MethodInfo In methods
                        Dim parameters As ParameterInfo() = method.GetParameters()
                        If parameters.Length = 0 AndAlso Not called Then
                            interpreter.SetVariable(name, method.Invoke(If(method.IsStatic, Nothing, target), Nothing), method.ReturnType)
                        Else
                            Dim types As New List(Of Type)(parameters.Select(Function(p) p.ParameterType))
                            types.Add(method.ReturnType)
                            interpreter.SetFunction(name, method.CreateDelegate(Global.System.Linq.Expressions.Expression.GetDelegateType(types.ToArray()), If(method.IsStatic, Nothing, target)))
                        End If
                    Next
                    Exit For
                Next
            Next
            Return New opCode(interpreter.Parse(expression))
        End Function

        ''' <summary>
        ''' The text form of a value; Nothing gives "".
        ''' </summary>
        Public Shared Function ConvertToString(ByVal value As Object) As String
            If value Is Nothing Then Return ""
            Return value.ToString()
        End Function
    End Class

    ''' <summary>
    ''' A parsed expression; value evaluates it.
    ''' </summary>
    Public Class opCode
        Private ReadOnly _lambda As Lambda

        Friend Sub New(ByVal lambda As Lambda)
            _lambda = lambda
        End Sub

        Public ReadOnly Property value() As Object
            Get
                Return _lambda.Invoke()
            End Get
        End Property
    End Class

End Namespace
