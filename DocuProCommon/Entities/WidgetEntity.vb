Namespace Entities
    Public Class WidgetEntity
        Public Property WidgetId As Integer
        Public Property WidgetCategoryId As Integer
        Public Property Name As String
        Public Property InternalKey As Integer
        ''' <summary>
        ''' Despite the Id suffix this is a String, not a number like the other ids.
        ''' </summary>
        Public Property ViewSecurityKeyId As String
    End Class
End Namespace
