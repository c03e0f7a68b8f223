Partial Public Class FileLink

    ''' <summary>
    ''' The Enforce element's Where: only the rows it accepts are checked.
    ''' </summary>
    Private _where As ChecksCollection
    Private _extChecks As AndChecksCollection

End Class
