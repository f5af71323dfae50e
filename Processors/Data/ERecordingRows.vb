Namespace Data
    ''' <summary>
    ''' Documents point back to a package through EPackageNumber, EPackageSequence and EVendorId.
    ''' GetDocumentIDForEPackageAndSequence matches all three together.
    ''' </summary>
    Public Class EPackage
        Public Property EPackageId As Integer
        Public Property PackageNumber As String
        Public Property EVendorId As Integer
        Public Property StatusId As Integer
        Public Property WorkflowTaskId As Integer?
        Public Property ReceivedDate As DateTime
    End Class

    Public Class EPackageImage
        Public Property EPackageImageId As Integer
        Public Property EPackageId As Integer
        Public Property DocumentSequence As Integer
        Public Property PageNumber As Integer
        Public Property ImageType As Integer
        Public Property UserAdded As Boolean
        Public Property FilePath As String
    End Class

    ''' <summary>
    ''' StandardEVendor has no property named Id or StandardEVendorId, so EF's convention finds no
    ''' key for it.
    ''' </summary>
    Public Class StandardEVendor
        Public Property Code As String
        Public Property Name As String
    End Class
End Namespace
