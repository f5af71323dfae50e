Namespace POCO
    ''' <summary>
    ''' A package received earlier, with its number, received date and status id.
    ''' </summary>
    Public Class PriorPackage
        Public Property EPackageId As Integer
        Public Property PackageNumber As String
        Public Property ReceivedDate As DateTime
        Public Property StatusId As Integer
    End Class
End Namespace
