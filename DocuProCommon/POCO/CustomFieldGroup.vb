Namespace POCO
    Public Class CustomFieldGroup
        Public Property CustomFieldGroupId As Integer
        Public Property Name As String
        ''' <summary>
        ''' This starts as an empty list, so Fields is not Nothing after construction.
        ''' </summary>
        Public Property Fields As New List(Of CustomField)
    End Class
End Namespace
