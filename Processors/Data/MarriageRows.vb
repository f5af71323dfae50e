' Stored rows of the marriage and iDoc area that no service passes.
Namespace Data
    Public Class MarriageLicense
        Public Property MarriageLicenseId As Integer
        Public Property LicenseNumber As String
        Public Property MasterControlNumber As String
    End Class

    Public Class IDocSyncHistory
        Public Property IDocSyncHistoryId As Integer
        Public Property CountyKey As String
        Public Property CustomerId As Integer?
        Public Property SyncDate As DateTime
    End Class
End Namespace
