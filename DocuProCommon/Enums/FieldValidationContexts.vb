Namespace Enums
    Public Enum FieldValidationContexts
        ''' <summary>
        ''' DataEntry is 0, the default when no context is set.
        ''' </summary>
        DataEntry
        ValidationSettings
    End Enum
End Namespace
