Namespace Reports.POCO
    ''' <summary>
    ''' One document's total for one account, the shape GetRevenueAccountBreakdownsByDocumentId
    ''' returns.
    ''' </summary>
    Public Class RevenueAccountBreakdown
        Public Property DocumentId As Integer
        Public Property AccountId As Integer
        Public Property AccountName As String
        Public Property Amount As Decimal
    End Class
End Namespace
