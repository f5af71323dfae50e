Namespace Enums
    Public Enum BirthDeathRecordTypes
        ''' <summary>
        ''' Numbering starts at 1, so a zero value matches no member.
        ''' </summary>
        Birth = 1
        Death = 2
    End Enum
End Namespace
