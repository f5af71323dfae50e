Namespace Enums
    Public Enum MarriageFieldTypes
        Text
        ''' <summary>
        ''' The member is named DateValue because a bare Date would clash with the Visual Basic
        ''' keyword.
        ''' </summary>
        DateValue
        Number
        Lookup
    End Enum
End Namespace
