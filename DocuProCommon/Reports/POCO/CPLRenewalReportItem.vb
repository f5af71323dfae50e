Namespace Reports.POCO
    ''' <summary>
    ''' A license holder's name, address and license number, with an expiration date that may be
    ''' Nothing.
    ''' </summary>
    Public Class CPLRenewalReportItem
        Public Property CplId As Integer
        Public Property LicenseNumber As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property Address As String
        Public Property ExpirationDate As Date?
    End Class
End Namespace
