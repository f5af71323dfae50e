Namespace Enums
    Public Enum MarriageStates
        ''' <summary>
        ''' None is 0, the default when no state has been chosen.
        ''' </summary>
        None
        Michigan
        Indiana
        Ohio
    End Enum
End Namespace
