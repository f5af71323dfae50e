Imports DocuProCommon.Entities

Namespace POCO
    Public Class WidgetCategory
        Public Property WidgetCategoryId As Integer
        Public Property Name As String
        ''' <summary>
        ''' Starts as an empty list, so widget entities can be added without creating it first.
        ''' </summary>
        Public Property Widgets As New List(Of WidgetEntity)
    End Class
End Namespace
