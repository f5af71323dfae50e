' Stored rows of the receipts area that no service passes.
Namespace Data
    Public Class Account
        Public Property AccountId As Integer
        Public Property Name As String
        Public Property AccountType As DocuProCommon.Enums.RevenueAccountTypes
        Public Property IsActive As Boolean
    End Class

    Public Class ReportDefinition
        Public Property ReportDefinitionId As Integer
        Public Property Name As String
        Public Property IsCustomReceipt As Boolean
        Public Property IsActive As Boolean
    End Class
End Namespace
