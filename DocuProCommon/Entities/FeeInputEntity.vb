Namespace Entities
    Public Class FeeInputEntity
        Public Property FeeInputId As Integer
        Public Property Code As String
        Public Property Name As String
        ''' <summary>
        ''' Nullable, so an input need not be linked to a custom field.
        ''' </summary>
        Public Property CustomFieldId As Integer?
    End Class
End Namespace
