Namespace Enums
    Public Enum eRecordingImageTypes
        ''' <summary>
        ''' The explicit values are 1 and 2, so zero is not a defined member.
        ''' </summary>
        Original = 1
        Recorded = 2
    End Enum
End Namespace
