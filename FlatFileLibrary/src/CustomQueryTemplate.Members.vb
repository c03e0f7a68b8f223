Partial Public Class CustomQueryTemplate

    ''' <summary>
    ''' Private QueryChecker reference that every part of this partial class can use, but code
    ''' outside the class cannot.
    ''' </summary>
    Private _parent As QueryChecker

End Class
