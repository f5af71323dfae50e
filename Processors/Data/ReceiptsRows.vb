' Stored rows of the receipts area that no service passes.
Namespace Data
    Public Class Account
        Public Property AccountId As Integer
        Public Property Name As String
        Public Property AccountType As DocuProCommon.Enums.RevenueAccountTypes
        Public Property IsActive As Boolean
    End Class
End Namespace
