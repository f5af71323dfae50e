Imports DocuProCommon.Entities
Imports DocuProCommon.POCO.Lookups

Namespace POCO.InitializationInfo
    Public Class MarriageFieldValidationInitializationInfo
        ''' <summary>
        ''' This property shares its name with the MarriageFieldTypes enum but holds combo items,
        ''' not enum values.
        ''' </summary>
        Public Property MarriageFieldTypes As List(Of StandardComboBoxItem)
        Public Property MarriageFields As List(Of MarriageStateFieldEntity)
    End Class
End Namespace
