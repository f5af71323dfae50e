Namespace POCO
    Public Class FieldOption
        Public Property FieldOptionId As Integer
        Public Property FormId As Integer
        Public Property FieldName As String
        Public Property IsRequired As Boolean
        ''' <summary>
        ''' Only IsVisible has an initializer, so a new option is visible but not required, and
        ''' DefaultValue is Nothing.
        ''' </summary>
        Public Property IsVisible As Boolean = True
        Public Property DefaultValue As String
    End Class
End Namespace
