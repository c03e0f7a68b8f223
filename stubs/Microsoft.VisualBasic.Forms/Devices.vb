' Stand-in for Microsoft.VisualBasic.Devices.Computer and its FileSystem proxy (Microsoft.VisualBasic.Forms
' on Windows, absent on Linux), the base of My.Computer. It hands on to Microsoft.VisualBasic.FileIO.FileSystem.

Imports System.Collections.ObjectModel

Namespace Devices

    ''' <summary>
    ''' Base of My.Computer.
    ''' </summary>
    Public Class Computer
        Private ReadOnly _file_system As New MyServices.FileSystemProxy()

        Public ReadOnly Property FileSystem() As MyServices.FileSystemProxy
            Get
                Return _file_system
            End Get
        End Property
    End Class

End Namespace

Namespace MyServices

    ''' <summary>
    ''' My.Computer.FileSystem: the members FlaFi calls, handed on to FileIO.FileSystem.
    ''' </summary>
    Public Class FileSystemProxy
        Public Property CurrentDirectory() As String
            Get
                Return FileIO.FileSystem.CurrentDirectory
            End Get
            Set(ByVal value As String)
                FileIO.FileSystem.CurrentDirectory = value
            End Set
        End Property

        Public Function GetFiles(ByVal directory As String, ByVal searchType As FileIO.SearchOption, ByVal ParamArray wildcards() As String) As ReadOnlyCollection(Of String)
            Return FileIO.FileSystem.GetFiles(directory, searchType, wildcards)
        End Function
    End Class

    Namespace Internal

        ''' <summary>
        ''' Holds one value per logical thread of execution; the compiler's My code keeps a class
        ''' library's My objects in it.
        ''' </summary>
        Public Class ContextValue(Of T)
            Private ReadOnly _value As New Threading.AsyncLocal(Of T)()

            Public Property Value() As T
                Get
                    Return _value.Value
                End Get
                Set(ByVal value As T)
                    _value.Value = value
                End Set
            End Property
        End Class

    End Namespace

End Namespace
