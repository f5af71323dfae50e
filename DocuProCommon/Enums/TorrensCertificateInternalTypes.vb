Namespace Enums
    Public Enum TorrensCertificateInternalTypes
        ''' <summary>
        ''' None is explicitly 0, so an unset value reads as None.
        ''' </summary>
        None = 0
        Certificate = 1
        Duplicate = 2
        Cancellation = 3
    End Enum
End Namespace
