Imports DocuProCommon.Enums

Namespace Entities
    Public Class MarriageStateFieldEntity
        Public Property MarriageStateFieldId As Integer
        ''' <summary>
        ''' Typed as the MarriageStates enum, tying each field row to one state.
        ''' </summary>
        Public Property MarriageState As MarriageStates
        Public Property FieldName As String
        Public Property FieldType As MarriageFieldTypes
        ''' <summary>
        ''' Both flags default to False, so a new field is neither required nor visible until set.
        ''' </summary>
        Public Property IsRequired As Boolean
        Public Property IsVisible As Boolean
    End Class
End Namespace
