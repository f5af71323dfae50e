Imports DocuProCommon.POCO.Lookups

Namespace POCO.InitializationInfo
    Public Class EditFeeInputInitializationInfo
        ''' <summary>
        ''' Combo items whose Value is an Integer, the same type as FeeInput.CustomFieldId.
        ''' </summary>
        Public Property CustomFields As List(Of StandardComboBoxItem)
    End Class
End Namespace
