Imports DocuProCommon.POCO.Lookups

Namespace POCO.InitializationInfo
    ''' <summary>
    ''' Two combo lists, payment types and revenue accounts, each Nothing until assigned.
    ''' </summary>
    Public Class EditReceiptAdjustmentTypeInitializationInfo
        Public Property PaymentTypes As List(Of StandardComboBoxItem)
        Public Property RevenueAccounts As List(Of StandardComboBoxItem)
    End Class
End Namespace
