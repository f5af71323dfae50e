Imports DocuProCommon.Enums

Namespace Entities
    ''' <summary>A field of a state's marriage licence and how it is checked.</summary>
    Public Class MarriageStateFieldEntity
        Public Property MarriageStateFieldId As Integer
        Public Property MarriageState As MarriageStates
        Public Property FieldName As String
        Public Property Label As String
        Public Property FieldType As MarriageFieldTypes
        Public Property IsRequired As Boolean
        Public Property IsVisible As Boolean
    End Class
End Namespace
