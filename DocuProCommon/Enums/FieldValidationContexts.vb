Namespace Enums
    ''' <summary>DataEntry sees the visible fields; ValidationSettings sees them all.</summary>
    Public Enum FieldValidationContexts
        DataEntry
        ValidationSettings
    End Enum
End Namespace
