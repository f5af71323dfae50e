Namespace POCO
    ''' <summary>
    ''' One earlier submission in a package's resubmission chain, with its latest rejection.
    ''' </summary>
    Public Class PriorPackage
        Public Property EPackageId As Integer
        Public Property PackageNumber As String
        Public Property ReceivedDate As DateTime
        Public Property RejectionDate As DateTime?
        Public Property RejectionReason As String
        Public Property RejectedBy As String
    End Class
End Namespace
