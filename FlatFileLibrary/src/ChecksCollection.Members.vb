Partial Public MustInherit Class ChecksCollection

    Private _checks As IList(Of GeneralChecker)

    ''' <summary>
    ''' The word that joins the children in DataRuleMessage.
    ''' </summary>
    Protected MustOverride ReadOnly Property OperatorText() As String

End Class
