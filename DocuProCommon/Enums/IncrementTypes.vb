Namespace Enums
    ''' <summary>How an automatic book number steps on to the next book.</summary>
    Public Enum IncrementTypes
        Numeric
        Alphabetic
    End Enum
End Namespace
