Namespace Enums
    ''' <summary>What the program does with a certificate type, whatever the office calls it.</summary>
    Public Enum TorrensCertificateInternalTypes
        None = 0
        Certificate = 1
        Duplicate = 2
        Cancellation = 3
    End Enum
End Namespace
