Namespace Data
    ''' <summary>
    ''' Keyed by convention on TorrensCertificateTypeId.
    ''' </summary>
    Public Class TorrensCertificateType
        Public Property TorrensCertificateTypeId As Integer
        Public Property Name As String
        Public Property InternalType As Integer
    End Class
End Namespace
