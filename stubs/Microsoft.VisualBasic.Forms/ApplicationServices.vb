' Stand-in for the Visual Basic application framework classes that the compiler's My code
' (My.Application, My.User) is built on. On Windows they come with Microsoft.VisualBasic.Forms,
' which .NET on Linux does not have. Only the members FlaFi calls are here.

Namespace ApplicationServices

    ''' <summary>
    ''' Base of My.Application for a class library.
    ''' </summary>
    Public Class ApplicationBase
        Private ReadOnly _info As New AssemblyInfo()

        Public ReadOnly Property Info() As AssemblyInfo
            Get
                Return _info
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Base of My.Application for a console program.
    ''' </summary>
    Public Class ConsoleApplicationBase
        Inherits ApplicationBase
    End Class

    ''' <summary>
    ''' What My.Application.Info tells of the running program.
    ''' </summary>
    Public Class AssemblyInfo
        ''' <summary>
        ''' The program's base folder, without a trailing separator.
        ''' </summary>
        Public ReadOnly Property DirectoryPath() As String
            Get
                Return IO.Path.TrimEndingDirectorySeparator(AppContext.BaseDirectory)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Base of My.User; nothing in FlaFi reads it.
    ''' </summary>
    Public Class User
    End Class

End Namespace
