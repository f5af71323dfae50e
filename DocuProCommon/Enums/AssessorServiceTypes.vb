Namespace Enums
    Public Enum AssessorServiceTypes
        ''' <summary>
        ''' None is 0, so it is the default for an unset value.
        ''' </summary>
        None
        Eagle
        Orion
    End Enum
End Namespace
