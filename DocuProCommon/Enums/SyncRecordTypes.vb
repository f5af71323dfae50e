Namespace Enums
    Public Enum SyncRecordTypes
        ''' <summary>
        ''' Implicit values run from 0 to 3, so Document is the default.
        ''' </summary>
        Document
        Party
        Legal
        Image
    End Enum
End Namespace
