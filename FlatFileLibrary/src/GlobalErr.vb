''' <summary>
''' Holds one ErrorLogger, created on first use, that the library shares.
''' </summary>
Module GlobalErr
    Friend logger As ErrorLogger = New ErrorLogger
End Module
