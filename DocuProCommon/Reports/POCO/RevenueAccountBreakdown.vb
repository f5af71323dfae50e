Namespace Reports.POCO
    ''' <summary>What one document paid into one revenue account.</summary>
    Public Class RevenueAccountBreakdown
        Public Property DocumentId As Integer
        Public Property AccountId As Integer
        Public Property AccountName As String
        Public Property Amount As Decimal
    End Class
End Namespace
