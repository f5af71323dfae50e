Namespace POCO
    Public Class CustomField
        Public Property CustomFieldId As Integer
        Public Property CustomFieldGroupId As Integer
        Public Property Name As String
        ''' <summary>
        ''' DataType is free text; nothing here restricts it to a known set of types.
        ''' </summary>
        Public Property DataType As String
        Public Property SortOrder As Integer
    End Class
End Namespace
