Namespace POCO
    ''' <summary>How one field of a form behaves: whether it is shown, whether it must be filled, and its default.</summary>
    Public Class FieldOption
        Public Property FieldOptionId As Integer
        Public Property FormId As Integer
        Public Property FieldName As String
        Public Property IsRequired As Boolean
        Public Property IsVisible As Boolean = True
        Public Property DefaultValue As String
    End Class
End Namespace
