Partial Public MustInherit Class FieldCondition

    ''' <summary>
    ''' Private QueryChecker reference that every part of this partial class can use, but classes
    ''' deriving from it cannot.
    ''' </summary>
    Private _owner As QueryChecker

End Class
