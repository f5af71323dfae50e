Namespace Enums
    Public Enum IncrementTypes
        ''' <summary>
        ''' Numeric is 0, so BookType.IncrementType defaults to Numeric until it is set.
        ''' </summary>
        Numeric
        Alphabetic
    End Enum
End Namespace
