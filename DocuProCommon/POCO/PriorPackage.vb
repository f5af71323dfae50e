Namespace POCO
    ''' <summary>One earlier submission in a package's resubmission chain.</summary>
    Public Class PriorPackage
        Public Property EPackageId As Integer
        Public Property PackageNumber As String
        Public Property ReceivedDate As DateTime
        Public Property StatusId As Integer
    End Class
End Namespace
