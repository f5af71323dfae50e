Namespace Enums
    Public Enum VINTelligenceReturnCodes
        ''' <summary>
        ''' NotChecked is 0, so a new result starts as not checked rather than as valid.
        ''' </summary>
        NotChecked
        Valid
        InvalidCheckDigit
        InvalidLength
        NotFound
    End Enum
End Namespace
