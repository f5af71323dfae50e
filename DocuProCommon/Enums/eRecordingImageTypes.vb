Namespace Enums
    ''' <summary>Which set of a package document's pages: as the vendor sent them, or as recorded (stamped).</summary>
    Public Enum eRecordingImageTypes
        Original = 1
        Recorded = 2
    End Enum
End Namespace
