Namespace Entities
    ''' <summary>A widget that dashboards can show; only holders of ViewSecurityKeyId (a key name) see it, when set.</summary>
    Public Class WidgetEntity
        Public Property WidgetId As Integer
        Public Property WidgetCategoryId As Integer
        Public Property Name As String
        Public Property InternalKey As Integer
        Public Property ViewSecurityKeyId As String
    End Class
End Namespace
