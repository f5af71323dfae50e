Namespace Data
    Public Class TorrensCertificateType
        Public Property TorrensCertificateTypeId As Integer
        Public Property Name As String
        Public Property InternalType As Integer
        Public Property Active As Boolean
    End Class
End Namespace
