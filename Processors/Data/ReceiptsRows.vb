' Stored rows of the receipts area that no service passes.
Namespace Data
    Public Class Account
        Public Property AccountId As Integer
        Public Property AccountNumber As String
        Public Property Name As String
        Public Property AccountType As DocuProCommon.Enums.RevenueAccountTypes
        Public Property IsActive As Boolean
    End Class

    ''' <summary>The amount one fee item charged on a receipt item.</summary>
    Public Class ReceiptItemFee
        Public Property ReceiptItemFeeId As Integer
        Public Property ReceiptItemId As Integer
        Public Property FeeItemId As Integer
        Public Property Amount As Decimal
    End Class

    Public Class ReportDefinition
        Public Property ReportDefinitionId As Integer
        Public Property Name As String
        Public Property IsCustomReceipt As Boolean
        Public Property IsActive As Boolean
    End Class
End Namespace
